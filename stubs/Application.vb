' Stand-in for the simulation host: its Application and Simulation objects. Messages, plot
' refreshes and help requests are written to standard output.
Namespace Host
    Public Class Application
        Public ReadOnly Property Simulation As Simulation

        Public Sub New()
            Simulation = New Simulation(Me)
        End Sub

        Public Sub Msg(ByVal Text As String)
            Console.WriteLine(Text)
        End Sub
    End Class

    Public Class Simulation
        Public ReadOnly Property Flowsheet As Flowsheet

        Friend Sub New(ByVal Owner As Application)
            Flowsheet = New Flowsheet(Owner)
        End Sub

        ''' <summary>The host redraws its plots; here every variable element is written.</summary>
        Public Sub RefreshPlots()
            For Each b As Block In Flowsheet.AllBlocks()
                For Each a As VariableArray In b.Arrays
                    For Each v As Variable In a.Elements.Values
                        Console.WriteLine(v.Path & " = " & v.Value.ToString(Globalization.CultureInfo.InvariantCulture))
                    Next
                Next
            Next
        End Sub

        Public Sub ShowHelpIndex(ByVal Path As String)
            Console.WriteLine("Help index: " & Path)
        End Sub

        Public Sub ShowContextHelp(ByVal Path As String, ByVal Id As Long)
            Console.WriteLine("Help topic " & Id & ": " & Path)
        End Sub
    End Class
End Namespace
