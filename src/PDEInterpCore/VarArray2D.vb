Namespace PDEInterpCore

''' <summary>
''' A square grid of (Elements + 1) by (Elements + 1) RealVariable entries, keyed "i,j" with no
''' spaces. Both directions share the same Location array and the same domain nodes, so the spacing
''' is identical along each axis.
''' </summary>
Public Class VarArray2D

    Inherits PDEInterpCore.VarArray

    Sub New(ByVal Domain As Object)
        MyBase.New(Domain)
    End Sub

    ''' <summary>
    ''' Bilinearly maps the grid entries onto every (i, j) pair of domain nodes and writes the
    ''' result to each flowsheet variable that resolves. It assumes GetValues has already filled
    ''' ArrayValues.
    ''' </summary>
    Overrides Sub Interpolate(ByVal Stretch As Boolean)

        Dim fnode, f11, f12, f21, f22 As RealVariable
        Dim i, j, k, yl, yh, xl, xh As Integer
        Dim v As Object
        Dim key As String
        Dim xBracketMoved, yBracketMoved As Boolean
        Dim oldLength, newLength As Double

        ' Without stretching, element locations and node values are compared as they are. With
        ' stretching, both are scaled to a fraction of their own length. For example, with
        ' DomainLength 2 and a 4 m domain, element location 1 and node 2 m both map to 0.5.
        If Stretch = False Then
            oldLength = 1.0#
            newLength = 1.0#
        Else
            oldLength = Me.DomainLength
            newLength = Me.DomainObject.Length.Value("BaseUnits")
        End If

        'Loop over interpolation points
        xl = 0
        xh = 0
        xBracketMoved = True

        ' The bracket indices xl/xh persist across i, and the search only moves forward. This
        ' relies on domain node values increasing with i.
        For i = 0 To Me.DomainObject.EndNode.Value

            'Build data for second direction 
            yl = 0
            yh = 0
            yBracketMoved = True

            ' xl becomes the last element at or below the node, and xh the first element after xl
            ' at or above it.
            If xl = 0 And xh = 0 Then   'This is the first time through
                For k = xl To Me.Elements
                    If Me.Location(k) / oldLength <= Me.DomainObject.Value(i).Value("BaseUnits") / newLength Then xl = k        'Should never not equal at least a value of zero
                    If Me.Location(k) / oldLength > Me.DomainObject.Value(i).Value("BaseUnits") / newLength Then Exit For
                Next
                For k = xl + 1 To Me.Elements
                    If Me.Location(k) / oldLength >= Me.DomainObject.Value(i).Value("BaseUnits") / newLength Then xh = k : Exit For
                Next
                xBracketMoved = True
            Else    'We can assume that Elements, Location() and DomainObject have not changed since we looped.
                'That is, the previous call did not cause a repeat and new elements were not added
                'So, the index into the Location() array for this call to x should be the same or higher than the
                'last call.  We need to simply search forward to find the correct index value.

                If Me.DomainObject.Value(i).Value("BaseUnits") / newLength > Me.Location(xh) / oldLength Then
                    ' This runs only when the node has passed the current upper bracket. The search
                    ' resumes from the old upper, and the lower follows it to the last element below
                    ' the node.
                    xl = xh
                    For k = xl + 1 To Me.Elements
                        If Me.Location(k) / oldLength >= Me.DomainObject.Value(i).Value("BaseUnits") / newLength Then xh = k : Exit For
                        ' An element passed on the way becomes the lower bracket, and the upper too if
                        ' no element lies at or past the node.
                        xl = k
                        xh = k
                    Next
                    xBracketMoved = True
                Else
                    ' When the bracket is unchanged, xBracketMoved stays False so the four corner
                    ' entries are not looked up again.
                    xBracketMoved = False
                End If

            End If

            ' yl/yh are reset for every i, so the y bracket is searched from the start on each row
            ' and yBracketMoved is True at j = 0.
            For j = 0 To Me.DomainObject.EndNode.Value

                If yl = 0 And yh = 0 Then   'This is the first time through
                    For k = yl To Me.Elements
                        If Me.Location(k) / oldLength <= Me.DomainObject.Value(j).Value("BaseUnits") / newLength Then yl = k       'Should never not equal at least a value of zero
                        If Me.Location(k) / oldLength > Me.DomainObject.Value(j).Value("BaseUnits") / newLength Then Exit For
                    Next
                    For k = yl + 1 To Me.Elements
                        If Me.Location(k) / oldLength >= Me.DomainObject.Value(j).Value("BaseUnits") / newLength Then yh = k : Exit For
                    Next
                    yBracketMoved = True
                Else 'We can assume that Elements, Location() and DomainObject have not changed since we looped.
                    'That is, the previous call did not cause a repeat and new elements were not added
                    'So, the index into the Location() array for this call to x should be the same or higher than the
                    'last call.  We need to simply search forward to find the correct index value.

                    If Me.DomainObject.Value(j).Value("BaseUnits") / newLength > Me.Location(yh) / oldLength Then
                        yl = yh
                        For k = yl + 1 To Me.Elements
                            If Me.Location(k) / oldLength >= Me.DomainObject.Value(j).Value("BaseUnits") / newLength Then yh = k : Exit For
                            ' An element passed on the way becomes the lower bracket, and the upper too if
                            ' no element lies at or past the node.
                            yl = k
                            yh = k
                        Next
                        yBracketMoved = True
                    Else
                        yBracketMoved = False
                    End If

                End If

                ' f11 = (xl,yl), f12 = (xh,yl), f21 = (xl,yh), f22 = (xh,yh). The first key index
                ' is the x direction.
                If xBracketMoved = True Or yBracketMoved = True Then
                    f11 = Me.ArrayValues(xl.ToString & "," & yl.ToString)
                    f12 = Me.ArrayValues(xh.ToString & "," & yl.ToString)
                    f21 = Me.ArrayValues(xl.ToString & "," & yh.ToString)
                    f22 = Me.ArrayValues(xh.ToString & "," & yh.ToString)
                End If

                key = String.Format(Me.VarPattern, i, j)
                Try
                    ' A failed Resolve is treated like an absent variable, and that node is
                    ' skipped.
                    v = Me.FlowsheetObject.Resolve(key)           'Find the variable in flowsheet
                Catch ex As Exception
                    v = Nothing
                End Try

                If Not v Is Nothing Then
                    ' The two diagonal end corners are copied straight from the grid rather than
                    ' interpolated. The other two corners go through the bilinear branch.
                    If i = j And i = 0 Then
                        fnode = Me.ArrayValues(i.ToString & "," & j.ToString)
                        v.Value("BaseUnits") = fnode.Value
                        ' Derivatives are written only for state-bearing, non-spatial,
                        ' non-integral arrays, which matches the condition under which GetValues
                        ' fills them.
                        If HasStates = True And IsSpatial = False And IsIntegral = False Then v.Derivative = fnode.Derivative
                    ElseIf i = j AndAlso i = Me.DomainObject.EndNode.Value Then
                        fnode = Me.ArrayValues(Me.Elements.ToString & "," & Me.Elements.ToString)
                        v.Value("BaseUnits") = fnode.Value
                        If HasStates = True And IsSpatial = False And IsIntegral = False Then v.Derivative = fnode.Derivative
                    Else
                        Try
                            ' The node coordinates are multiplied by oldLength/newLength to bring them
                            ' back to the scale of Location. In the example above, node 2 m becomes
                            ' element location 1.
                            v.Value("BaseUnits") = Me.BiLinearInterpolate(Me.DomainObject.Value(i).Value("BaseUnits") * oldLength / newLength, Me.DomainObject.Value(j).Value("BaseUnits") * oldLength / newLength, Me.Location(xl), Me.Location(xh), Me.Location(yl), Me.Location(yh), f11.Value, f12.Value, f21.Value, f22.Value)
                            If HasStates = True And IsSpatial = False And IsIntegral = False Then v.Derivative = Me.BiLinearInterpolate(Me.DomainObject.Value(i).Value("BaseUnits") * oldLength / newLength, Me.DomainObject.Value(j).Value("BaseUnits") * oldLength / newLength, Me.Location(xl), Me.Location(xh), Me.Location(yl), Me.Location(yh), f11.Derivative, f12.Derivative, f21.Derivative, f22.Derivative)       'Only interpolate states
                        Catch ex As Exception
                            ' An interpolation failure is reported and the loop continues, so that
                            ' variable keeps its previous value.
                            Me.DomainObject.Application.Msg("PDEInterpolate: Error in interpolation at point (" & i.ToString & "," & j.ToString & ") - " & ex.Message)
                        End Try
                    End If

                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Builds ArrayValues from the flowsheet with a single Resolve per grid entry. It then fills
    ''' missing entries, first on the four edges, then in the interior, then at the corners, first
    ''' for values and then for derivatives.
    ''' </summary>
    Overrides Sub GetValues()

        'This subroutine gets all the values from the flowsheet for the
        'domain object. This avoids too many calls to Resolve

        Dim FWork As RealVariable
        Dim v, o As Object
        Dim i, j As Integer
        Dim key As String
        Dim nextp, prevp As Integer
        Dim nextq, prevq As Integer
        Dim f11, f12, f21, f22 As RealVariable
        Dim ex As Exception

        ' The cache is rebuilt on every call. Add rejects a key that is already present, so
        ' clearing first is required.
        Me.ArrayValues.Clear()
        ' HasStates is recomputed from scratch. IsActive, by contrast, is only ever raised here
        ' and is never cleared.
        Me.HasStates = False

        o = Me.DomainObject.Application.Simulation.Flowsheet

        'Loop through elements
        For i = 0 To Me.Elements
            For j = 0 To Me.Elements
                ' -2.0E+99 marks a value or derivative that is still unknown. Every later fill
                ' step tests for exactly this number.
                FWork = New RealVariable
                key = String.Format(Me.VarPattern, i, j)
                Try
                    v = o.Resolve(key)           'Find the variable in flowsheet
                    If Not v Is Nothing Then
                        'Get the value in default units
                        With FWork
                            .Value = v.Value("BaseUnits")
                            'If the variable is active, convert to an internally solved state
                            'This allows for easy interpolation between solved states
                            If Me.IsActive = False AndAlso (v.IsAlgebraicVariable Or v.IsStateVariable) Then Me.IsActive = True
                            ' Spatial and integral arrays never carry derivatives, so their
                            ' derivatives are always left at the marker.
                            If Me.IsSpatial = False And Me.IsIntegral = False Then
                                .IsState = v.IsStateVariable
                                If Me.HasStates = False Then
                                    If .IsState = True Then Me.HasStates = True
                                End If
                                If .IsState = True Then
                                    .Derivative = v.Derivative
                                Else
                                    ' Non-state entries get the marker as their derivative, which
                                    ' lets the derivative passes below fill them in from state
                                    ' neighbours.
                                    .Derivative = -2.0E+99
                                End If
                            Else
                                FWork.Derivative = -2.0E+99
                                FWork.IsState = False
                            End If
                        End With
                    Else
                        'Create a dummy internal variable
                        With FWork
                            If Me.IsSpatial = False And Me.IsIntegral = False Then
                                .Value = -2.0E+99
                            Else    'All spatials evaluate to zero on the elements
                                ' A missing spatial or integral entry is set to 0 rather than the
                                ' marker, so none of the fill passes will ever overwrite it.
                                .Value = 0.0#
                            End If
                            .Derivative = -2.0E+99
                            .IsState = False
                        End With
                    End If
                Catch ex
                    'Create a dummy internal variable
                    With FWork
                        If Me.IsSpatial = False And Me.IsIntegral = False Then
                            .Value = -2.0E+99
                        Else    'All spatials evaluate to zero on the elements
                            .Value = 0.0#
                        End If
                        .Derivative = -2.0E+99
                        .IsState = False
                    End With
                End Try
                Me.ArrayValues.Add(i.ToString & "," & j.ToString, FWork)

            Next
        Next

        'Now do interpolation where possible

        'Left Boundary
        For i = 1 To Me.Elements - 1
            ' Edge cells with second index 0 and i from 1 to Elements-1 are extrapolated along j.
            ' The first two known entries in that row are used, and the line through them is
            ' projected back to Location(0).
            FWork = Me.ArrayValues(i.ToString & ",0")
            If FWork.Value = -2.0E+99 Then
                prevp = 0
                nextp = 0
                For j = prevp + 1 To Me.Elements - 1
                    f11 = Me.ArrayValues(i.ToString & "," & j.ToString)
                    If f11.Value <> -2.0E+99 Then prevp = j : Exit For
                Next
                For j = prevp + 1 To Me.Elements - 1
                    f12 = Me.ArrayValues(i.ToString & "," & j.ToString)
                    If f12.Value <> -2.0E+99 Then nextp = j : Exit For
                Next
                ' With one known entry the cell takes its value. When no known entry is found,
                ' prevp remains 0, so the cell keeps the marker.
                If nextp = 0 Then nextp = prevp : f12 = f11
                If prevp <> 0 Then FWork.Value = Me.LinearInterpolate(Me.Location(0), Me.Location(prevp), f11.Value, Me.Location(nextp), f12.Value)
            End If
        Next

        'Right Boundary
        For i = 1 To Me.Elements - 1
            ' This mirrors the left edge: the scan runs downward from Elements-1 and the result is
            ' projected out to Location(Elements).
            FWork = Me.ArrayValues(i.ToString & "," & Me.Elements.ToString)
            If FWork.Value = -2.0E+99 Then
                nextp = Me.Elements
                prevp = Me.Elements
                For j = prevp - 1 To 1 Step -1
                    f12 = Me.ArrayValues(i.ToString & "," & j.ToString)
                    If f12.Value <> -2.0E+99 Then prevp = j : Exit For
                Next
                For j = prevp - 1 To 1 Step -1
                    f11 = Me.ArrayValues(i.ToString & "," & j.ToString)
                    If f11.Value <> -2.0E+99 Then nextp = j : Exit For
                Next
                If nextp = Me.Elements Then nextp = prevp : f11 = f12
                If prevp <> Me.Elements Then FWork.Value = Me.LinearInterpolate(Me.Location(Me.Elements), Me.Location(nextp), f11.Value, Me.Location(prevp), f12.Value)
            End If
        Next

        'Top Boundary
        For i = 1 To Me.Elements - 1
            ' This is the same scheme as the left edge, but it scans the first index at second
            ' index i.
            FWork = Me.ArrayValues("0," & i.ToString)
            If FWork.Value = -2.0E+99 Then
                prevp = 0
                nextp = 0
                For j = prevp + 1 To Me.Elements - 1
                    f11 = Me.ArrayValues(j.ToString & "," & i.ToString)
                    If f11.Value <> -2.0E+99 Then prevp = j : Exit For
                Next
                For j = prevp + 1 To Me.Elements - 1
                    f12 = Me.ArrayValues(j.ToString & "," & i.ToString)
                    If f12.Value <> -2.0E+99 Then nextp = j : Exit For
                Next
                If nextp = 0 Then nextp = prevp : f12 = f11
                If prevp <> 0 Then FWork.Value = Me.LinearInterpolate(Me.Location(0), Me.Location(prevp), f11.Value, Me.Location(nextp), f12.Value)
            End If
        Next

        'Bottom Boundary
        For i = 0 To Me.Elements
            ' Unlike the other edges, this range includes 0 and Elements. The two corners with
            ' first index Elements can therefore be filled here, before the corner step runs.
            FWork = Me.ArrayValues(Me.Elements.ToString & "," & i.ToString)
            If FWork.Value = -2.0E+99 Then
                nextp = Me.Elements
                prevp = Me.Elements
                For j = prevp - 1 To 1 Step -1
                    f12 = Me.ArrayValues(j.ToString & "," & i.ToString)
                    If f12.Value <> -2.0E+99 Then prevp = j : Exit For
                Next
                For j = prevp - 1 To 1 Step -1
                    f11 = Me.ArrayValues(j.ToString & "," & i.ToString)
                    If f11.Value <> -2.0E+99 Then nextp = j : Exit For
                Next
                If nextp = Me.Elements Then nextp = prevp : f11 = f12
                If prevp <> Me.Elements Then FWork.Value = Me.LinearInterpolate(Me.Location(Me.Elements), Me.Location(nextp), f11.Value, Me.Location(prevp), f12.Value)
            End If
        Next

        ' The edges are filled first so that interior cells next to them can use those new values.
        ' The interior runs in increasing i and j, so a cell can also use entries filled earlier
        ' in this same pass.
        For i = 1 To Me.Elements - 1
            For j = 1 To Me.Elements - 1
                FWork = Me.ArrayValues(i.ToString & "," & j.ToString)
                If FWork.Value = -2.0E+99 Then
                    prevp = i - 1
                    nextp = i + 1
                    prevq = j - 1
                    nextq = j + 1
                    ' The four diagonal neighbours form the bracket. They are passed as (low,low),
                    ' (high,low), (low,high), (high,high), the same argument order Interpolate
                    ' uses.
                    f11 = Me.ArrayValues(prevp.ToString & "," & prevq.ToString)
                    f21 = Me.ArrayValues(nextp.ToString & "," & prevq.ToString)
                    f12 = Me.ArrayValues(prevp.ToString & "," & nextq.ToString)
                    f22 = Me.ArrayValues(nextp.ToString & "," & nextq.ToString)
                    ' If a neighbour is still unknown or the interpolation throws, the cell keeps the
                    ' marker.
                    Try
                        If f11.Value <> -2.0E+99 And f21.Value <> -2.0E+99 And f12.Value <> -2.0E+99 And f22.Value <> -2.0E+99 Then FWork.Value = Me.BiLinearInterpolate(Me.Location(i), Me.Location(j), Me.Location(prevp), Me.Location(nextp), Me.Location(prevq), Me.Location(nextq), f11.Value, f21.Value, f12.Value, f22.Value)
                    Catch ex
                        'Not possible to interpolate here
                    End Try
                End If
            Next
        Next

        'Remaining Corners

        FWork = Me.ArrayValues("0,0")
        ' A corner still unknown here becomes the mean of its two edge neighbours. For example,
        ' (1,0) = 3 and (0,1) = 5 give 4.
        If FWork.Value = -2.0E+99 Then
            f11 = Me.ArrayValues("1,0")
            f12 = Me.ArrayValues("0,1")
            FWork.Value = (f11.Value + f12.Value) / 2.0#
        End If

        FWork = Me.ArrayValues(Me.Elements.ToString & ",0")
        If FWork.Value = -2.0E+99 Then
            f11 = Me.ArrayValues((Me.Elements - 1).ToString & ",0")
            f12 = Me.ArrayValues(Me.Elements.ToString & ",1")
            FWork.Value = (f11.Value + f12.Value) / 2.0#
        End If

        FWork = Me.ArrayValues("0," & Me.Elements.ToString)
        If FWork.Value = -2.0E+99 Then
            f11 = Me.ArrayValues("0," & (Me.Elements - 1).ToString)
            f12 = Me.ArrayValues("1," & Me.Elements.ToString)
            FWork.Value = (f11.Value + f12.Value) / 2.0#
        End If

        FWork = Me.ArrayValues(Me.Elements.ToString & "," & Me.Elements.ToString)
        If FWork.Value = -2.0E+99 Then
            f11 = Me.ArrayValues((Me.Elements - 1).ToString & "," & Me.Elements.ToString)
            f12 = Me.ArrayValues(Me.Elements.ToString & "," & (Me.Elements - 1).ToString)
            FWork.Value = (f11.Value + f12.Value) / 2.0#
        End If

        'Now interpolate states

        If Me.HasStates = True And Me.IsSpatial = False And Me.IsIntegral = False Then

            'Left Boundary
            For i = 1 To Me.Elements - 1
                ' The derivative passes repeat the value passes in the same order, testing
                ' Derivative against the marker instead of Value.
                FWork = Me.ArrayValues(i.ToString & ",0")
                If FWork.Derivative = -2.0E+99 Then
                    prevp = 0
                    nextp = 0
                    For j = prevp + 1 To Me.Elements - 1
                        f11 = Me.ArrayValues(i.ToString & "," & j.ToString)
                        If f11.Derivative <> -2.0E+99 Then prevp = j : Exit For
                    Next
                    For j = prevp + 1 To Me.Elements - 1
                        f12 = Me.ArrayValues(i.ToString & "," & j.ToString)
                        If f12.Derivative <> -2.0E+99 Then nextp = j : Exit For
                    Next
                    If nextp = 0 Then nextp = prevp : f12 = f11
                    If prevp <> 0 Then FWork.Derivative = Me.LinearInterpolate(Me.Location(0), Me.Location(prevp), f11.Derivative, Me.Location(nextp), f12.Derivative)
                End If
            Next

            'Right Boundary
            For i = 1 To Me.Elements - 1
                FWork = Me.ArrayValues(i.ToString & "," & Me.Elements.ToString)
                If FWork.Derivative = -2.0E+99 Then
                    nextp = Me.Elements
                    prevp = Me.Elements
                    For j = prevp - 1 To 1 Step -1
                        f12 = Me.ArrayValues(i.ToString & "," & j.ToString)
                        If f12.Derivative <> -2.0E+99 Then prevp = j : Exit For
                    Next
                    For j = prevp - 1 To 1 Step -1
                        f11 = Me.ArrayValues(i.ToString & "," & j.ToString)
                        If f11.Derivative <> -2.0E+99 Then nextp = j : Exit For
                    Next
                    If nextp = Me.Elements Then nextp = prevp : f11 = f12
                    If prevp <> Me.Elements Then FWork.Derivative = Me.LinearInterpolate(Me.Location(Me.Elements), Me.Location(nextp), f11.Derivative, Me.Location(prevp), f12.Derivative)
                End If
            Next

            'Top Boundary
            For i = 1 To Me.Elements - 1
                FWork = Me.ArrayValues("0," & i.ToString)
                If FWork.Derivative = -2.0E+99 Then
                    prevp = 0
                    nextp = 0
                    For j = prevp + 1 To Me.Elements - 1
                        f11 = Me.ArrayValues(j.ToString & "," & i.ToString)
                        If f11.Derivative <> -2.0E+99 Then prevp = j : Exit For
                    Next
                    For j = prevp + 1 To Me.Elements - 1
                        f12 = Me.ArrayValues(j.ToString & "," & i.ToString)
                        If f12.Derivative <> -2.0E+99 Then nextp = j : Exit For
                    Next
                    If nextp = 0 Then nextp = prevp : f12 = f11
                    If prevp <> 0 Then FWork.Derivative = Me.LinearInterpolate(Me.Location(0), Me.Location(prevp), f11.Derivative, Me.Location(nextp), f12.Derivative)
                End If
            Next

            'Bottom Boundary
            For i = 0 To Me.Elements
                FWork = Me.ArrayValues(Me.Elements.ToString & "," & i.ToString)
                If FWork.Derivative = -2.0E+99 Then
                    nextp = Me.Elements
                    prevp = Me.Elements
                    For j = prevp - 1 To 1 Step -1
                        f12 = Me.ArrayValues(j.ToString & "," & i.ToString)
                        If f12.Derivative <> -2.0E+99 Then prevp = j : Exit For
                    Next
                    For j = prevp - 1 To 1 Step -1
                        f11 = Me.ArrayValues(j.ToString & "," & i.ToString)
                        If f11.Derivative <> -2.0E+99 Then nextp = j : Exit For
                    Next
                    If nextp = Me.Elements Then nextp = prevp : f11 = f12
                    If prevp <> Me.Elements Then FWork.Derivative = Me.LinearInterpolate(Me.Location(Me.Elements), Me.Location(nextp), f11.Derivative, Me.Location(prevp), f12.Derivative)
                End If
            Next

            For i = 1 To Me.Elements - 1
                For j = 1 To Me.Elements - 1
                    FWork = Me.ArrayValues(i.ToString & "," & j.ToString)
                    If FWork.Derivative = -2.0E+99 Then
                        prevp = i - 1
                        nextp = i + 1
                        prevq = j - 1
                        nextq = j + 1
                        f11 = Me.ArrayValues(prevp.ToString & "," & prevq.ToString)
                        f21 = Me.ArrayValues(nextp.ToString & "," & prevq.ToString)
                        f12 = Me.ArrayValues(prevp.ToString & "," & nextq.ToString)
                        f22 = Me.ArrayValues(nextp.ToString & "," & nextq.ToString)
                        Try
                            If f11.Derivative <> -2.0E+99 And f21.Derivative <> -2.0E+99 And f12.Derivative <> -2.0E+99 And f22.Derivative <> -2.0E+99 Then FWork.Derivative = Me.BiLinearInterpolate(Me.Location(i), Me.Location(j), Me.Location(prevp), Me.Location(nextp), Me.Location(prevq), Me.Location(nextq), f11.Derivative, f21.Derivative, f12.Derivative, f22.Derivative)
                        Catch ex
                        End Try
                    End If
                Next
            Next

            'Remaining Corners

            FWork = Me.ArrayValues("0,0")
            If FWork.Derivative = -2.0E+99 Then
                f11 = Me.ArrayValues("1,0")
                f12 = Me.ArrayValues("0,1")
                FWork.Derivative = (f11.Derivative + f12.Derivative) / 2.0#
            End If

            FWork = Me.ArrayValues(Me.Elements.ToString & ",0")
            If FWork.Derivative = -2.0E+99 Then
                f11 = Me.ArrayValues((Me.Elements - 1).ToString & ",0")
                f12 = Me.ArrayValues(Me.Elements.ToString & ",1")
                FWork.Derivative = (f11.Derivative + f12.Derivative) / 2.0#
            End If

            FWork = Me.ArrayValues("0," & Me.Elements.ToString)
            If FWork.Derivative = -2.0E+99 Then
                f11 = Me.ArrayValues("0," & (Me.Elements - 1).ToString)
                f12 = Me.ArrayValues("1," & Me.Elements.ToString)
                FWork.Derivative = (f11.Derivative + f12.Derivative) / 2.0#
            End If

            FWork = Me.ArrayValues(Me.Elements.ToString & "," & Me.Elements.ToString)
            If FWork.Derivative = -2.0E+99 Then
                f11 = Me.ArrayValues((Me.Elements - 1).ToString & "," & Me.Elements.ToString)
                f12 = Me.ArrayValues(Me.Elements.ToString & "," & (Me.Elements - 1).ToString)
                FWork.Derivative = (f11.Derivative + f12.Derivative) / 2.0#
            End If

        End If

        o = Nothing

    End Sub

End Class

End Namespace
