''' <summary>The plug-in's jobs through PDEInterp, on stand-in flowsheets, and the rules of its
''' search for dependents.</summary>
Public Class PDEInterpTests
    ''' <summary>
    ''' Used as the precision argument of Assert.Equal, so doubles are compared rounded to 9 decimal
    ''' places.
    ''' </summary>
    Private Const Tolerance As Integer = 9

    ''' <summary>
    ''' Compares each node from First to EndNode - Last against Expected at the node's current
    ''' position; First and Last of 1 skip the end nodes, where interior arrays have no elements.
    ''' </summary>
    Private Shared Sub AssertProfile(ByVal Axial As Domain, ByVal Expected As Func(Of Double, Double), ByVal Actual As Func(Of Integer, Double), Optional ByVal First As Integer = 0, Optional ByVal Last As Integer = 0)
        For i As Integer = First To Axial.EndNode.Value - Last
            Assert.Equal(Expected(Position(Axial, i)), Actual(i), Tolerance)
        Next
    End Sub

    <Fact>
    Public Sub StateAndAlgebraicProfilesFollowANewSpacing()
        Dim Axial As Domain = NewAxial()
        Dim T As VariableArray = NewProfile(Axial)
        Dim C As VariableArray = Axial.Parent.AddArray("C", VariableKind.Algebraic, 0, {New Object() {"A", "B"}, Axial.EndNode})
        C.SetValues(Function(z) If(z(0) = "A", 1 - 0.05 * z(1), 0.05 * z(1)))
        Dim Interp As PDEInterp = Capture(Axial)

        ' Section 2 spans 5 to 10, so halving its spacing gives ten intervals there plus the five
        ' of 0..5, making 15 in all.
        Axial.Section(2).SpacingPreference.Value = 0.5
        Assert.True(Interp.DomainChanged)
        ' The host adds elements for the new nodes, and these read 0 until Interpolate writes
        ' them.
        Axial.Parent.UpdateVariables()
        Assert.Equal(15, Axial.EndNode.Value)
        Assert.Equal(0, T.Element(15).Value)
        Interp.Interpolate()

        ' Each profile is linear, so interpolation must reproduce it exactly; for example, T at
        ' index 6, now at 5.5, is 355 with derivative -5.5.
        AssertProfile(Axial, Function(z) 300 + 10 * z, Function(i) T.Element(i).Value)
        AssertProfile(Axial, Function(z) -z, Function(i) T.Element(i).Derivative)
        AssertProfile(Axial, Function(z) 1 - 0.05 * z, Function(i) C.Element("A", i).Value)
        AssertProfile(Axial, Function(z) 0.05 * z, Function(i) C.Element("B", i).Value)
    End Sub

    <Fact>
    Public Sub TwoAndThreeDimensionalFieldsFollowANewSpacing()
        Dim Axial As Domain = NewAxial()
        Dim Q As VariableArray = Axial.Parent.AddArray("Q", VariableKind.Algebraic, 0, {Axial.EndNode, Axial.EndNode})
        ' Both fields are linear along every index, so they must read back exactly at all the new
        ' node positions.
        Q.SetValues(Function(z) z(0) + 10 * z(1))
        Dim R As VariableArray = Axial.Parent.AddArray("R", VariableKind.Algebraic, 0, {Axial.EndNode, Axial.EndNode, Axial.EndNode})
        R.SetValues(Function(z) z(0) + 10 * z(1) + 100 * z(2))
        Dim Interp As PDEInterp = Capture(Axial)

        Axial.Section(2).SpacingPreference.Value = 0.5
        Interp.Interpolate()

        For i As Integer = 0 To Axial.EndNode.Value
            For j As Integer = 0 To Axial.EndNode.Value
                Assert.Equal(Position(Axial, i) + 10 * Position(Axial, j), Q.Element(i, j).Value, Tolerance)
                For k As Integer = 0 To Axial.EndNode.Value
                    Assert.Equal(Position(Axial, i) + 10 * Position(Axial, j) + 100 * Position(Axial, k), R.Element(i, j, k).Value, Tolerance)
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub AnInteriorProfileFollowsANewSpacing()
        Dim Axial As Domain = NewAxial()
        Dim D As VariableArray = Axial.Parent.AddArray("D", VariableKind.Algebraic, 0, {Axial.Interior})
        D.SetValues(Function(z) 2 * z(0))
        Dim Interp As PDEInterp = Capture(Axial)

        ' Refining the first section instead puts indices 0..10 at 0, 0.5, .., 5 and indices
        ' 11..15 at 6..10.
        Axial.Section(1).SpacingPreference.Value = 0.5
        Interp.Interpolate()

        Assert.Equal(15, Axial.EndNode.Value)
        AssertProfile(Axial, Function(z) 2 * z, Function(i) D.Element(i).Value, 1, 1)
    End Sub

    <Fact>
    Public Sub ArraysInABlockArrayFollowItsNewInstances()
        Dim Axial As Domain = NewAxial()
        ' Each instance Cell(i) over the interior holds its own x over A and B; the node index
        ' lives in the block's name.
        Axial.Parent.AddBlockArray("Cell", Sub(Cell) Cell.AddArray("x", VariableKind.Algebraic, 0, {New Object() {"A", "B"}}), {Axial.Interior})
        Dim Flowsheet As Flowsheet = Axial.Application.Simulation.Flowsheet
        For Each Cell As Block In Axial.Parent.Blocks
            ' The text between "Cell(" and the closing bracket is the node index, and x("A") gets
            ' a tenth of that node's position.
            Flowsheet.Resolve(Cell.GetPath & ".x(""A"")").Value = Position(Axial, Cell.Name.Substring(5, Cell.Name.Length - 6)) / 10
        Next
        Dim Interp As PDEInterp = Capture(Axial)

        Axial.Section(1).SpacingPreference.Value = 0.5
        Interp.Interpolate()

        AssertProfile(Axial, Function(z) z / 10, Function(i) Flowsheet.Resolve("Reactor.Cell(" & i & ").x(""A"")").Value, 1, 1)

        ' A block array in each instance of another: its arrays span the nodes of both.
        Dim Inner As Domain = NewAxial()
        Inner.Parent.AddBlockArray("Tray", Sub(Tray) Tray.AddBlockArray("Stage", Sub(Stage) Stage.AddArray("y", VariableKind.Algebraic, 0, {New Object() {"A"}}), {Inner.Interior}), {Inner.Interior})
        Dim y As Func(Of Integer, Integer, Variable) = Function(i, j) Inner.Application.Simulation.Flowsheet.Resolve("Reactor.Tray(" & i & ").Stage(" & j & ").y(""A"")")
        ' Old positions equal indices at spacing 1, so y is i + 10 j on interior nodes 1..9; the
        ' edges have no elements.
        For i As Integer = 1 To 9
            For j As Integer = 1 To 9
                y(i, j).Value = i + 10 * j
            Next
        Next
        Interp = Capture(Inner)

        Inner.Section(1).SpacingPreference.Value = 0.5
        Interp.Interpolate()

        ' Rows from position 1 on stay clear of the corner, which is the mean of its neighbours.
        For i As Integer = 2 To 14
            ' A copy made in each iteration, for the lambdas below to capture.
            Dim Row As Integer = i
            ' After the refinement, index 2 is at position 1, so rows 2..14 cover positions 1..9.
            AssertProfile(Inner, Function(z) Position(Inner, Row) + 10 * z, Function(j) y(Row, j).Value, 1, 1)
        Next
    End Sub

    <Fact>
    Public Sub ALongerDomainIsStretchedOrExtendedAtItsEnd()
        ' Each setting of StretchProfile gets a fresh flowsheet.
        For Each Stretch As Boolean In {True, False}
            Dim Axial As Domain = NewAxial()
            Dim T As VariableArray = NewProfile(Axial)
            Dim Interp As PDEInterp = Capture(Axial)
            Interp.StretchProfile = Stretch

            Axial.Length.Value = 20
            Interp.Interpolate()

            Assert.Equal(20, Axial.EndNode.Value)
            ' When stretched, old 0..10 spreads over 0..20, so node 20 takes the old end value 400
            ' and node 10 the old midpoint value 350.
            If Stretch Then
                Assert.Equal(400, T.Element(20).Value, Tolerance)
                Assert.Equal(350, T.Element(10).Value, Tolerance)
            Else
                Assert.Equal(350, T.Element(5).Value, Tolerance)
                Assert.Equal(400, T.Element(10).Value, Tolerance)
                Assert.Equal(400, T.Element(15).Value, Tolerance)
                Assert.Equal(400, T.Element(20).Value, Tolerance)
            End If
        Next

        ' A coarser spacing whose step passes the old end also takes the old end's value.
        Dim Coarser As Domain = NewAxial()
        Dim Profile As VariableArray = NewProfile(Coarser)
        Dim CoarserInterp As PDEInterp = Capture(Coarser)

        ' Node 1 stays at the section boundary at 5, and the nodes after it, at or past 10, read
        ' 400 rather than extending 300 + 10 z.
        Coarser.Length.Value = 21
        Coarser.SpacingPreference.Value = 7
        CoarserInterp.Interpolate()

        Assert.Equal({5.0, 400.0, 400.0}, {Position(Coarser, 1), Profile.Element(2).Value, Profile.Element(3).Value})
    End Sub

    ''' <summary>The old profile joined by straight lines between its nodes at 0, 1, .., 10.</summary>
    Private Shared Function Joined(ByVal z As Double) As Double
        ' The chord of z^2 from n to n+1 has slope (n+1)^2 - n^2 = 2n + 1; at z = 2.5 it gives 4 +
        ' 5 × 0.5 = 6.5, not 6.25.
        Dim n As Double = Math.Floor(z)
        Return n * n + (2 * n + 1) * (z - n)
    End Function

    <Fact>
    Public Sub ACoarserSpacingInterpolatesBetweenTheNearestOldNodes()
        Dim Axial As Domain = NewAxial()
        Dim Whole As DomainSet = Axial.EndNode
        Dim T As VariableArray = Axial.Parent.AddArray("T", VariableKind.Algebraic, 0, {Whole})
        T.SetValues(Function(z) z(0) ^ 2)
        Dim Q As VariableArray = Axial.Parent.AddArray("Q", VariableKind.Algebraic, 0, {Whole, Whole})
        Q.SetValues(Function(z) z(0) ^ 2 + 10 * z(1) ^ 2)
        Dim R As VariableArray = Axial.Parent.AddArray("R", VariableKind.Algebraic, 0, {Whole, Whole, Whole})
        R.SetValues(Function(z) z(0) ^ 2 + 10 * z(1) ^ 2 + 100 * z(2) ^ 2)
        Dim Interp As PDEInterp = Capture(Axial)

        ' Spacing 2.5 gives nodes at 0, 2.5, 5, 7.5 and 10; the values at 2.5 and 7.5 show that
        ' only the two nearest old nodes are used.
        Axial.SpacingPreference.Value = 2.5
        Interp.Interpolate()

        Assert.Equal(4, Axial.EndNode.Value)
        For i As Integer = 0 To 4
            Dim x As Double = Joined(Position(Axial, i))
            Assert.Equal(x, T.Element(i).Value, Tolerance)
            For j As Integer = 0 To 4
                Dim y As Double = Joined(Position(Axial, j))
                ' Q and R are sums of one-index squares, so each axis follows its own chord.
                Assert.Equal(x + 10 * y, Q.Element(i, j).Value, Tolerance)
                For k As Integer = 0 To 4
                    Assert.Equal(x + 10 * y + 100 * Joined(Position(Axial, k)), R.Element(i, j, k).Value, Tolerance)
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub DebugTracesTheSearchAndInterpolationAndPlotsAreRefreshedOnce()
        Dim Axial As Domain = NewAxial()
        Axial.Parent.AddArray("T", VariableKind.State, 0, {Axial.EndNode})
        Dim Interp As PDEInterp = Nothing
        ' Capture runs inside Output, so the search trace written while DebugOn is set is caught.
        Dim Search As String = Output(Sub() Interp = Capture(Axial, True))
        Axial.Section(2).SpacingPreference.Value = 0.5
        Dim Interpolation As String = Output(AddressOf Interp.Interpolate)

        Assert.Contains("Searching for dependents on Reactor.Axial", Search)
        ' Dependents are named by their pattern, with {0} where the domain index goes.
        Assert.Contains("has dependent Reactor.T({0})", Search)
        Assert.Contains("--Interpolating", Interpolation)
        ' Multiline lets ^ match at each line start, so exactly one line may begin with T(0)'s
        ' assignment.
        Assert.Single(Text.RegularExpressions.Regex.Matches(Interpolation, "^Reactor\.T\(0\) = ", Text.RegularExpressions.RegexOptions.Multiline))
    End Sub

    <Fact>
    Public Sub OnlyArraysOverTheDomainOutsideItAreCapturedAndFixedOnesAreNeverWritten()
        Dim Axial As Domain = NewAxial()
        Dim Other As Domain = Axial.Parent.AddDomain("Radial", 1, 0.5, {0})
        Axial.AddArray("Node", VariableKind.Algebraic, 0, {Axial.EndNode})
        Axial.Parent.AddArray("S", VariableKind.Algebraic, 0, {Other.EndNode})
        Dim Area As VariableArray = Axial.Parent.AddArray("Area", VariableKind.Fixed, 1.5, {Axial.EndNode})
        Area.SetValues(Function(z) 2)
        Dim Interp As New PDEInterp

        ' With no Domain set, FindDependents gives -1 rather than a count.
        Assert.Equal(-1, Interp.FindDependents())
        Interp.Domain = Axial
        ' Only Area counts: Node belongs to the domain itself and S spans Radial. A repeated call
        ' still gives 1.
        Assert.Equal(1, Interp.FindDependents())
        Assert.Equal(1, Interp.FindDependents())
        Axial.Section(2).SpacingPreference.Value = 0.5
        Interp.Interpolate()

        ' Old element 6 keeps 2, and added element 15 keeps its initial 1.5 instead of an
        ' interpolated 2.
        Assert.Equal({2.0, 1.5}, {Area.Element(6).Value, Area.Element(15).Value})
        ' NewAxial builds a fresh application whose domain has no arrays, so the count is 0.
        Assert.Equal(0, Capture(NewAxial()).FindDependents())
    End Sub

    <Fact>
    Public Sub ArraysWithMoreThanThreeDomainDimensionsAreReportedAndLeftAlone()
        Dim Axial As Domain = NewAxial()
        Dim Whole As DomainSet = Axial.EndNode
        ' W's three domain dimensions plus the block array's one make four, one past the maximum.
        Axial.Parent.AddBlockArray("Cell", Sub(Cell) Cell.AddArray("W", VariableKind.Algebraic, 0, {Whole, Whole, Whole}), {Axial.Interior})
        Dim Interp As PDEInterp = Nothing
        ' The report is written even with DebugOn false.
        Dim Report As String = Output(Sub() Interp = Capture(Axial))
        Dim Flowsheet As Flowsheet = Axial.Application.Simulation.Flowsheet
        Flowsheet.Resolve("Reactor.Cell(2).W(1,1,1)").Value = 7
        Axial.Section(2).SpacingPreference.Value = 0.5
        Interp.Interpolate()

        Assert.Contains("!!Reactor.Cell({0}).W({1},{2},{3}) has too many dimensions for interpolation (3 maximum)", Report)
        ' The rejected array is not counted, and the 7 set in it survives Interpolate.
        Assert.Equal(0, Interp.FindDependents())
        Assert.Equal(7, Flowsheet.Resolve("Reactor.Cell(2).W(1,1,1)").Value)
    End Sub

    <Fact>
    Public Sub NothingIsWrittenWhileTheDomainIsUnchanged()
        Dim Axial As Domain = NewAxial()
        Dim T As VariableArray = Axial.Parent.AddArray("T", VariableKind.State, 0, {Axial.EndNode})
        Dim Interp As PDEInterp = Capture(Axial)
        ' Set after capture, while the domain is unchanged.
        T.Element(3).Value = 999

        Assert.Equal("", Output(AddressOf Interp.Interpolate))
        Assert.Equal(999, T.Element(3).Value)
    End Sub

    <Fact>
    Public Sub FixedIndexSetsOfNumbersAreExpandedInArraysAndBlockArrays()
        Dim Axial As Domain = NewAxial()
        Dim N As VariableArray = Axial.Parent.AddArray("N", VariableKind.Algebraic, 0, {New Object() {1, 2}, Axial.EndNode})
        N.SetValues(Function(z) z(0) * z(1))
        Axial.Parent.AddBlockArray("Tray", Sub(Tray) Tray.AddArray("y", VariableKind.Algebraic, 0, {New Object() {"A"}}), {New Object() {1, 2}, Axial.Interior})
        Dim Flowsheet As Flowsheet = Axial.Application.Simulation.Flowsheet
        For i As Integer = 1 To 9
            ' Only instances with first index 2 get values, each 3 times its node's position.
            Flowsheet.Resolve("Reactor.Tray(2," & i & ").y(""A"")").Value = 3 * i
        Next
        Dim Interp As PDEInterp = Capture(Axial)

        Axial.Section(1).SpacingPreference.Value = 0.5
        Interp.Interpolate()

        ' Index 9 now sits at 4.5, so N(2,9) = 2 × 4.5 = 9 and Tray(2,9).y = 3 × 4.5 = 13.5.
        Assert.Equal(9.0, N.Element(2, 9).Value, Tolerance)
        Assert.Equal(13.5, Flowsheet.Resolve("Reactor.Tray(2,9).y(""A"")").Value, Tolerance)
    End Sub

    <Fact>
    Public Sub DerivativesAreWrittenOnlyForStates()
        Dim Axial As Domain = NewAxial()
        Dim C As VariableArray = Axial.Parent.AddArray("C", VariableKind.Algebraic, 0, {Axial.EndNode})
        ' C is algebraic, so the derivative 7 it holds is not carried to new nodes.
        C.SetValues(Function(z) z(0), Function(z) 7)
        Dim Interp As PDEInterp = Capture(Axial)

        Axial.Section(2).SpacingPreference.Value = 0.5
        Interp.Interpolate()

        ' Index 6, at 5.5, takes the value 5.5, while added element 15 keeps derivative 0.
        Assert.Equal({5.5, 0.0}, {C.Element(6).Value, C.Element(15).Derivative})
    End Sub
End Class
