''' <summary>A section of the window's list and the domain section it stands for.</summary>
Public Class SectionTests
    <Fact>
    Public Sub AChangedValueCommitsBothAndTheValueHeldWritesNothing()
        Dim Axial As Domain = NewAxial()
        Dim Listed As New GUIElements.Section(Axial, 2)
        Dim Held As DomainSection = Axial.Section(2)

        ' The host now differs from the listed 5 and 1, which the next two writes repeat, so
        ' nothing is committed.
        Held.Location.Value = 7
        Held.SpacingPreference.Value = 0.25
        Listed.Location = 5
        Listed.SpacingPreference = 1
        Assert.Equal({7.0, 0.25}, {Held.Location.Value, Held.SpacingPreference.Value})

        ' A changed value commits both listed values, so the host's 0.25 gives way to 1.
        Listed.Location = 6
        Assert.Equal({6.0, 1.0}, {Held.Location.Value, Held.SpacingPreference.Value})
        Held.Location.Value = 7
        Listed.SpacingPreference = 0.5
        Assert.Equal({6.0, 0.5}, {Held.Location.Value, Held.SpacingPreference.Value})
    End Sub
End Class
