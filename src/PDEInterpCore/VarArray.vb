' Records a distributed variable's values and time derivatives at every node of a one-dimensional
' domain, and later writes them back onto the domain's current nodes. The constructor stores the
' node positions and the domain length. GetValues resolves one variable per node through the
' flowsheet, marks absent ones with -2.0E+99 and fills those gaps by linear interpolation.
' Interpolate brackets each current node between two stored nodes and writes the interpolated
' value and derivative. VarPattern must be set before GetValues, and GetValues must run before
' Interpolate, which reads the ArrayValues that GetValues fills.
Option Strict Off
Option Explicit On

Namespace PDEInterpCore
    ''' <summary>
    ''' One node's stored data. -2.0E+99 in Value or Derivative is the "not known" marker that
    ''' GetValues tests for and replaces.
    ''' </summary>
    Friend Class RealVariable
        Public Value As Double = -2.0E+99
        Public Derivative As Double = -2.0E+99
        Public IsState As Boolean = False
    End Class

    ''' <summary>
    ''' Holds the node positions and the per-node values for one variable pattern. It also provides
    ''' linear, bilinear and trilinear interpolation helpers.
    ''' </summary>
    Public MustInherit Class VarArray
        Private mvarVarPattern As String = ""
        ''' <summary>
        ''' Format string with a {0} slot, which String.Format fills with the node index to name
        ''' each node's variable.
        ''' </summary>
        Public Property VarPattern() As String
            Get
                VarPattern = mvarVarPattern
            End Get
            Set(ByVal Value As String)
                mvarVarPattern = Value
                ' Value must contain "(". Otherwise LastIndexOf returns -1, Substring gets length
                ' -1 and throws, after mvarVarPattern has already been assigned.
                Dim buffer As String = Value.Substring(0, Value.LastIndexOf("("))
                ' A pattern whose text before the last "(" ends in a first- or second-derivative
                ' suffix is spatial. Spatial patterns get no state or derivative handling.
                mvarIsSpatial = (buffer.EndsWith(".ddx") OrElse buffer.EndsWith(".ddy") OrElse buffer.EndsWith(".ddz")) OrElse (buffer.EndsWith(".d2dx2") OrElse buffer.EndsWith(".d2dy2") OrElse buffer.EndsWith(".d2dz2"))
                ' Integral suffixes are treated like spatial ones. The three-axis suffix is
                ' matched without a leading dot.
                mvarIsIntegral = (buffer.EndsWith(".idx") OrElse buffer.EndsWith(".idy") OrElse buffer.EndsWith(".idz")) OrElse (buffer.EndsWith(".idxdy") OrElse buffer.EndsWith(".idxdz") OrElse buffer.EndsWith(".idydz")) OrElse buffer.EndsWith("idxdydz")
            End Set
        End Property

        Private mvarIsSpatial As Boolean
        ReadOnly Property IsSpatial() As Boolean
            Get
                IsSpatial = mvarIsSpatial
            End Get
        End Property
        Private mvarIsIntegral As Boolean
        ReadOnly Property IsIntegral() As Boolean
            Get
                IsIntegral = mvarIsIntegral
            End Get
        End Property

        ''' <summary>
        ''' Index of the last node (the domain's EndNode), not a count. Location and ArrayValues run
        ''' from 0 to Elements.
        ''' </summary>
        Public Elements As Integer = 0
        Public Location() As Double
        Public cmp As New System.Collections.CaseInsensitiveComparer
        ''' <summary>
        ''' Keyed by the node index as a string. Every access is by key, so the comparer's string
        ''' ordering ("10" before "2") has no effect here.
        ''' </summary>
        Public ArrayValues As New System.Collections.SortedList(cmp)
        Public DomainObject As Object
        ''' <summary>
        ''' Length at construction time. Interpolate divides by it when Stretch is set, to compare
        ''' positions as fractions of the length.
        ''' </summary>
        Public DomainLength As Double
        Public FlowsheetObject As Object

        ''' <summary>
        ''' Set by GetValues when any non-spatial, non-integral node resolves to a state variable.
        ''' It gates all derivative handling.
        ''' </summary>
        Public HasStates As Boolean = False
        ''' <summary>
        ''' Only ever set to True here, so it stays True across later GetValues calls.
        ''' </summary>
        Public IsActive As Boolean = False

        Public Sub New(ByVal Domain As Object)
            DomainObject = Domain
            ' Domain is late bound. It must expose Length, Application.Simulation.Flowsheet,
            ' EndNode and indexed Value members, each read in "BaseUnits".
            DomainLength = Domain.Length.Value("BaseUnits")
            FlowsheetObject = Domain.Application.Simulation.Flowsheet
            GetLocations()
        End Sub

        Private Sub GetLocations()
            Elements = DomainObject.EndNode.Value
            ' ReDim to Elements gives Elements + 1 slots, one per node from 0 to EndNode.
            ReDim Me.Location(Elements)
            Dim i As Integer
            For i = 0 To Elements
                Me.Location(i) = DomainObject.Value(i).Value("BaseUnits")
            Next
        End Sub

        Public Overridable Sub GetValues()
        End Sub

        Public Overridable Sub Interpolate(ByVal Stretch As Boolean)
        End Sub

        ''' <summary>
        ''' Straight line through (x1, y1) and (x2, y2). Example: x=1.5, x1=1, y1=10, x2=2, y2=20
        ''' gives 15.
        ''' </summary>
        Public Function LinearInterpolate(ByVal x As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
            Dim aux As Double
            ' Only the upper side is clamped. x=3 in the example above gives 20, but x below x1
            ' extrapolates, which GetValues relies on when filling the first node.
            If x > x2 Then aux = x2 Else aux = x
            Try
                ' The 1.0E-20 floor avoids dividing by zero when x2 equals x1. With y1 equal to y2
                ' the result is then simply y1.
                LinearInterpolate = y1 + (y2 - y1) * (aux - x1) / System.Math.Max(1.0E-20, x2 - x1)
            Catch ex As Exception
                LinearInterpolate = 0
            End Try
        End Function

        ''' <summary>
        ''' Parameter names give the corner as low or high in x, then in y. Coordinates above the
        ''' high bound are clamped to it.
        ''' </summary>
        Public Function BiLinearInterpolate(ByVal Xx As Double, ByVal Xy As Double, _
            ByVal Xxl As Double, ByVal Xxh As Double, ByVal Xyl As Double, ByVal Xyh As Double, _
            ByVal Yxlyl As Double, ByVal Yxhyl As Double, ByVal Yxlyh As Double, ByVal Yxhyh As Double _
            ) As Double
            Dim xxc, xyc, auxX, auxY As Double
            If Xx > Xxh Then auxX = Xxh Else auxX = Xx
            If Xy > Xyh Then auxY = Xyh Else auxY = Xy
            Try
                xxc = (auxX - Xxl) / System.Math.Max(1.0E-20, (Xxh - Xxl))
                xyc = (auxY - Xyl) / System.Math.Max(1.0E-20, (Xyh - Xyl))
                ' Each corner is weighted by the product of the fractional distances toward it, so
                ' the weights sum to 1. At xxc = xyc = 0.5 the result is the mean of the four
                ' corners.
                BiLinearInterpolate = (1 - xxc) * (1 - xyc) * Yxlyl + _
                        xxc * (1 - xyc) * Yxhyl + xxc * xyc * Yxhyh + _
                        (1 - xxc) * xyc * Yxlyh
            Catch ex As Exception
                BiLinearInterpolate = 0
            End Try
        End Function

        ''' <summary>
        ''' Three-dimensional form of BiLinearInterpolate: clamps each coordinate from above and
        ''' blends eight corner values.
        ''' </summary>
        Public Function TriLinearInterpolate(ByVal Xx As Double, ByVal Xy As Double, ByVal Xz As Double, _
            ByVal Xxl As Double, ByVal Xxh As Double, ByVal Xyl As Double, ByVal Xyh As Double, ByVal Xzl As Double, ByVal Xzh As Double, _
            ByVal Yxlylzl As Double, ByVal Yxhylzl As Double, ByVal Yxlyhzl As Double, ByVal Yxhyhzl As Double, _
            ByVal Yxlylzh As Double, ByVal Yxhylzh As Double, ByVal Yxlyhzh As Double, ByVal Yxhyhzh As Double _
            ) As Double
            Dim xxc, xyc, xzc, auxX, auxY, auxZ As Double
            If Xx > Xxh Then auxX = Xxh Else auxX = Xx
            If Xy > Xyh Then auxY = Xyh Else auxY = Xy
            If Xz > Xzh Then auxZ = Xzh Else auxZ = Xz
            Try
                xxc = (auxX - Xxl) / System.Math.Max(1.0E-20, (Xxh - Xxl))
                xyc = (auxY - Xyl) / System.Math.Max(1.0E-20, (Xyh - Xyl))
                xzc = (auxZ - Xzl) / System.Math.Max(1.0E-20, (Xzh - Xzl))
                ' Each of the eight weights multiplies one corner by xzc or 1 - xzc on top of its
                ' bilinear weight, so the weights again sum to 1.
                TriLinearInterpolate = _
                    (1 - xxc) * (1 - xyc) * (1 - xzc) * Yxlylzl + _
                    xxc * (1 - xyc) * (1 - xzc) * Yxhylzl + _
                    xxc * xyc * (1 - xzc) * Yxhyhzl + _
                    (1 - xxc) * xyc * (1 - xzc) * Yxlyhzl + _
                    (1 - xxc) * (1 - xyc) * xzc * Yxlylzh + _
                    xxc * (1 - xyc) * xzc * Yxhylzh + _
                    xxc * xyc * xzc * Yxhyhzh + _
                    (1 - xxc) * xyc * xzc * Yxlyhzh
            Catch ex As Exception
                TriLinearInterpolate = 0
            End Try
        End Function
    End Class

    Public Class VarArray1D
        Inherits VarArray

        Public Sub New(ByVal Domain As Object)
            MyBase.New(Domain)
        End Sub

        Public Overrides Sub Interpolate(ByVal Stretch As Boolean)
            Dim rvI, rvIL, rvIH As RealVariable
            Dim v As Object
            Dim i, j, iLow, iHigh As Integer
            Dim vName As String
            Dim activeRange As Boolean
            Dim oldLength As Double
            Dim newLength As Double

            ' With both lengths set to 1, positions are compared as absolute values. With Stretch,
            ' both old and new positions become fractions of their domain lengths.
            If Not Stretch Then
                oldLength = 1
                newLength = 1
            Else
                oldLength = DomainLength
                newLength = DomainObject.Length.Value("BaseUnits")
            End If

            ' iLow and iHigh bracket the current node among the stored nodes and move only
            ' forward. While both are 0, the full search below runs again.
            iLow = 0
            iHigh = 0
            activeRange = True

            For i = 0 To DomainObject.EndNode.Value
                ' Picks the last stored node at or before the position, then the first stored node
                ' after iLow that is at or past it. Example: stored 0, 0.5, 1 and position 0 give
                ' iLow 0 and iHigh 1.
                If iLow = 0 AndAlso iHigh = 0 Then
                    For j = iLow To Elements
                        If Me.Location(j) / oldLength <= DomainObject.Value(i).Value("BaseUnits") / newLength Then iLow = j
                        If Me.Location(j) / oldLength > DomainObject.Value(i).Value("BaseUnits") / newLength Then Exit For
                    Next j
                    For j = iLow + 1 To Elements
                        If Me.Location(j) / oldLength >= DomainObject.Value(i).Value("BaseUnits") / newLength Then
                            iHigh = j
                            Exit For
                        End If
                    Next j
                    activeRange = True
                Else
                    ' The bracket is moved only when the new node passes the old high end.
                    ' Otherwise the previous bracket and its rvIL and rvIH are reused.
                    If DomainObject.Value(i).Value("BaseUnits") / newLength > Me.Location(iHigh) / oldLength Then
                        iLow = iHigh
                        For j = iLow + 1 To Elements
                            If Me.Location(j) / oldLength >= DomainObject.Value(i).Value("BaseUnits") / newLength Then
                                iHigh = j
                                Exit For
                            End If
                            ' An old node passed on the way becomes the low end, and the high end
                            ' too if no old node lies at or past the position.
                            iLow = j
                            iHigh = j
                        Next j
                        activeRange = True
                    Else
                        activeRange = False
                    End If
                End If

                ' When the bracket is unchanged, rvIL and rvIH still hold the objects read for an
                ' earlier node.
                If activeRange Then
                    rvIL = ArrayValues(iLow.ToString)
                    rvIH = ArrayValues(iHigh.ToString)
                End If

                vName = String.Format(VarPattern, i)
                Try
                    ' A name that fails to resolve leaves v as Nothing, and that node is skipped
                    ' without a message.
                    v = FlowsheetObject.Resolve(vName)
                Catch ex As Exception
                    v = Nothing
                End Try
                If Not v Is Nothing Then
                    ' End nodes copy the stored first and last entries directly, whatever their
                    ' bracket. Only interior nodes are interpolated.
                    Select Case i
                        Case 0
                            rvI = ArrayValues(i.ToString)
                            v.Value("BaseUnits") = rvI.Value
                            If HasStates AndAlso (Not IsSpatial) AndAlso (Not IsIntegral) Then v.Derivative = rvI.Derivative
                        ' Case 0 is tested first, so a single-node domain takes that branch.
                        Case DomainObject.EndNode.Value
                            rvI = ArrayValues(Elements.ToString)
                            v.Value("BaseUnits") = rvI.Value
                            If HasStates AndAlso (Not IsSpatial) AndAlso (Not IsIntegral) Then v.Derivative = rvI.Derivative
                        Case Else
                            Try
                                ' The position is mapped back into old coordinates. Example with
                                ' Stretch: old length 2, new length 4, new position 3 gives 1.5,
                                ' which is bracketed among the old Location values.
                                v.Value("BaseUnits") = LinearInterpolate(DomainObject.Value(i).Value("BaseUnits") * oldLength / newLength, Me.Location(iLow), rvIL.Value, Me.Location(iHigh), rvIH.Value)
                                If HasStates AndAlso (Not IsSpatial) AndAlso (Not IsIntegral) Then v.Derivative = LinearInterpolate(DomainObject.Value(i).Value("BaseUnits") * oldLength / newLength, Me.Location(iLow), rvIL.Derivative, Me.Location(iHigh), rvIH.Derivative)
                            Catch ex As Exception
                                ' A failure, such as a missing ArrayValues entry leaving rvIL as
                                ' Nothing, is reported and the loop continues with the next node.
                                DomainObject.Application.Msg("PDEInterpolate: Error in interpolation at point (" & i.ToString & ") - " & ex.Message)
                            End Try
                    End Select
                End If
            Next
        End Sub

        Public Overrides Sub GetValues()
            Dim v As Object
            Dim flowsheet As Object
            Dim i As Integer
            Dim ii, ih As Integer
            Dim rv, rvLH, rvIL, rvIH As RealVariable
            Dim vName As String

            ' Clearing and resetting HasStates makes each call a fresh snapshot. Elements and
            ' Location stay as recorded at construction.
            Me.ArrayValues.Clear()
            Me.HasStates = False

            flowsheet = DomainObject.Application.Simulation.Flowsheet
            For i = 0 To Elements
                rv = New RealVariable
                vName = String.Format(VarPattern, i)
                Try
                    v = flowsheet.Resolve(vName)
                    If Not v Is Nothing Then
                        ' Store the values
                        With rv
                            .Value = v.Value("BaseUnits")
                            ' Or is non-short-circuiting, so both properties are read on the
                            ' late-bound object.
                            If (Not Me.IsActive) AndAlso (v.IsAlgebraicVariable Or v.IsStateVariable) Then Me.IsActive = True
                            If (Not Me.IsSpatial) AndAlso (Not Me.IsIntegral) Then
                                .IsState = v.IsStateVariable
                                If (Not Me.HasStates) AndAlso (.IsState) Then Me.HasStates = True
                                If .IsState Then
                                    .Derivative = v.Derivative
                                Else
                                    .Derivative = -2.0E+99
                                End If
                            Else
                                rv.Derivative = -2.0E+99
                                rv.IsState = False
                            End If
                        End With
                    Else
                        ' So, if the variable does not exist yet,
                        ' it is marked as missing (spatial and integral
                        ' variables are set to zero).
                        With rv
                            ' Spatial and integral gaps get 0 rather than the marker, so the
                            ' filling passes below leave them at 0.
                            If (Not Me.IsSpatial) AndAlso (Not Me.IsIntegral) Then .Value = -2.0E+99 Else .Value = 0
                            .Derivative = -2.0E+99
                            .IsState = False
                        End With
                    End If
                Catch ex As Exception
                    With rv
                        ' A throw from Resolve or from reading the variable is handled the same
                        ' way as a variable that does not exist.
                        If (Not Me.IsSpatial) AndAlso (Not Me.IsIntegral) Then .Value = -2.0E+99 Else .Value = 0
                        .Derivative = -2.0E+99
                        .IsState = False
                    End With
                End Try
                Me.ArrayValues.Add(i.ToString, rv)
            Next i

            ' Now calculate start values
            rvLH = Me.ArrayValues("0")
            ' A missing first value is extrapolated backwards from the first two known nodes, or
            ' takes the value of the only known node. If no node is known, the marker stays.
            If rvLH.Value = -2.0E+99 Then
                ii = -1
                ih = -1
                For i = ii + 1 To Elements
                    rvIL = Me.ArrayValues(i.ToString)
                    If rvIL.Value <> -2.0E+99 Then
                        ii = i
                        Exit For
                    End If
                Next
                For i = ii + 1 To Elements
                    rvIH = Me.ArrayValues(i.ToString)
                    If rvIH.Value <> -2.0E+99 Then
                        ih = i
                        Exit For
                    End If
                Next
                ' With only one known node, both ends are that node. The zero-width line then
                ' returns its value unchanged.
                If ih = -1 Then ih = ii : rvIH = rvIL
                If ii <> -1 Then
                    rvLH.Value = LinearInterpolate(Me.Location(0), Me.Location(ii), rvIL.Value, Me.Location(ih), rvIH.Value)
                End If
            End If
            rvLH = Me.ArrayValues(Elements.ToString)
            ' The nearest known node below the end becomes ih. Because Location(Elements) lies
            ' past Location(ih), LinearInterpolate clamps and the end takes rvIH's value.
            If rvLH.Value = -2.0E+99 Then
                ii = Elements
                ih = Elements
                For i = ih - 1 To 0 Step -1
                    rvIH = Me.ArrayValues(i.ToString)
                    If rvIH.Value <> -2.0E+99 Then
                        ih = i
                        Exit For
                    End If
                Next
                For i = ih - 1 To 0 Step -1
                    rvIL = Me.ArrayValues(i.ToString)
                    If rvIL.Value <> -2.0E+99 Then
                        ii = i
                        Exit For
                    End If
                Next
                ' If no second known node exists, both ends are the single known node. If none is
                ' known, ih stays Elements and the marker is kept.
                If ii = Elements Then ii = ih : rvIL = rvIH
                If ih <> Elements Then
                    rvLH.Value = LinearInterpolate(Me.Location(Elements), Me.Location(ii), rvIL.Value, Me.Location(ih), rvIH.Value)
                End If
            End If
            ' Each missing interior node is filled from its left neighbour, which the upward loop
            ' has already filled, and the next known node to its right. Example: locations 0, 1,
            ' 2, 3 with values 10, missing, missing, 40 give 20 and 30.
            For i = 1 To Elements - 1
                rvLH = Me.ArrayValues(i.ToString)
                If rvLH.Value = -2.0E+99 Then
                    ii = i - 1
                    ' If no known interior node follows, the loop ends with ih equal to Elements,
                    ' so the already filled last node is used.
                    For ih = i + 1 To Elements - 1
                        If Me.ArrayValues(ih.ToString).Value <> -2.0E+99 Then Exit For
                    Next
                    rvIL = Me.ArrayValues(ii.ToString)
                    rvIH = Me.ArrayValues(ih.ToString)
                    Try
                        rvLH.Value = LinearInterpolate(Me.Location(i), Me.Location(ii), rvIL.Value, Me.Location(ih), rvIH.Value)
                    Catch ex As Exception
                    End Try
                End If
            Next

            ' Derivatives are filled with the same first, last and interior scheme, but only for
            ' non-spatial, non-integral arrays with states. Non-state nodes, which carry the
            ' marker, are filled from neighbouring state nodes.
            If HasStates AndAlso (Not IsSpatial) AndAlso (Not IsIntegral) Then
                ' Also for derivatives
                rvLH = Me.ArrayValues("0")
                If rvLH.Derivative = -2.0E+99 Then
                    ii = -1
                    ih = -1
                    For i = ii + 1 To Elements
                        rvIL = Me.ArrayValues(i.ToString)
                        If rvIL.Derivative <> -2.0E+99 Then
                            ii = i
                            Exit For
                        End If
                    Next
                    For i = ii + 1 To Elements
                        rvIH = Me.ArrayValues(i.ToString)
                        If rvIH.Derivative <> -2.0E+99 Then
                            ih = i
                            Exit For
                        End If
                    Next
                    If ih = -1 Then ih = ii : rvIH = rvIL
                    If ii <> -1 Then
                        rvLH.Derivative = LinearInterpolate(Me.Location(0), Me.Location(ii), rvIL.Derivative, Me.Location(ih), rvIH.Derivative)
                    End If
                End If
                rvLH = Me.ArrayValues(Elements.ToString)
                If rvLH.Derivative = -2.0E+99 Then
                    ii = Elements
                    ih = Elements
                    For i = ih - 1 To 0 Step -1
                        rvIH = Me.ArrayValues(i.ToString)
                        If rvIH.Derivative <> -2.0E+99 Then
                            ih = i
                            Exit For
                        End If
                    Next
                    For i = ih - 1 To 0 Step -1
                        rvIL = Me.ArrayValues(i.ToString)
                        If rvIL.Derivative <> -2.0E+99 Then
                            ii = i
                            Exit For
                        End If
                    Next
                    If ii = Elements Then ii = ih : rvIL = rvIH
                    If ih <> Elements Then
                        rvLH.Derivative = LinearInterpolate(Me.Location(Elements), Me.Location(ii), rvIL.Derivative, Me.Location(ih), rvIH.Derivative)
                    End If
                End If
                For i = 1 To Elements - 1
                    rvLH = Me.ArrayValues(i.ToString)
                    If rvLH.Derivative = -2.0E+99 Then
                        ii = i - 1
                        For ih = i + 1 To Elements - 1
                            If Me.ArrayValues(ih.ToString).Derivative <> -2.0E+99 Then Exit For
                        Next
                        rvIL = Me.ArrayValues(ii.ToString)
                        rvIH = Me.ArrayValues(ih.ToString)
                        Try
                            rvLH.Derivative = LinearInterpolate(Me.Location(i), Me.Location(ii), rvIL.Derivative, Me.Location(ih), rvIH.Derivative)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If

            ' Releases the local reference to the late-bound flowsheet. FlowsheetObject, which
            ' Interpolate uses, is kept.
            flowsheet = Nothing
        End Sub
    End Class
End Namespace
