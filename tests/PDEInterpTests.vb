''' <summary>The plug-in's jobs through PDEInterp, on stand-in flowsheets, and the rules of its
''' search for dependents.</summary>
Public Class PDEInterpTests
    Private Const Tolerance As Integer = 9

    Private Shared Sub AssertProfile(ByVal Axial As Domain, ByVal Expected As Func(Of Double, Double), ByVal Actual As Func(Of Integer, Double), Optional ByVal First As Integer = 0, Optional ByVal Last As Integer = 0)
        For i As Integer = First To Axial.EndNode.Value - Last
            Assert.Equal(Expected(Position(Axial, i)), Actual(i), Tolerance)
        Next
    End Sub

    <Fact>
    Public Sub StateAndAlgebraicProfilesFollowANewSpacing()
        Dim Axial As Domain = NewAxial()
        Dim T As VariableArray = Axial.Parent.AddArray("T", VariableKind.State, 0, {Axial.EndNode})
        T.SetValues(Function(z) 300 + 10 * z(0), Function(z) -z(0))
        Dim C As VariableArray = Axial.Parent.AddArray("C", VariableKind.Algebraic, 0, {New Object() {"A", "B"}, Axial.EndNode})
        C.SetValues(Function(z) If(z(0) = "A", 1 - 0.05 * z(1), 0.05 * z(1)))
        Dim Interp As PDEInterp = Capture(Axial)

        Axial.Section(2).SpacingPreference.Value = 0.5
        Assert.True(Interp.DomainChanged)
        Axial.Parent.UpdateVariables()
        Assert.Equal(15, Axial.EndNode.Value)
        Assert.Equal(0, T.Element(15).Value)
        Interp.Interpolate()

        AssertProfile(Axial, Function(z) 300 + 10 * z, Function(i) T.Element(i).Value)
        AssertProfile(Axial, Function(z) -z, Function(i) T.Element(i).Derivative)
        AssertProfile(Axial, Function(z) 1 - 0.05 * z, Function(i) C.Element("A", i).Value)
        AssertProfile(Axial, Function(z) 0.05 * z, Function(i) C.Element("B", i).Value)
    End Sub

    <Fact>
    Public Sub TwoAndThreeDimensionalFieldsFollowANewSpacing()
        Dim Axial As Domain = NewAxial()
        Dim Q As VariableArray = Axial.Parent.AddArray("Q", VariableKind.Algebraic, 0, {Axial.EndNode, Axial.EndNode})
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

        Axial.Section(1).SpacingPreference.Value = 0.5
        Interp.Interpolate()

        Assert.Equal(15, Axial.EndNode.Value)
        AssertProfile(Axial, Function(z) 2 * z, Function(i) D.Element(i).Value, 1, 1)
    End Sub

    <Fact>
    Public Sub ArraysInABlockArrayFollowItsNewInstances()
        Dim Axial As Domain = NewAxial()
        Axial.Parent.AddBlockArray("Cell", Sub(Cell) Cell.AddArray("x", VariableKind.Algebraic, 0, {New Object() {"A", "B"}}), {Axial.Interior})
        Dim Flowsheet As Flowsheet = Axial.Application.Simulation.Flowsheet
        For Each Cell As Block In Axial.Parent.Blocks
            Flowsheet.Resolve(Cell.GetPath & ".x(""A"")").Value = Position(Axial, Cell.Name.Substring(5, Cell.Name.Length - 6)) / 10
        Next
        Dim Interp As PDEInterp = Capture(Axial)

        Axial.Section(1).SpacingPreference.Value = 0.5
        Interp.Interpolate()

        AssertProfile(Axial, Function(z) z / 10, Function(i) Flowsheet.Resolve("Reactor.Cell(" & i & ").x(""A"")").Value, 1, 1)
    End Sub

    <Fact>
    Public Sub ALongerDomainIsStretchedOrExtendedAtItsEnd()
        For Each Stretch As Boolean In {True, False}
            Dim Axial As Domain = NewAxial()
            Dim T As VariableArray = Axial.Parent.AddArray("T", VariableKind.State, 0, {Axial.EndNode})
            T.SetValues(Function(z) 300 + 10 * z(0), Function(z) -z(0))
            Dim Interp As PDEInterp = Capture(Axial)
            Interp.StretchProfile = Stretch

            Axial.Length.Value = 20
            Interp.Interpolate()

            Assert.Equal(20, Axial.EndNode.Value)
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
    End Sub

    <Fact>
    Public Sub DebugTracesTheSearchAndInterpolationAndPlotsAreRefreshedOnce()
        Dim Axial As Domain = NewAxial()
        Axial.Parent.AddArray("T", VariableKind.State, 0, {Axial.EndNode})
        Dim Interp As PDEInterp = Nothing
        Dim Search As String = Output(Sub() Interp = Capture(Axial, True))
        Axial.Section(2).SpacingPreference.Value = 0.5
        Dim Interpolation As String = Output(AddressOf Interp.Interpolate)

        Assert.Contains("Searching for dependents on Reactor.Axial", Search)
        Assert.Contains("has dependent Reactor.T({0})", Search)
        Assert.Contains("--Interpolating", Interpolation)
        Assert.Single(Text.RegularExpressions.Regex.Matches(Interpolation, "^Reactor\.T\(0\) = ", Text.RegularExpressions.RegexOptions.Multiline))
    End Sub
End Class
