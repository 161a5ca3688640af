''' <summary>The interpolation window, driven as a user would drive it.</summary>
Public Class WindowTests
    Private Shared Function Open(ByVal Axial As Domain) As PDEInterpForm
        Dim Window As New PDEInterpForm
        Window.Show()
        Window.Domain = Axial
        Return Window
    End Function

    <Fact>
    Public Sub TakingADomainListsItsSectionsAndCapturesItsDependents()
        Dim Axial As Domain = NewAxial()
        NewProfile(Axial)
        Using Window As New PDEInterpForm
            ' Debug is checked before the domain is set, so the dependent search that setting
            ' starts is traced.
            Window.chkDebug.Checked = True
            Dim Trace As String = Output(Sub() Window.Domain = Axial)

            Assert.Contains("has dependent Reactor.T({0})", Trace)
            Assert.Equal("Reactor.Axial", Window.Text)
            ' NewAxial's two sections give two bound rows, and section 2's entry shows its number,
            ' location 5, spacing 1 and unit m.
            Assert.Equal(2, Window.grdSections.BindingContext(Window.grdSections.DataSource).Count)
            Assert.Equal({2, 5.0, 1.0, "m"}, {Window.grdSections(1, 0), Window.grdSections(1, 1), Window.grdSections(1, 2), Window.grdSections(1, 3)})
        End Using
    End Sub

    <Fact>
    Public Sub ASpacingEnteredForASectionIsInterpolatedOnClick()
        Dim Axial As Domain = NewAxial()
        Dim T As VariableArray = NewProfile(Axial)
        Using Window As PDEInterpForm = Open(Axial)
            ' Entering 0.5 as section 2's spacing writes straight to the host, which lays out 15
            ' nodes before any click.
            Window.grdSections(1, 2) = 0.5

            Assert.Equal(0.5, Axial.Section(2).SpacingPreference.Value)
            Assert.Equal(15, Axial.EndNode.Value)
            Assert.True(Window.btnInterpolate.Enabled)
            Window.btnInterpolate.PerformClick()

            ' Index 6 sits at 5.5, so T there is 300 + 55 = 355, and the click also disables the
            ' button again.
            Assert.Equal(355, T.Element(6).Value, 9)
            Assert.Equal(400, T.Element(15).Value, 9)
            Assert.False(Window.btnInterpolate.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ASpacingLargerThanItsSectionIsWrittenAsTheSpan()
        Dim Axial As Domain = NewAxial()
        Using Window As PDEInterpForm = Open(Axial)
            ' Section 2 runs from 5 to the end at 10, so its span is 5.
            Window.grdSections(1, 2) = 50.0

            Assert.Equal(5, Axial.Section(2).SpacingPreference.Value)
            Assert.False(Window.btnInterpolate.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AStretchedProfileFollowsALengthChangedInTheHost()
        Dim Axial As Domain = NewAxial()
        Dim T As VariableArray = NewProfile(Axial)
        Using Window As PDEInterpForm = Open(Axial)
            Window.chkStretchProfile.Checked = True
            ' The length is changed in the host itself, not through the window.
            Axial.Length.Value = 20
            ' Xvfb has no window manager to activate the window, so its activation is raised here.
            GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Window, {EventArgs.Empty})

            Assert.True(Window.btnInterpolate.Enabled)
            Window.btnInterpolate.PerformClick()

            ' Stretched over 0..20, node 10 takes the old midpoint value 350 and node 20 the old
            ' end value 400.
            Assert.Equal(350, T.Element(10).Value, 9)
            Assert.Equal(400, T.Element(20).Value, 9)
        End Using
    End Sub

    <Fact>
    Public Sub HelpReachesTheHostsHelpViewer()
        Using Window As PDEInterpForm = Open(NewAxial())
            ' The help request is written to standard output, which Output catches.
            Dim Request As String = Output(AddressOf Window.btnHelp.PerformClick)

            Assert.Contains("Help index: ", Request)
            ' The request names the help file by a path that climbs one folder before Help.
            Assert.Contains("\..\Help\PDEInterp.chm", Request)
        End Using
    End Sub
End Class
