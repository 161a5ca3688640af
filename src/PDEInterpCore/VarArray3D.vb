' Moves a PDE variable held on a cubic grid of source nodes onto the nodes of a domain object.
' GetValues must run first: it reads every point (i,j,k), for i, j and k in 0..Elements, from the
' flowsheet into ArrayValues under the key "i,j,k". It marks missing points with the sentinel
' -2.0E+99 and fills what it can from known neighbours. Interpolate then walks every target node
' triple, finds the bracketing source indices along each axis in the single Location array, and
' writes interpolated values back to the flowsheet variables. Both methods share ArrayValues,
' Location, Elements, VarPattern and the HasStates, IsSpatial and IsIntegral flags, and
' derivatives travel alongside values only for non-spatial, non-integral arrays that hold states.
Imports System.Math
Namespace PDEInterpCore
''' <summary>
''' Implements methods specific to 3D PDE arrays
''' </summary>
''' <remarks></remarks>
Public Class VarArray3D
    Inherits VarArray

    ''' <summary>
    ''' Create the interpolator object
    ''' </summary>
    ''' <param name="Domain">The name of the domain object containing 
    ''' interpolation locations.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Domain As Object)
        ' All setup is left to the base constructor, which receives the domain object unchanged.
        MyBase.New(Domain)
    End Sub

    ''' <summary>
    ''' Set values of a PDE variable given during a unit operation calculation
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Interpolate(ByVal Stretch As Boolean)
        'Interpolate the values into the PDE variable object

        'Minimise calls to the PDE array - use cached values
        Dim CLT As RealVariable
        ' Together with CLT above, these eight references are the cube corners around the current
        ' target point, as the key strings below show: L and R follow jl and jh, T and S follow il
        ' and ih, and the names without 2 lie on the kl face while those with 2 lie on the kh
        ' face.
        Dim CLS As RealVariable
        Dim CRT As RealVariable
        Dim CRS As RealVariable
        Dim CLT2 As RealVariable
        Dim CLS2 As RealVariable
        Dim CRT2 As RealVariable
        Dim CRS2 As RealVariable

        ' Var is declared As Object, so Value("BaseUnits") and Derivative on it are bound at run
        ' time rather than checked when compiled.
        Dim Var As Object
        Dim i, j, k, n As Integer 'Loop counters
        ' il/ih, jl/jh and kl/kh are the low and high indices into Location that bracket the
        ' target coordinate on each axis; all three axes search the same Location array and the
        ' same DomainObject.Value coordinates.
        Dim il, ih, jl, jh, kl, kh As Integer
        Dim StrVarName As String
        ' A moved flag tells the corner cache below that a bracket index changed since the last
        ' point, so the eight corner references must be fetched again.
        Dim IBracketMoved, JBracketMoved As Boolean
        Dim KBracketMoved As Boolean
        ' Both lengths divide coordinates only in the bracket searches; the interpolation further
        ' down multiplies the target by OldLength / NewLength instead, which reaches the same
        ' common scale from the other side.
        Dim NewLength As Double
        Dim OldLength As Double

        ' Without stretching, both grids are compared in their own units. With stretching, each
        ' side is divided by its own length so both run over 0..1. For example, OldLength 2 and
        ' NewLength 4 map source location 1 and target position 2 both to 0.5.
        If Not Stretch Then
            NewLength = 1.0#
            OldLength = 1.0#
        Else
            ' OldLength comes from DomainLength, while NewLength is read afresh from the domain
            ' object's Length in BaseUnits. With a zero length on either side, Double division
            ' gives infinite or NaN coordinates and the bracket comparisons no longer order them.
            OldLength = DomainLength
            NewLength = DomainObject.Length.Value("BaseUnits")
        End If

        ' Starting il and ih at 0 sends the first target node into the full search below; from
        ' then on the i bracket carries over from one i to the next.
        il = 0
        ih = 0
        IBracketMoved = True
        ' The target grid runs 0..EndNode on every axis, so i, j and k below all index the same
        ' list of DomainObject.Value coordinates.
        For i = 0 To DomainObject.EndNode.Value
            ' jl and jh go back to 0 for each i, so the j bracket is searched afresh from location
            ' 0 at the start of every i plane; only the i bracket carries over across the whole
            ' sweep.
            jl = 0
            jh = 0
            If il = 0 And ih = 0 Then 'Find left and right locations
                ' The search relies on Location rising with its index: il ends on the last
                ' location at or below the target, and the loop stops at the first one above it.
                ' With scaled locations 0, 1, 2, 3, a target of 1.5 gives il = 1, a target exactly
                ' on 1 also gives il = 1, and a target of 0 gives il = 0.
                For j = il To Elements
                    If Location(j) / OldLength <= DomainObject.Value(i).Value("BaseUnits") / NewLength Then
                        il = j
                    End If
                    If Location(j) / OldLength > DomainObject.Value(i).Value("BaseUnits") / NewLength Then
                        Exit For
                    End If
                Next
                ' ih is the first index after il whose location reaches the target, so the three
                ' targets above get the brackets (1,2), (1,2) and (0,1). If no later location
                ' reaches it, ih keeps the 0 it had before the search.
                For j = il + 1 To Elements
                    If Location(j) / OldLength >= DomainObject.Value(i).Value("BaseUnits") / NewLength Then
                        ih = j
                        Exit For
                    End If
                Next
                ' A fresh search always counts as a move, so the corner references below are
                ' reloaded.
                IBracketMoved = True
            Else
                ' The bracket only moves forward, and only once the target passes Location(ih). il
                ' takes the nearest location below the target. With locations 0,1,2,3, bracket
                ' (0,1) and target 2.5, the new bracket is (2,3).
                If DomainObject.Value(i).Value("BaseUnits") / NewLength > Location(ih) / OldLength Then
                    ' Stepping forward starts from the old high end. With bracket (1,2) and a
                    ' target of 2.2, il becomes 2, the scan tests location 3 first and, since 3 >=
                    ' 2.2, sets ih = 3.
                    il = ih
                    For j = il + 1 To Elements
                        If Location(j) / OldLength >= DomainObject.Value(i).Value("BaseUnits") / NewLength Then
                            ih = j
                            Exit For
                        End If
                        ' A location passed on the way becomes the low end, and the high end too
                        ' if no location lies at or past the target.
                        il = j
                        ih = j
                    Next
                    IBracketMoved = True
                Else
                    ' The target has not passed Location(ih), so the previous bracket still holds;
                    ' nothing here moves the bracket back, so a target lower than the previous one
                    ' keeps the old bracket.
                    IBracketMoved = False
                End If
            End If

            ' The j axis reads the same target coordinates DomainObject.Value(j) and runs the same
            ' search and forward step as the i axis, only with its own bracket and flag.
            For j = 0 To DomainObject.EndNode.Value
                kl = 0
                kh = 0
                ' On entry for each i, jl and jh are 0 from the reset above, so the first j always
                ' takes this full search, starting again from location 0.
                If jl = 0 And jh = 0 Then 'Find left and right locations
                    For k = jl To Elements
                        If Location(k) / OldLength <= DomainObject.Value(j).Value("BaseUnits") / NewLength Then
                            jl = k
                        End If
                        If Location(k) / OldLength > DomainObject.Value(j).Value("BaseUnits") / NewLength Then
                            Exit For
                        End If
                    Next
                    ' The high end is the first location past jl that reaches target j, found in
                    ' the same way as ih for the i axis.
                    For k = jl + 1 To Elements
                        If Location(k) / OldLength >= DomainObject.Value(j).Value("BaseUnits") / NewLength Then
                            jh = k
                            Exit For
                        End If
                    Next
                    JBracketMoved = True
                Else
                    If DomainObject.Value(j).Value("BaseUnits") / NewLength > Location(jh) / OldLength Then
                        jl = jh
                        For k = jl + 1 To Elements
                            If Location(k) / OldLength >= DomainObject.Value(j).Value("BaseUnits") / NewLength Then
                                jh = k
                                Exit For
                            End If
                            ' A location passed on the way becomes the low end, and the high end too
                            ' if no location lies at or past the target.
                            jl = k
                            jh = k
                        Next
                        JBracketMoved = True
                    Else
                        ' No move on j: the j corners from the previous point stay valid as long
                        ' as the i and k brackets also held.
                        JBracketMoved = False
                    End If
                End If

                ' The innermost axis uses n to walk Location because k is already the target loop
                ' counter.
                For k = 0 To DomainObject.EndNode.Value
                    If kl = 0 And kh = 0 Then 'If we dont have a left location already, find one 
                        ' As for i and j, kl ends on the last location at or below target k, and
                        ' kh on the first later location that reaches it, both compared on the
                        ' scaled coordinates.
                        For n = kl To Elements
                            If Location(n) / OldLength <= DomainObject.Value(k).Value("BaseUnits") / NewLength Then
                                kl = n
                            End If
                            If Location(n) / OldLength > DomainObject.Value(k).Value("BaseUnits") / NewLength Then
                                Exit For
                            End If
                        Next

                        For n = kl + 1 To Elements
                            If Location(n) / OldLength >= DomainObject.Value(k).Value("BaseUnits") / NewLength Then
                                kh = n
                                Exit For
                            End If
                        Next
                        KBracketMoved = True
                    Else
                        If DomainObject.Value(k).Value("BaseUnits") / NewLength > Location(kh) / OldLength Then 'if we need to update our location
                            kl = kh
                            For n = kl + 1 To Elements
                                If Location(n) / OldLength >= DomainObject.Value(k).Value("BaseUnits") / NewLength Then
                                    kh = n
                                    Exit For
                                End If
                                ' A location passed on the way becomes the low end, and the high end too
                                ' if no location lies at or past the target.
                                kl = n
                                kh = n
                            Next
                            KBracketMoved = True
                        Else
                            ' KBracketMoved is False only when k has not crossed Location(kh);
                            ' together with the other two flags it decides whether the eight
                            ' corners are fetched again.
                            KBracketMoved = False
                        End If
                    End If

                    ' The eight corners are reloaded only when some bracket moved; otherwise the
                    ' references from the previous point are reused. kl and kh are reset for every
                    ' j, so the first k of each j always sets KBracketMoved, and the cache is filled
                    ' before it is read.
                    If IBracketMoved Or JBracketMoved Or KBracketMoved Then
                        ' Keys join the indices with commas in i, j, k order, the same form
                        ' GetValues stored them under. These lookups and casts sit outside the Try
                        ' blocks, so a failure here ends Interpolate rather than being reported
                        ' for one point.
                        CLT = CType(ArrayValues(il.ToString & "," & jl.ToString & "," & kl.ToString), RealVariable)
                        CLS = CType(ArrayValues(ih.ToString & "," & jl.ToString & "," & kl.ToString), RealVariable)
                        CRT = CType(ArrayValues(il.ToString & "," & jh.ToString & "," & kl.ToString), RealVariable)
                        CRS = CType(ArrayValues(ih.ToString & "," & jh.ToString & "," & kl.ToString), RealVariable)

                        ' The second four corners repeat the first four on the kh face; the first
                        ' four lie on the kl face.
                        CLT2 = CType(ArrayValues(il.ToString & "," & jl.ToString & "," & kh.ToString), RealVariable)
                        CLS2 = CType(ArrayValues(ih.ToString & "," & jl.ToString & "," & kh.ToString), RealVariable)
                        CRT2 = CType(ArrayValues(il.ToString & "," & jh.ToString & "," & kh.ToString), RealVariable)
                        CRS2 = CType(ArrayValues(ih.ToString & "," & jh.ToString & "," & kh.ToString), RealVariable)
                    End If

                    ' i, j and k are format arguments 0, 1 and 2 of VarPattern, giving the
                    ' flowsheet name of the target point.
                    StrVarName = String.Format(VarPattern, i, j, k)
                    ' A name that fails to resolve, whether Resolve returns Nothing or throws,
                    ' leaves that target point untouched and the sweep goes on.
                    Try
                        Var = FlowsheetObject.Resolve(StrVarName)
                    Catch ex As Exception
                        Var = Nothing
                    End Try
                    If Var IsNot Nothing Then
                        If i = j And j = k And i = 0 Then 'Corners - check double variables defined
                            'Corner value
                            Dim CV As RealVariable = CType(ArrayValues(i.ToString & "," & j.ToString & "," & k.ToString), RealVariable)
                            ' Only the two corners on the main diagonal, (0,0,0) and
                            ' (EndNode,EndNode,EndNode), are copied directly from the source
                            ' corners, with no scaling whatever Stretch is; the other six cube
                            ' corners go through the interpolation like any other point.
                            Var.Value("BaseUnits") = CV.Value
                            ' Derivatives are written only when at least one loaded point was a
                            ' state and the array is neither spatial nor integral; every
                            ' Derivative write in this method sits behind this same test.
                            If HasStates AndAlso Not IsSpatial AndAlso Not IsIntegral Then
                                Var.Derivative = CV.Derivative
                            End If
                        ElseIf i = j And j = k And i = DomainObject.EndNode.Value Then
                            'Corner value
                            Dim CV As RealVariable = CType(ArrayValues(Elements.ToString & "," & Elements.ToString & "," & Elements.ToString), RealVariable)
                            ' The far target corner maps to source key
                            ' (Elements,Elements,Elements) even though the target loop ends at
                            ' EndNode, so the two grids need not share a node count.
                            Var.Value("BaseUnits") = CV.Value
                            If HasStates AndAlso Not IsSpatial AndAlso Not IsIntegral Then
                                Var.Derivative = CV.Derivative
                            End If
                        Else
                            ' TriLinearInterpolate receives the target x, y and z, then the low
                            ' and high source positions for each axis, then the eight corner
                            ' values. The kl face comes first, and on each face the order is
                            ' (il,jl), (ih,jl), (il,jh), (ih,jh). The value is written before the
                            ' derivative is computed.
                            Try
                                ' Each target coordinate is multiplied by OldLength / NewLength to
                                ' bring it back to the source length scale before it is compared
                                ' with Location. For example, OldLength 2, NewLength 4 and target 3
                                ' give 1.5.
                                Var.Value("BaseUnits") = _
                                    TriLinearInterpolate(DomainObject.Value(i).Value("BaseUnits") * OldLength / NewLength, DomainObject.Value(j).Value("BaseUnits") * OldLength / NewLength, _
                                    DomainObject.Value(k).Value("BaseUnits") * OldLength / NewLength, _
                                    Location(il), Location(ih), Location(jl), Location(jh), Location(kl), Location(kh), _
                                    CLT.Value, CLS.Value, CRT.Value, CRS.Value, CLT2.Value, CLS2.Value, CRT2.Value, CRS2.Value)

                                ' The derivative uses the same coordinates and bracket, with each
                                ' cached corner's Derivative in place of its Value, so value and
                                ' derivative at a point come from the same eight source nodes.
                                If HasStates AndAlso Not IsSpatial AndAlso Not IsIntegral Then
                                    Var.Derivative = _
                                        TriLinearInterpolate(DomainObject.Value(i).Value("BaseUnits") * OldLength / NewLength, _
                                        DomainObject.Value(j).Value("BaseUnits") * OldLength / NewLength, _
                                        DomainObject.Value(k).Value("BaseUnits") * OldLength / NewLength, _
                                        Location(il), Location(ih), Location(jl), Location(jh), Location(kl), Location(kh), _
                                        CLT.Derivative, CLS.Derivative, CRT.Derivative, CRS.Derivative, _
                                        CLT2.Derivative, CLS2.Derivative, CRT2.Derivative, CRS2.Derivative)
                                End If
                            Catch ex As Exception
                                ' An exception from either interpolation is reported through the
                                ' application's message call with the point indices and the
                                ' exception text, and the sweep moves on; if only the derivative
                                ' step fails, the value already written stays.
                                DomainObject.Application.Msg("PDEInterpolate: Error in interpolation at point (" & _
                                    i.ToString & "," & j.ToString & "," & k.ToString & ") - " & ex.Message)
                            End Try
                        End If
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Get all values of a PDE variable required before unit operation calculations
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub GetValues()
        'Get values from other phase and store locally

        ArrayValues.Clear()

        ' HasStates is rebuilt on every load and becomes True below only if some resolved point is
        ' a state in a non-spatial, non-integral array; Interpolate relies on it to decide whether
        ' to write derivatives.
        HasStates = False

        ' Names are resolved against the simulation flowsheet reached through the domain object;
        ' the local reference is dropped at the end of the method.
        Dim FSO As Object = DomainObject.Application.Simulation.Flowsheet

        Dim Var As Object
        Dim i, j, k As Integer

        ' RV is the point being loaded or repaired. In the interior fill the VU names give a
        ' neighbour's side on each index in turn: U for the first, S for the second and T for the
        ' third, with 1 for low and 2 for high. The edge and corner steps reuse some of these
        ' names for other points.
        Dim RV, VU1S1T1, VU1S2T1, VU1S1T2, VU1S2T2, VU2S1T1, VU2S1T2, VU2S2T1, VU2S2T2 As RealVariable
        ' Every point of the cube is stored, present or not, so the (Elements+1)^3 keys from
        ' "0,0,0" to "Elements,Elements,Elements" are each added once per load; Elements = 4 gives
        ' 125 entries. The Clear at the start means each load begins from an empty store.
        For i = 0 To Elements 'Load variables
            'Legend for VU1S2T1 is 
            'V - Node position
            'U1 - 1st value assigned (left or bottom)
            'S2 - 2nd var assigned (left or bottom)
            'T1 - third variable assigned (top for 2D systems)
            'U2 - (right)
            'S2 - (top)
            'T2 -
            For j = 0 To Elements
                For k = 0 To Elements
                    '3D loop!
                    RV = New RealVariable
                    ' The source name comes from VarPattern with the three source indices, the
                    ' same pattern Interpolate formats with target indices.
                    Dim StrVarName As String = String.Format(VarPattern, i, j, k)
                    ' A throw from Resolve, or from reading any member of the resolved variable,
                    ' lands in the Catch, which marks the point exactly like a missing one.
                    Try
                        Var = FSO.Resolve(StrVarName)
                        If Var IsNot Nothing Then
                            With RV
                                .Value = Var.Value("BaseUnits")
                                ' IsActive turns on when any point is algebraic or a state; this
                                ' method only ever sets it to True and never back to False.
                                If Not IsActive AndAlso (Var.IsAlgebraicVariable Or Var.IsStateVariable) Then
                                    IsActive = True
                                End If
                                ' In non-spatial, non-integral arrays each point records whether
                                ' it is a state. Only states keep their time derivative; every
                                ' other point gets the sentinel -2.0E+99 as derivative, which the
                                ' derivative repair later treats as unknown.
                                If Not IsSpatial AndAlso Not IsIntegral Then
                                    .IsState = Var.IsStateVariable
                                    If Not HasStates AndAlso .IsState Then HasStates = True
                                    If .IsState Then
                                        .Derivative = Var.Derivative
                                    Else
                                        .Derivative = -2.0E+99
                                    End If
                                Else
                                    ' Spatial and integral arrays carry no derivatives: every
                                    ' point gets the sentinel and IsState False, and the
                                    ' derivative repair is skipped for them.
                                    RV.Derivative = -2.0E+99
                                    RV.IsState = False
                                End If
                            End With
                        Else
                            With RV
                                ' A missing point gets the sentinel as value so the repair passes
                                ' will try to fill it, except in spatial or integral arrays, where
                                ' it becomes 0.0. The passes test only for the sentinel, so those
                                ' zeros stay as loaded.
                                If Not IsSpatial AndAlso Not IsIntegral Then
                                    .Value = -2.0E+99
                                Else
                                    .Value = 0.0#
                                End If
                                .Derivative = -2.0E+99
                                .IsState = False
                            End With
                        End If
                    Catch ex As Exception
                        ' Same marking as for a missing variable, so a failed read and an absent
                        ' variable end up identical in ArrayValues.
                        With RV
                            If Not IsSpatial AndAlso Not IsIntegral Then
                                .Value = -2.0E+99
                            Else
                                .Value = 0.0#
                            End If
                            .Derivative = -2.0E+99
                            .IsState = False
                        End With
                    End Try
                    ' Keys are the three indices joined by commas with no spaces, such as "2,0,3";
                    ' every lookup below and in Interpolate builds its key the same way, so the
                    ' format must stay in step.
                    ArrayValues.Add(i.ToString + "," + j.ToString + "," + k.ToString, RV)
                Next
            Next
        Next

        'A range of possible interpolation cases to deal with...
        'Transition to states
        'Inlets, outlets, disappearance of phase
        '*** Do recursive 3D search for non-existent points along each axis ***

        'Check x direction
        Dim RV1, RV2 As RealVariable
        ' In the edge passes il and ih count steps along a diagonal rather than bracketing a
        ' coordinate: il is the first step with a known value, ih the second, and 0 means none was
        ' found. Each pass rewrites only the points of its own edge and reads only interior
        ' points, so the twelve passes do not feed one another.
        Dim il, ih As Integer
        ' Twelve edge passes follow, one per cube edge, each over the inner indices 1..Elements-1
        ' with the corners excluded. A missing edge point is filled from the first two present
        ' points, or takes the value of the only one, on a diagonal that runs from the edge into
        ' the cube. Here (j,0,0) looks along (j,k,k); with Elements = 4, the point (2,0,0) checks
        ' (2,1,1), (2,2,2) and (2,3,3).
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues(j.ToString + ",0,0"), RealVariable)
            ' The test is an exact comparison with the sentinel; it holds because missing points
            ' were given this very literal, and any repaired value no longer matches it.
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point
                For k = il + 1 To Elements - 1
                    ' Steps run 1..Elements-1, so every diagonal point has all three indices
                    ' strictly inside the cube and is read as loaded, since the interior fill runs
                    ' after all edge passes. With Elements below 2 these loops are empty and the
                    ' edge passes do nothing.
                    RV1 = CType(ArrayValues(j.ToString + "," + k.ToString + "," + k.ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    ' The second search begins one step past il; when il is still 0 it rescans
                    ' from step 1, finds nothing the first search missed, and ih stays 0.
                    RV2 = CType(ArrayValues(j.ToString + "," + k.ToString + "," + k.ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                ' With only one known step, both points handed on below are that same step.
                If ih = 0 Then ih = il : RV2 = RV1
                ' If no step on the diagonal is known, the edge point keeps the sentinel.
                ' Otherwise Location(0) is passed as the edge point's position, and Location(il)
                ' and Location(ih) as the positions of the found steps, so each diagonal step is
                ' placed with the one-axis Location rather than its distance in 3D.
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next

        ' Edge (j,Elements,0) searches the diagonal (j,Elements-k,k).
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues(j.ToString + "," + Elements.ToString + ",0"), RealVariable)
            ' With Elements = 4 and j = 1 the steps are (1,3,1), (1,2,2) and (1,1,3); if only
            ' (1,2,2) and (1,1,3) are known, il = 2 and ih = 3.
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point
                For k = il + 1 To Elements - 1
                    RV1 = CType(ArrayValues(j.ToString + "," + (Elements - k).ToString + "," + k.ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    RV2 = CType(ArrayValues(j.ToString + "," + (Elements - k).ToString + "," + k.ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                If ih = 0 Then ih = il : RV2 = RV1
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next

        'Check y direction
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues("0," + j.ToString + ",0"), RealVariable)
            ' (0,j,0) looks along (k,j,k), with the first and third indices rising together while
            ' j stays fixed; for Elements = 3 only the steps (1,j,1) and (2,j,2) exist.
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point
                For k = il + 1 To Elements - 1
                    RV1 = CType(ArrayValues(k.ToString + "," + j.ToString + "," + k.ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    RV2 = CType(ArrayValues(k.ToString + "," + j.ToString + "," + k.ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                If ih = 0 Then ih = il : RV2 = RV1
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next

        ' (Elements,j,0) steps in along (Elements-k,j,k), with the first index falling as the
        ' third rises; for Elements = 5 and j = 2 the steps are (4,2,1), (3,2,2), (2,2,3) and
        ' (1,2,4).
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues(Elements.ToString + "," + j.ToString + ",0"), RealVariable)
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point
                For k = il + 1 To Elements - 1
                    RV1 = CType(ArrayValues((Elements - k).ToString + "," + j.ToString + "," + k.ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    RV2 = CType(ArrayValues((Elements - k).ToString + "," + j.ToString + "," + k.ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                If ih = 0 Then ih = il : RV2 = RV1
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next

        'Check z direction
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues(j.ToString + ",0," + Elements.ToString), RealVariable)
            ' This pass repairs the edge (j,0,Elements), which runs along the first index at the
            ' far end of the third, stepping in along (j,k,Elements-k).
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point
                For k = il + 1 To Elements - 1
                    RV1 = CType(ArrayValues(j.ToString + "," + k.ToString + "," + (Elements - k).ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    RV2 = CType(ArrayValues(j.ToString + "," + k.ToString + "," + (Elements - k).ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                If ih = 0 Then ih = il : RV2 = RV1
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next

        ' Edge (j,Elements,Elements) searches the diagonal (j,Elements-k,Elements-k).
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues(j.ToString + "," + Elements.ToString + "," + Elements.ToString), RealVariable)
            ' With Elements = 4 and j = 3 the steps are (3,3,3), (3,2,2) and (3,1,1), with both
            ' outer indices falling from Elements toward 0.
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point
                For k = il + 1 To Elements - 1
                    RV1 = CType(ArrayValues(j.ToString + "," + (Elements - k).ToString + "," + (Elements - k).ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    RV2 = CType(ArrayValues(j.ToString + "," + (Elements - k).ToString + "," + (Elements - k).ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                If ih = 0 Then ih = il : RV2 = RV1
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next

        ' (0,j,Elements) steps in along (k,j,Elements-k), rising on the first index and falling on
        ' the third.
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues("0," + j.ToString + "," + Elements.ToString), RealVariable)
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point
                For k = il + 1 To Elements - 1
                    RV1 = CType(ArrayValues(k.ToString + "," + j.ToString + "," + (Elements - k).ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    RV2 = CType(ArrayValues(k.ToString + "," + j.ToString + "," + (Elements - k).ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                If ih = 0 Then ih = il : RV2 = RV1
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next

        ' (Elements,j,Elements) steps in along (Elements-k,j,Elements-k), with both outer indices
        ' falling together.
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues(Elements.ToString + "," + j.ToString + "," + Elements.ToString), RealVariable)
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point
                For k = il + 1 To Elements - 1
                    RV1 = CType(ArrayValues((Elements - k).ToString + "," + j.ToString + "," + (Elements - k).ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    RV2 = CType(ArrayValues((Elements - k).ToString + "," + j.ToString + "," + (Elements - k).ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                If ih = 0 Then ih = il : RV2 = RV1
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next


        ' The last four passes repair the edges that run along the third index; (0,0,j) looks
        ' along (k,k,j).
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues("0,0," + j.ToString), RealVariable)
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point
                For k = il + 1 To Elements - 1
                    RV1 = CType(ArrayValues(k.ToString + "," + k.ToString + "," + j.ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    RV2 = CType(ArrayValues(k.ToString + "," + k.ToString + "," + j.ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                If ih = 0 Then ih = il : RV2 = RV1
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next


        ' Edge (0,Elements,j) searches the diagonal (k,Elements-k,j).
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues("0," + Elements.ToString + "," + j.ToString), RealVariable)
            ' With Elements = 4 and j = 2 the steps are (1,3,2), (2,2,2) and (3,1,2).
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point 
                For k = il + 1 To Elements - 1
                    RV1 = CType(ArrayValues(k.ToString + "," + (Elements - k).ToString + "," + j.ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    RV2 = CType(ArrayValues(k.ToString + "," + (Elements - k).ToString + "," + j.ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                If ih = 0 Then ih = il : RV2 = RV1
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next

        ' (Elements,0,j) looks along (Elements-k,k,j), the mirror of the pass above across the
        ' first index.
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues(Elements.ToString + ",0," + j.ToString), RealVariable)
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point 
                For k = il + 1 To Elements - 1
                    RV1 = CType(ArrayValues((Elements - k).ToString + "," + k.ToString + "," + j.ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    RV2 = CType(ArrayValues((Elements - k).ToString + "," + k.ToString + "," + j.ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                If ih = 0 Then ih = il : RV2 = RV1
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next

        ' (Elements,Elements,j) looks along (Elements-k,Elements-k,j); after this pass all twelve
        ' edges have been tried.
        For j = 1 To Elements - 1
            'Build LHC slice until bottom of disappearing
            RV = CType(ArrayValues(Elements.ToString + "," + Elements.ToString + "," + j.ToString), RealVariable)
            If RV.Value = (-2.0E+99) Then
                'New main case for disappearing variables!
                il = 0
                ih = 0
                'Find 1st point 
                For k = il + 1 To Elements - 1
                    RV1 = CType(ArrayValues((Elements - k).ToString + "," + (Elements - k).ToString + "," + j.ToString), RealVariable)
                    If RV1.Value <> -2.0E+99 Then
                        il = k
                        Exit For
                    End If
                Next
                'Find 2nd point
                For k = il + 1 To Elements - 1
                    RV2 = CType(ArrayValues((Elements - k).ToString + "," + (Elements - k).ToString + "," + j.ToString), RealVariable)
                    If RV2.Value <> -2.0E+99 Then
                        ih = k
                        Exit For
                    End If
                Next
                If ih = 0 Then ih = il : RV2 = RV1
                If il <> 0 Then
                    'Interpolate onto variable
                    RV.Value = LinearInterpolate(Location(0), Location(il), _
                            RV1.Value, Location(ih), RV2.Value)
                End If
            End If
        Next

        ''Done the 6 axes
        'Major points
        RV = CType(ArrayValues("0,0,0"), RealVariable)
        ' A corner still at the sentinel takes the plain mean of its three neighbours one step in
        ' along each axis. These are edge points read after the edge passes, so repaired edge
        ' values count; neighbours 3, 6 and 9 give 6.
        If RV.Value = (-2.0E+99) Then
            VU1S2T1 = CType(ArrayValues("1,0,0"), RealVariable)
            VU1S1T2 = CType(ArrayValues("0,1,0"), RealVariable)
            VU1S2T2 = CType(ArrayValues("0,0,1"), RealVariable)
            RV.Value = (VU1S2T1.Value + VU1S1T2.Value + VU1S2T2.Value) / 3.0#
        End If

        ' At (Elements,0,0) the first-index neighbour steps back to Elements-1, while the other
        ' two step up from 0 to 1.
        RV = CType(ArrayValues(Elements.ToString + ",0,0"), RealVariable)
        If RV.Value = (-2.0E+99) Then
            VU1S2T1 = CType(ArrayValues((Elements - 1).ToString + ",0,0"), RealVariable)
            VU1S1T2 = CType(ArrayValues(Elements.ToString + ",1,0"), RealVariable)
            VU1S2T2 = CType(ArrayValues(Elements.ToString + ",0,1"), RealVariable)
            RV.Value = (VU1S2T1.Value + VU1S1T2.Value + VU1S2T2.Value) / 3.0#
        End If

        ' At (0,Elements,0) it is the second-index neighbour that steps back to Elements-1.
        RV = CType(ArrayValues("0," + Elements.ToString + ",0"), RealVariable)
        If RV.Value = (-2.0E+99) Then
            VU1S2T1 = CType(ArrayValues("1," + Elements.ToString + ",0"), RealVariable)
            VU1S1T2 = CType(ArrayValues("0," + (Elements - 1).ToString + ",0"), RealVariable)
            VU1S2T2 = CType(ArrayValues("0," + Elements.ToString + ",1"), RealVariable)
            RV.Value = (VU1S2T1.Value + VU1S1T2.Value + VU1S2T2.Value) / 3.0#
        End If

        ' (Elements,Elements,0) steps back on the first two indices and up on the third.
        RV = CType(ArrayValues(Elements.ToString + "," + Elements.ToString + ",0"), RealVariable)
        If RV.Value = (-2.0E+99) Then
            VU1S2T1 = CType(ArrayValues((Elements - 1).ToString + "," + Elements.ToString + ",0"), RealVariable)
            VU1S1T2 = CType(ArrayValues(Elements.ToString + "," + (Elements - 1).ToString + ",0"), RealVariable)
            VU1S2T2 = CType(ArrayValues(Elements.ToString + "," + Elements.ToString + ",1"), RealVariable)
            RV.Value = (VU1S2T1.Value + VU1S1T2.Value + VU1S2T2.Value) / 3.0#
        End If

        ' On the far face of the third index, that index steps back to Elements-1 while the other
        ' two step up from 0.
        RV = CType(ArrayValues("0,0," + Elements.ToString), RealVariable)
        If RV.Value = (-2.0E+99) Then
            VU1S2T1 = CType(ArrayValues("1,0," + Elements.ToString), RealVariable)
            VU1S1T2 = CType(ArrayValues("0,1," + Elements.ToString), RealVariable)
            VU1S2T2 = CType(ArrayValues("0,0," + (Elements - 1).ToString), RealVariable)
            RV.Value = (VU1S2T1.Value + VU1S1T2.Value + VU1S2T2.Value) / 3.0#
        End If

        ' (Elements,0,Elements) steps back on the first and third indices and up on the second.
        RV = CType(ArrayValues(Elements.ToString + ",0," + Elements.ToString), RealVariable)
        If RV.Value = (-2.0E+99) Then
            VU1S2T1 = CType(ArrayValues((Elements - 1).ToString + ",0," + Elements.ToString), RealVariable)
            VU1S1T2 = CType(ArrayValues(Elements.ToString + ",1," + Elements.ToString), RealVariable)
            VU1S2T2 = CType(ArrayValues(Elements.ToString + ",0," + (Elements - 1).ToString), RealVariable)
            RV.Value = (VU1S2T1.Value + VU1S1T2.Value + VU1S2T2.Value) / 3.0#
        End If

        ' (0,Elements,Elements) steps up on the first index and back on the other two.
        RV = CType(ArrayValues("0," + Elements.ToString + "," + Elements.ToString), RealVariable)
        If RV.Value = (-2.0E+99) Then
            VU1S2T1 = CType(ArrayValues("1," + Elements.ToString + "," + Elements.ToString), RealVariable)
            VU1S1T2 = CType(ArrayValues("0," + (Elements - 1).ToString + "," + Elements.ToString), RealVariable)
            VU1S2T2 = CType(ArrayValues("0," + Elements.ToString + "," + (Elements - 1).ToString), RealVariable)
            RV.Value = (VU1S2T1.Value + VU1S1T2.Value + VU1S2T2.Value) / 3.0#
        End If

        ' The far corner steps back on all three indices; for Elements = 4 it averages (3,4,4),
        ' (4,3,4) and (4,4,3).
        RV = CType(ArrayValues(Elements.ToString + "," + Elements.ToString + "," + Elements.ToString), RealVariable)
        If RV.Value = (-2.0E+99) Then
            VU1S2T1 = CType(ArrayValues((Elements - 1).ToString + "," + Elements.ToString + "," + Elements.ToString), RealVariable)
            VU1S1T2 = CType(ArrayValues(Elements.ToString + "," + (Elements - 1).ToString + "," + Elements.ToString), RealVariable)
            VU1S2T2 = CType(ArrayValues(Elements.ToString + "," + Elements.ToString + "," + (Elements - 1).ToString), RealVariable)
            RV.Value = (VU1S2T1.Value + VU1S1T2.Value + VU1S2T2.Value) / 3.0#
        End If

        'Determine which direction lies the interior
        For i = 1 To Elements - 1
            ' Interior points are visited in ascending i, then j, then k, and each repair is
            ' written into ArrayValues at once. A point filled earlier in the sweep can therefore
            ' serve as a neighbour for a later one, while a later point cannot help an earlier one
            ' in the same sweep.
            For j = 1 To Elements - 1
                For k = 1 To Elements - 1
                    RV = CType(ArrayValues(i.ToString + "," + j.ToString + "," + k.ToString), RealVariable)
                    If RV.Value = (-2.0E+99) Then
                        'New main case for disappearing variables!
                        Dim IEl, IEh As Integer
                        Dim JEl, JEh As Integer
                        Dim KEl, KEh As Integer
                        ' The neighbours are the eight diagonal corners at i±1, j±1, k±1, so the
                        ' point sits at the centre of their box, and its six face-adjacent points
                        ' are not used. For (1,1,1) the box runs from (0,0,0) to (2,2,2) and takes
                        ' in shell points that the edge and corner steps may already have
                        ' repaired.
                        IEl = i - 1
                        IEh = i + 1
                        JEl = j - 1
                        JEh = j + 1
                        KEl = k - 1
                        KEh = k + 1
                        ' Neighbours are read in the order TriLinearInterpolate takes them in
                        ' Interpolate: low third index first, and on each face (low i, low j),
                        ' (high i, low j), (low i, high j), (high i, high j).
                        VU1S1T1 = CType(ArrayValues(IEl.ToString + "," + JEl.ToString + "," + KEl.ToString), RealVariable)
                        VU2S1T1 = CType(ArrayValues(IEh.ToString + "," + JEl.ToString + "," + KEl.ToString), RealVariable)
                        VU1S2T1 = CType(ArrayValues(IEl.ToString + "," + JEh.ToString + "," + KEl.ToString), RealVariable)
                        VU2S2T1 = CType(ArrayValues(IEh.ToString + "," + JEh.ToString + "," + KEl.ToString), RealVariable)

                        VU1S1T2 = CType(ArrayValues(IEl.ToString + "," + JEl.ToString + "," + KEh.ToString), RealVariable)
                        VU2S1T2 = CType(ArrayValues(IEh.ToString + "," + JEl.ToString + "," + KEh.ToString), RealVariable)
                        VU1S2T2 = CType(ArrayValues(IEl.ToString + "," + JEh.ToString + "," + KEh.ToString), RealVariable)
                        VU2S2T2 = CType(ArrayValues(IEh.ToString + "," + JEh.ToString + "," + KEh.ToString), RealVariable)

                        ' Location serves x, y and z alike. A point with a neighbour still unknown,
                        ' or whose interpolation fails, is left at the sentinel.
                        Try
                            ' And evaluates all eight comparisons before deciding, and because
                            ' this is a single-line If, only the assignment is conditional; the
                            ' interior point's own Location values serve as its coordinates.
                            If VU1S1T1.Value <> -2.0E+99 And VU2S1T1.Value <> -2.0E+99 And VU1S2T1.Value <> -2.0E+99 And VU2S2T1.Value <> -2.0E+99 And _
                                VU1S1T2.Value <> -2.0E+99 And VU2S1T2.Value <> -2.0E+99 And VU1S2T2.Value <> -2.0E+99 And VU2S2T2.Value <> -2.0E+99 Then RV.Value = _
                            TriLinearInterpolate(Location(i), Location(j), Location(k), Location(IEl), Location(IEh), _
                                Location(JEl), Location(JEh), Location(KEl), Location(KEh), _
                                VU1S1T1.Value, VU2S1T1.Value, VU1S2T1.Value, VU2S2T1.Value, _
                                VU1S1T2.Value, VU2S1T2.Value, VU1S2T2.Value, VU2S2T2.Value)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            Next
        Next

        ' The derivative repair repeats the value steps on Derivative in the same order: twelve
        ' edges, eight corners, then the interior. It runs under the same test Interpolate uses
        ' before writing derivatives. Non-state points also carry the sentinel derivative and are
        ' repaired like missing ones.
        If HasStates AndAlso Not IsSpatial AndAlso Not IsIntegral Then
            'Interpolate onto derivatives
            'Major points

            'Check x direction
            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues(j.ToString + ",0,0"), RealVariable)
                ' Derivative passes test only Derivative; a point may have a known value but an
                ' unknown derivative, so these passes can act where the value passes did not.
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues(j.ToString + "," + k.ToString + "," + k.ToString), RealVariable)
                        ' A diagonal point qualifies by its derivative alone, whatever its value.
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues(j.ToString + "," + k.ToString + "," + k.ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    ' As for values, a single known step is used as both points, and with none the
                    ' edge derivative keeps the sentinel.
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next

            ' (j,Elements,0) along (j,Elements-k,k), as in the value pass.
            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues(j.ToString + "," + Elements.ToString + ",0"), RealVariable)
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues(j.ToString + "," + (Elements - k).ToString + "," + k.ToString), RealVariable)
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues(j.ToString + "," + (Elements - k).ToString + "," + k.ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next

            'Check y direction
            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues("0," + j.ToString + ",0"), RealVariable)
                ' (0,j,0) along (k,j,k).
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues(k.ToString + "," + j.ToString + "," + k.ToString), RealVariable)
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues(k.ToString + "," + j.ToString + "," + k.ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next

            ' (Elements,j,0) along (Elements-k,j,k).
            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues(Elements.ToString + "," + j.ToString + ",0"), RealVariable)
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues((Elements - k).ToString + "," + j.ToString + "," + k.ToString), RealVariable)
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues((Elements - k).ToString + "," + j.ToString + "," + k.ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next

            'Check z direction
            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues(j.ToString + ",0," + Elements.ToString), RealVariable)
                ' (j,0,Elements) along (j,k,Elements-k).
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues(j.ToString + "," + k.ToString + "," + (Elements - k).ToString), RealVariable)
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues(j.ToString + "," + k.ToString + "," + (Elements - k).ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next

            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues(j.ToString + "," + Elements.ToString + "," + Elements.ToString), RealVariable)
                ' (j,Elements,Elements) along (j,Elements-k,Elements-k).
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues(j.ToString + "," + (Elements - k).ToString + "," + (Elements - k).ToString), RealVariable)
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues(j.ToString + "," + (Elements - k).ToString + "," + (Elements - k).ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next

            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues("0," + j.ToString + "," + Elements.ToString), RealVariable)
                ' (0,j,Elements) along (k,j,Elements-k).
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues(k.ToString + "," + j.ToString + "," + (Elements - k).ToString), RealVariable)
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues(k.ToString + "," + j.ToString + "," + (Elements - k).ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next

            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues(Elements.ToString + "," + j.ToString + "," + Elements.ToString), RealVariable)
                ' (Elements,j,Elements) along (Elements-k,j,Elements-k).
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues((Elements - k).ToString + "," + j.ToString + "," + (Elements - k).ToString), RealVariable)
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues((Elements - k).ToString + "," + j.ToString + "," + (Elements - k).ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next


            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues("0,0," + j.ToString), RealVariable)
                ' (0,0,j) along (k,k,j); the remaining passes cover the edges along the third
                ' index.
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues(k.ToString + "," + k.ToString + "," + j.ToString), RealVariable)
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues(k.ToString + "," + k.ToString + "," + j.ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next


            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues("0," + Elements.ToString + "," + j.ToString), RealVariable)
                ' (0,Elements,j) along (k,Elements-k,j).
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point 
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues(k.ToString + "," + (Elements - k).ToString + "," + j.ToString), RealVariable)
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues(k.ToString + "," + (Elements - k).ToString + "," + j.ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next

            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues(Elements.ToString + ",0," + j.ToString), RealVariable)
                ' (Elements,0,j) along (Elements-k,k,j).
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point 
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues((Elements - k).ToString + "," + k.ToString + "," + j.ToString), RealVariable)
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues((Elements - k).ToString + "," + k.ToString + "," + j.ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next

            For j = 1 To Elements - 1
                'Build LHC slice until bottom of disappearing
                RV = CType(ArrayValues(Elements.ToString + "," + Elements.ToString + "," + j.ToString), RealVariable)
                ' (Elements,Elements,j) along (Elements-k,Elements-k,j), the last edge for
                ' derivatives.
                If RV.Derivative = (-2.0E+99) Then
                    'New main case for disappearing variables!
                    il = 0
                    ih = 0
                    'Find 1st point 
                    For k = il + 1 To Elements - 1
                        RV1 = CType(ArrayValues((Elements - k).ToString + "," + (Elements - k).ToString + "," + j.ToString), RealVariable)
                        If RV1.Derivative <> -2.0E+99 Then
                            il = k
                            Exit For
                        End If
                    Next
                    'Find 2nd point
                    For k = il + 1 To Elements - 1
                        RV2 = CType(ArrayValues((Elements - k).ToString + "," + (Elements - k).ToString + "," + j.ToString), RealVariable)
                        If RV2.Derivative <> -2.0E+99 Then
                            ih = k
                            Exit For
                        End If
                    Next
                    If ih = 0 Then ih = il : RV2 = RV1
                    If il <> 0 Then
                        'Interpolate onto variable
                        RV.Derivative = LinearInterpolate(Location(0), Location(il), _
                                RV1.Derivative, Location(ih), RV2.Derivative)
                    End If
                End If
            Next

            'Done the 6 axes
            'Major points
            RV = CType(ArrayValues("0,0,0"), RealVariable)
            ' Corner derivatives average the three edge-neighbour derivatives after the derivative
            ' edge passes; neighbour derivatives -1, 0 and 4 give 1.
            If RV.Derivative = (-2.0E+99) Then
                VU1S2T1 = CType(ArrayValues("1,0,0"), RealVariable)
                VU1S1T2 = CType(ArrayValues("0,1,0"), RealVariable)
                VU1S2T2 = CType(ArrayValues("0,0,1"), RealVariable)
                RV.Derivative = (VU1S2T1.Derivative + VU1S1T2.Derivative + VU1S2T2.Derivative) / 3.0#
            End If

            ' Each corner uses the same three neighbours as its value counterpart above.
            RV = CType(ArrayValues(Elements.ToString + ",0,0"), RealVariable)
            If RV.Derivative = (-2.0E+99) Then
                VU1S2T1 = CType(ArrayValues((Elements - 1).ToString + ",0,0"), RealVariable)
                VU1S1T2 = CType(ArrayValues(Elements.ToString + ",1,0"), RealVariable)
                VU1S2T2 = CType(ArrayValues(Elements.ToString + ",0,1"), RealVariable)
                RV.Derivative = (VU1S2T1.Derivative + VU1S1T2.Derivative + VU1S2T2.Derivative) / 3.0#
            End If

            RV = CType(ArrayValues("0," + Elements.ToString + ",0"), RealVariable)
            If RV.Derivative = (-2.0E+99) Then
                VU1S2T1 = CType(ArrayValues("1," + Elements.ToString + ",0"), RealVariable)
                VU1S1T2 = CType(ArrayValues("0," + (Elements - 1).ToString + ",0"), RealVariable)
                VU1S2T2 = CType(ArrayValues("0," + Elements.ToString + ",1"), RealVariable)
                RV.Derivative = (VU1S2T1.Derivative + VU1S1T2.Derivative + VU1S2T2.Derivative) / 3.0#
            End If

            RV = CType(ArrayValues(Elements.ToString + "," + Elements.ToString + ",0"), RealVariable)
            If RV.Derivative = (-2.0E+99) Then
                VU1S2T1 = CType(ArrayValues((Elements - 1).ToString + "," + Elements.ToString + ",0"), RealVariable)
                VU1S1T2 = CType(ArrayValues(Elements.ToString + "," + (Elements - 1).ToString + ",0"), RealVariable)
                VU1S2T2 = CType(ArrayValues(Elements.ToString + "," + Elements.ToString + ",1"), RealVariable)
                RV.Derivative = (VU1S2T1.Derivative + VU1S1T2.Derivative + VU1S2T2.Derivative) / 3.0#
            End If

            RV = CType(ArrayValues("0,0," + Elements.ToString), RealVariable)
            If RV.Derivative = (-2.0E+99) Then
                VU1S2T1 = CType(ArrayValues("1,0," + Elements.ToString), RealVariable)
                VU1S1T2 = CType(ArrayValues("0,1," + Elements.ToString), RealVariable)
                VU1S2T2 = CType(ArrayValues("0,0," + (Elements - 1).ToString), RealVariable)
                RV.Derivative = (VU1S2T1.Derivative + VU1S1T2.Derivative + VU1S2T2.Derivative) / 3.0#
            End If

            RV = CType(ArrayValues(Elements.ToString + ",0," + Elements.ToString), RealVariable)
            If RV.Derivative = (-2.0E+99) Then
                VU1S2T1 = CType(ArrayValues((Elements - 1).ToString + ",0," + Elements.ToString), RealVariable)
                VU1S1T2 = CType(ArrayValues(Elements.ToString + ",1," + Elements.ToString), RealVariable)
                VU1S2T2 = CType(ArrayValues(Elements.ToString + ",0," + (Elements - 1).ToString), RealVariable)
                RV.Derivative = (VU1S2T1.Derivative + VU1S1T2.Derivative + VU1S2T2.Derivative) / 3.0#
            End If

            RV = CType(ArrayValues("0," + Elements.ToString + "," + Elements.ToString), RealVariable)
            If RV.Derivative = (-2.0E+99) Then
                VU1S2T1 = CType(ArrayValues("1," + Elements.ToString + "," + Elements.ToString), RealVariable)
                VU1S1T2 = CType(ArrayValues("0," + (Elements - 1).ToString + "," + Elements.ToString), RealVariable)
                VU1S2T2 = CType(ArrayValues("0," + Elements.ToString + "," + (Elements - 1).ToString), RealVariable)
                RV.Derivative = (VU1S2T1.Derivative + VU1S1T2.Derivative + VU1S2T2.Derivative) / 3.0#
            End If

            ' The far corner steps back on all three indices, as for values.
            RV = CType(ArrayValues(Elements.ToString + "," + Elements.ToString + "," + Elements.ToString), RealVariable)
            If RV.Derivative = (-2.0E+99) Then
                VU1S2T1 = CType(ArrayValues((Elements - 1).ToString + "," + Elements.ToString + "," + Elements.ToString), RealVariable)
                VU1S1T2 = CType(ArrayValues(Elements.ToString + "," + (Elements - 1).ToString + "," + Elements.ToString), RealVariable)
                VU1S2T2 = CType(ArrayValues(Elements.ToString + "," + Elements.ToString + "," + (Elements - 1).ToString), RealVariable)
                RV.Derivative = (VU1S2T1.Derivative + VU1S1T2.Derivative + VU1S2T2.Derivative) / 3.0#
            End If

            'Determine which direction lies the interior
            For i = 1 To Elements - 1
                ' This sweep runs after the interior value sweep and reads only Derivative, so the
                ' values repaired there have no effect on it.
                For j = 1 To Elements - 1
                    For k = 1 To Elements - 1
                        ' Interior derivatives follow the same visiting-order dependence as the
                        ' values; an unknown neighbour or a failed interpolation leaves the sentinel.
                        RV = CType(ArrayValues(i.ToString + "," + j.ToString + "," + k.ToString), RealVariable)
                        If RV.Derivative = (-2.0E+99) Then
                            'New main case for disappearing variables!
                            Dim IEl, IEh As Integer
                            Dim JEl, JEh As Integer
                            Dim KEl, KEh As Integer
                            IEl = i - 1
                            IEh = i + 1
                            JEl = j - 1
                            JEh = j + 1
                            KEl = k - 1
                            KEh = k + 1
                            ' Same eight-corner box and argument order as the value fill, with
                            ' each neighbour's Derivative in place of its Value.
                            VU1S1T1 = CType(ArrayValues(IEl.ToString + "," + JEl.ToString + "," + KEl.ToString), RealVariable)
                            VU2S1T1 = CType(ArrayValues(IEh.ToString + "," + JEl.ToString + "," + KEl.ToString), RealVariable)
                            VU1S2T1 = CType(ArrayValues(IEl.ToString + "," + JEh.ToString + "," + KEl.ToString), RealVariable)
                            VU2S2T1 = CType(ArrayValues(IEh.ToString + "," + JEh.ToString + "," + KEl.ToString), RealVariable)

                            VU1S1T2 = CType(ArrayValues(IEl.ToString + "," + JEl.ToString + "," + KEh.ToString), RealVariable)
                            VU2S1T2 = CType(ArrayValues(IEh.ToString + "," + JEl.ToString + "," + KEh.ToString), RealVariable)
                            VU1S2T2 = CType(ArrayValues(IEl.ToString + "," + JEh.ToString + "," + KEh.ToString), RealVariable)
                            VU2S2T2 = CType(ArrayValues(IEh.ToString + "," + JEh.ToString + "," + KEh.ToString), RealVariable)

                            Try
                                If VU1S1T1.Derivative <> -2.0E+99 And VU2S1T1.Derivative <> -2.0E+99 And VU1S2T1.Derivative <> -2.0E+99 And VU2S2T1.Derivative <> -2.0E+99 And _
                                    VU1S1T2.Derivative <> -2.0E+99 And VU2S1T2.Derivative <> -2.0E+99 And VU1S2T2.Derivative <> -2.0E+99 And VU2S2T2.Derivative <> -2.0E+99 Then RV.Derivative = _
                                TriLinearInterpolate(Location(i), Location(j), Location(k), Location(IEl), Location(IEh), _
                                    Location(JEl), Location(JEh), Location(KEl), Location(KEh), _
                                    VU1S1T1.Derivative, VU2S1T1.Derivative, VU1S2T1.Derivative, VU2S2T1.Derivative, _
                                    VU1S1T2.Derivative, VU2S1T2.Derivative, VU1S2T2.Derivative, VU2S2T2.Derivative)
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                Next
            Next
        End If

        ' Only the local flowsheet reference is dropped; the repaired entries stay in ArrayValues
        ' for Interpolate to read.
        FSO = Nothing
    End Sub

End Class
End Namespace
