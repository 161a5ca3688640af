''' <summary>How a captured array fills the elements it could not read, and the interpolation
''' functions that the profiles are written back with. Arrays over fixed index sets that skip
''' some nodes stand for arrays whose elements are missing at capture; the nodes are at 0..10.</summary>
Public Class VarArrayTests
    Private Const Missing As Double = -2.0E+99

    Private Shared Function Span(ByVal First As Integer, ByVal Last As Integer, Optional ByVal Skip As Integer = -1) As Object()
        Return Enumerable.Range(First, Last - First + 1).Where(Function(i) i <> Skip).Cast(Of Object).ToArray()
    End Function

    Private Shared Function Captured(ByVal Array As VarArray, ByVal Pattern As String) As VarArray
        Array.VarPattern = Pattern
        Array.GetValues()
        Return Array
    End Function

    Private Shared Function Entry(ByVal Array As VarArray, ByVal Key As String) As RealVariable
        Return Array.ArrayValues(Key)
    End Function

    <Fact>
    Public Sub OneDimensionalGapsAreFilledFromTheKnownNodes()
        Dim Axial As Domain = NewAxial()
        Axial.Parent.AddArray("G", VariableKind.State, 0, {Span(1, 9, 3)}).SetValues(Function(z) 10 + 2 * z(0), Function(z) -z(0))
        Dim G As VarArray = Captured(New VarArray1D(Axial), "Reactor.G({0})")

        ' The first end is extrapolated from nodes 1 and 2, the last takes node 9's value, and
        ' node 3 lies between its neighbours.
        Assert.Equal({10.0, 28.0, 16.0}, {Entry(G, "0").Value, Entry(G, "10").Value, Entry(G, "3").Value})
        Assert.Equal({0.0, -9.0, -3.0}, {Entry(G, "0").Derivative, Entry(G, "10").Derivative, Entry(G, "3").Derivative})

        ' With one known node both ends take its value; a run of missing nodes lies on the line
        ' between the known nodes around it.
        Axial.Parent.AddArray("One", VariableKind.State, 0, {New Object() {5}}).SetValues(Function(z) 7, Function(z) -2)
        Dim One As VarArray = Captured(New VarArray1D(Axial), "Reactor.One({0})")
        Assert.Equal({7.0, 7.0, -2.0, -2.0}, {Entry(One, "0").Value, Entry(One, "10").Value, Entry(One, "0").Derivative, Entry(One, "10").Derivative})
        Axial.Parent.AddArray("Run", VariableKind.State, 0, {New Object() {0, 1, 2, 5, 6, 7, 8, 9, 10}}).SetValues(Function(z) 10 + 2 * z(0), Function(z) -z(0))
        Dim Run As VarArray = Captured(New VarArray1D(Axial), "Reactor.Run({0})")
        Assert.Equal({16.0, 18.0, -3.0, -4.0}, {Entry(Run, "3").Value, Entry(Run, "4").Value, Entry(Run, "3").Derivative, Entry(Run, "4").Derivative})
    End Sub

    <Fact>
    Public Sub SpatialAndIntegralArraysKeepZeroWhereMissingAndHaveNoDerivatives()
        Dim Axial As Domain = NewAxial()
        For Each Name As String In {"G.ddx", "G.idx"}
            Axial.Parent.AddArray(Name, VariableKind.State, 0, {Span(1, 9, 3)}).SetValues(Function(z) 10 + 2 * z(0), Function(z) -z(0))
            Dim G As VarArray = Captured(New VarArray1D(Axial), "Reactor." & Name & "({0})")

            Assert.Equal({0.0, 0.0, 0.0, 12.0}, {Entry(G, "0").Value, Entry(G, "3").Value, Entry(G, "10").Value, Entry(G, "1").Value})
            Assert.Equal(Missing, Entry(G, "1").Derivative)
            Assert.False(G.HasStates)
        Next
    End Sub

    <Fact>
    Public Sub TwoDimensionalGapsAreFilledAlongEdgesThenInsideThenAtCorners()
        Dim Axial As Domain = NewAxial()
        Axial.Parent.AddArray("H", VariableKind.State, 0, {Span(1, 9), Span(1, 9)}).SetValues(Function(z) z(0) + 10 * z(1), Function(z) -z(0))
        Dim H As VarArray = Captured(New VarArray2D(Axial), "Reactor.H({0},{1})")

        ' Low edges are extrapolated, high edges take the nearest known value.
        Assert.Equal({4.0, 40.0, 94.0, 49.0}, {Entry(H, "4,0").Value, Entry(H, "0,4").Value, Entry(H, "4,10").Value, Entry(H, "10,4").Value})
        ' A remaining corner is the mean of its two edge neighbours.
        Assert.Equal({5.5, 90.5, 9.0, 99.0}, {Entry(H, "0,0").Value, Entry(H, "0,10").Value, Entry(H, "10,0").Value, Entry(H, "10,10").Value})
        Assert.Equal({-4.0, -9.0, -0.5}, {Entry(H, "4,0").Derivative, Entry(H, "10,4").Derivative, Entry(H, "0,0").Derivative})

        Axial.Parent.AddArray("P", VariableKind.Algebraic, 0, {Span(0, 10, 4), Span(0, 10)}).SetValues(Function(z) z(0) + 10 * z(1))
        Assert.Equal(54.0, Entry(Captured(New VarArray2D(Axial), "Reactor.P({0},{1})"), "4,5").Value, 9)

        ' A row or column with one known entry gives its edges that value; a cell between unknown
        ' neighbours stays unknown.
        Axial.Parent.AddArray("One", VariableKind.State, 0, {New Object() {5}, New Object() {5}}).SetValues(Function(z) 7, Function(z) -2)
        Dim One As VarArray = Captured(New VarArray2D(Axial), "Reactor.One({0},{1})")
        For Each Edge As String In {"5,0", "5,10", "0,5", "10,5"}
            Assert.Equal({7.0, -2.0}, {Entry(One, Edge).Value, Entry(One, Edge).Derivative})
        Next
        Axial.Parent.AddArray("Run", VariableKind.State, 0, {New Object() {0, 1, 2, 3, 6, 7, 8, 9, 10}, Span(0, 10)}).SetValues(Function(z) z(0), Function(z) 1)
        Dim Run As VarArray = Captured(New VarArray2D(Axial), "Reactor.Run({0},{1})")
        Assert.Equal({Missing, Missing}, {Entry(Run, "4,5").Value, Entry(Run, "5,5").Derivative})
    End Sub

    <Fact>
    Public Sub ThreeDimensionalGapsAreFilledAlongEdgesAtCornersAndInside()
        Dim Axial As Domain = NewAxial()
        Axial.Parent.AddArray("W", VariableKind.State, 0, {Span(1, 9, 4), Span(1, 9), Span(1, 9)}).SetValues(Function(z) z(0) + 10 * z(1) + 100 * z(2), Function(z) -z(0))
        Dim W As VarArray = Captured(New VarArray3D(Axial), "Reactor.W({0},{1},{2})")

        ' Every edge of the cube lies on the linear field.
        Dim Edges As String() = {"5,0,0", "5,10,0", "0,5,0", "10,5,0", "5,0,10", "5,10,10", "0,5,10", "10,5,10", "0,0,5", "0,10,5", "10,0,5", "10,10,5"}
        For Each Edge As String In Edges
            Dim Index As Integer() = Edge.Split(","c).Select(Function(x) CInt(x)).ToArray()
            Assert.Equal(Index(0) + 10 * Index(1) + 100 * Index(2), Entry(W, Edge).Value, 9)
            Assert.Equal(-Index(0), Entry(W, Edge).Derivative, 9)
        Next
        ' A corner is the mean of its three edge neighbours; the inside is trilinear.
        Assert.Equal(37.0, Entry(W, "0,0,0").Value, 9)
        Assert.Equal(554.0, Entry(W, "4,5,5").Value, 9)
        Assert.Equal(-4.0, Entry(W, "4,5,5").Derivative, 9)

        ' A diagonal with one known point gives its edge that value; a point between unknown
        ' neighbours stays unknown.
        Axial.Parent.AddArray("One", VariableKind.State, 0, {New Object() {5}, New Object() {5}, New Object() {5}}).SetValues(Function(z) 7, Function(z) -2)
        Dim One As VarArray = Captured(New VarArray3D(Axial), "Reactor.One({0},{1},{2})")
        For Each Edge As String In Edges
            Assert.Equal({7.0, -2.0}, {Entry(One, Edge).Value, Entry(One, Edge).Derivative})
        Next
        Axial.Parent.AddArray("Run", VariableKind.State, 0, {New Object() {0, 1, 2, 3, 6, 7, 8, 9, 10}, Span(0, 10), Span(0, 10)}).SetValues(Function(z) z(0), Function(z) 1)
        Dim Run As VarArray = Captured(New VarArray3D(Axial), "Reactor.Run({0},{1},{2})")
        Assert.Equal({Missing, Missing}, {Entry(Run, "4,5,5").Value, Entry(Run, "5,5,5").Derivative})
    End Sub

    <Fact>
    Public Sub LinearInterpolationIsClampedAboveAndExtrapolatedBelow()
        Dim Line As New VarArray1D(NewAxial())
        Assert.Equal(15.0, Line.LinearInterpolate(0.5, 0, 10, 1, 20))
        Assert.Equal(20.0, Line.LinearInterpolate(3, 0, 10, 1, 20))
        Assert.Equal(5.0, Line.LinearInterpolate(-0.5, 0, 10, 1, 20))
        Assert.Equal(10.0, Line.LinearInterpolate(1, 1, 10, 1, 20))
    End Sub

    <Fact>
    Public Sub BiLinearInterpolationIsClampedAboveAndExtrapolatedBelow()
        Dim Plane As New VarArray2D(NewAxial())
        ' The corners lie on x + 10 y over [0,1] x [0,1].
        Dim Corners As Double() = {0, 1, 10, 11}
        Dim At As Func(Of Double, Double, Double, Double, Double) = Function(x, y, xh, yh) Plane.BiLinearInterpolate(x, y, 0, xh, 0, yh, Corners(0), Corners(1), Corners(2), Corners(3))
        Assert.Equal(5.25, At(0.25, 0.5, 1, 1), 9)
        Assert.Equal(11.0, At(3, 2, 1, 1), 9)
        Assert.Equal(-5.5, At(-0.5, -0.5, 1, 1), 9)
        Assert.Equal(0.0, At(0, 0, 0, 0), 9)
    End Sub

    <Fact>
    Public Sub TriLinearInterpolationIsClampedAboveAndExtrapolatedBelow()
        Dim Cube As New VarArray3D(NewAxial())
        ' The corners lie on x + 10 y + 100 z over the unit cube.
        Dim At As Func(Of Double, Double, Double, Double, Double) = Function(x, y, z, h) Cube.TriLinearInterpolate(x, y, z, 0, h, 0, h, 0, h, 0, 1, 10, 11, 100, 101, 110, 111)
        Assert.Equal(55.25, At(0.25, 0.5, 0.5, 1), 9)
        Assert.Equal(111.0, At(2, 2, 2, 1), 9)
        Assert.Equal(-55.5, At(-0.5, -0.5, -0.5, 1), 9)
        Assert.Equal(0.0, At(0, 0, 0, 0), 9)
    End Sub
End Class
