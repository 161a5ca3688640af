' Stand-in for the simulation host: the host example. It builds the sample flowsheet, opens the
' interpolation window on Reactor.Axial and changes the domain as the arguments say.
Namespace Host
    Module Program
        Sub Main(ByVal Args As String())
            Dim App As New Application
            Dim Reactor As Block = App.Simulation.Flowsheet.AddBlock("Reactor")
            Dim Axial As Domain = Reactor.AddDomain("Axial", 10, 1, {0, 5})
            Dim Whole As DomainSet = Axial.EndNode
            Dim Components As Object() = {"A", "B"}

            Reactor.AddArray("T", VariableKind.State, 0, {Whole}).SetValues(Function(z) 300 + 10 * z(0), Function(z) -z(0))
            Reactor.AddArray("C", VariableKind.Algebraic, 0, {Components, Whole}).SetValues(Function(z) If(z(0) = "A", 1 - 0.05 * z(1), 0.05 * z(1)))
            Reactor.AddArray("D", VariableKind.Algebraic, 0, {Axial.Interior}).SetValues(Function(z) 2 * z(0))
            Reactor.AddArray("Area", VariableKind.Fixed, 1.5, {Whole})
            Reactor.AddArray("Q", VariableKind.Algebraic, 0, {Whole, Whole}).SetValues(Function(z) z(0) + 10 * z(1))
            Reactor.AddArray("R", VariableKind.Algebraic, 0, {Whole, Whole, Whole}).SetValues(Function(z) z(0) + 10 * z(1) + 100 * z(2))
            Reactor.AddBlockArray("Cell", Sub(Cell) Cell.AddArray("x", VariableKind.Algebraic, 0, {Components}), {Axial.Interior})
            For Each Cell As Block In Reactor.Blocks
                Cell.Arrays(0).SetValues(Function(z) If(z(1) = "A", z(0) / 10, 1 - z(0) / 10))
            Next

            Dim Window As New GUIElements.PDEInterpForm
            Window.Domain = App.Simulation.Flowsheet.Resolve("Reactor.Axial")
            For Each Setting As String In Args
                Dim Pair As String() = Setting.Split("="c)
                CallByName(CallByName(Axial, Pair(0), CallType.Get), "Value", CallType.Let, Pair(1))
            Next
            System.Windows.Forms.Application.Run(Window)
        End Sub
    End Module
End Namespace
