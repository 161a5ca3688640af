<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Small flowsheets built with the stand-in host, and the plug-in joined to them as the
''' window joins it.</summary>
Friend Module Flowsheets
    ''' <summary>Domain Axial of block Reactor: 10 m at spacing 1, sections at 0 and 5.</summary>
    Friend Function NewAxial() As Domain
        Return New Host.Application().Simulation.Flowsheet.AddBlock("Reactor").AddDomain("Axial", 10, 1, {0, 5})
    End Function

    ''' <summary>State profile Reactor.T over the whole domain: 300 + 10 z, derivative -z.</summary>
    Friend Function NewProfile(ByVal Axial As Domain) As VariableArray
        Dim T As VariableArray = Axial.Parent.AddArray("T", VariableKind.State, 0, {Axial.EndNode})
        T.SetValues(Function(z) 300 + 10 * z(0), Function(z) -z(0))
        Return T
    End Function

    Friend Function Capture(ByVal Domain As Domain, Optional ByVal DebugOn As Boolean = False) As PDEInterp
        Dim Interp As New PDEInterp With {.DebugOn = DebugOn}
        Interp.Domain = Domain
        Interp.FindDependents()
        Return Interp
    End Function

    Friend Function Position(ByVal Domain As Domain, ByVal i As Integer) As Double
        Return Domain.Value(i).Value
    End Function

    ''' <summary>Runs Body with standard output caught, and gives what it wrote.</summary>
    Friend Function Output(ByVal Body As Action) As String
        Dim Saved As IO.TextWriter = Console.Out
        Dim Caught As New IO.StringWriter
        Console.SetOut(Caught)
        Try
            Body()
        Finally
            Console.SetOut(Saved)
        End Try
        Return Caught.ToString
    End Function
End Module
