Namespace GUIElements
''' <summary>
''' The window that the host opens on a domain. It captures the domain's dependents, lists its
''' sections for editing and writes the captured profiles back onto the new nodes.
''' </summary>
Public Class PDEInterpForm
    Inherits Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' The callbacks can only be attached after InitializeComponent, because that is where the
    ''' column styles are created. Each style in the table is cast to PDEIntopDataGridTextBoxColumn,
    ''' so a column of any other type added in the designer would throw an InvalidCastException
    ''' here.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'The columns call back into this window; they invoke these without a null check.
        For Each Column As PDEIntopDataGridTextBoxColumn In tsSections.GridColumnStyles
            Column.CheckCellValue = AddressOf CheckCellValue
            Column.FireProgressBar = AddressOf FireProgressBar
            Column.KillProgressBar = AddressOf KillProgressBar
            Column.EnableInterpolate = AddressOf EnableInterpolate
            Column.UpdateSections = AddressOf UpdateSections
        Next
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents grdSections As DataGrid
    Friend WithEvents tsSections As DataGridTableStyle
    Friend WithEvents colSection As PDEIntopDataGridTextBoxColumn
    Friend WithEvents colLocation As PDEIntopDataGridTextBoxColumn
    Friend WithEvents colSpacingPreference As PDEIntopDataGridTextBoxColumn
    Friend WithEvents colUnits As PDEIntopDataGridTextBoxColumn
    Friend WithEvents chkStretchProfile As CheckBox
    Friend WithEvents chkDebug As CheckBox
    Friend WithEvents btnInterpolate As Button
    Friend WithEvents btnHelp As Button
    Friend WithEvents prgUpdate As ProgressBar

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grdSections = New DataGrid
        Me.tsSections = New DataGridTableStyle
        Me.colSection = New PDEIntopDataGridTextBoxColumn
        Me.colLocation = New PDEIntopDataGridTextBoxColumn
        Me.colSpacingPreference = New PDEIntopDataGridTextBoxColumn
        Me.colUnits = New PDEIntopDataGridTextBoxColumn
        Me.chkStretchProfile = New CheckBox
        Me.chkDebug = New CheckBox
        Me.btnInterpolate = New Button
        Me.btnHelp = New Button
        Me.prgUpdate = New ProgressBar
        CType(Me.grdSections, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdSections
        '
        Me.grdSections.CaptionVisible = False
        Me.grdSections.DataMember = ""
        Me.grdSections.Location = New Point(8, 8)
        Me.grdSections.Name = "grdSections"
        Me.grdSections.Size = New Size(376, 160)
        Me.grdSections.TabIndex = 0
        Me.grdSections.TableStyles.AddRange(New DataGridTableStyle() {Me.tsSections})
        '
        'tsSections
        '
        Me.tsSections.DataGrid = Me.grdSections
        Me.tsSections.GridColumnStyles.AddRange(New DataGridColumnStyle() {Me.colSection, Me.colLocation, Me.colSpacingPreference, Me.colUnits})
        Me.tsSections.MappingName = "ArrayList"
        '
        'colSection
        '
        Me.colSection.HeaderText = "Section"
        Me.colSection.MappingName = "SectionNumber"
        Me.colSection.ReadOnly = True
        Me.colSection.Width = 60
        '
        'colLocation
        '
        Me.colLocation.HeaderText = "Location"
        Me.colLocation.MappingName = "Location"
        Me.colLocation.Width = 90
        '
        'colSpacingPreference
        '
        Me.colSpacingPreference.HeaderText = "Spacing Preference"
        Me.colSpacingPreference.MappingName = "SpacingPreference"
        Me.colSpacingPreference.Width = 120
        '
        'colUnits
        '
        Me.colUnits.HeaderText = "Units"
        Me.colUnits.MappingName = "Units"
        Me.colUnits.ReadOnly = True
        Me.colUnits.Width = 60
        '
        'chkStretchProfile
        '
        Me.chkStretchProfile.Location = New Point(8, 176)
        Me.chkStretchProfile.Name = "chkStretchProfile"
        Me.chkStretchProfile.Size = New Size(120, 24)
        Me.chkStretchProfile.TabIndex = 1
        Me.chkStretchProfile.Text = "Stretch profile"
        '
        'chkDebug
        '
        Me.chkDebug.Location = New Point(136, 176)
        Me.chkDebug.Name = "chkDebug"
        Me.chkDebug.Size = New Size(80, 24)
        Me.chkDebug.TabIndex = 2
        Me.chkDebug.Text = "Debug"
        '
        'btnInterpolate
        '
        Me.btnInterpolate.Enabled = False
        Me.btnInterpolate.Location = New Point(224, 176)
        Me.btnInterpolate.Name = "btnInterpolate"
        Me.btnInterpolate.Size = New Size(80, 24)
        Me.btnInterpolate.TabIndex = 3
        Me.btnInterpolate.Text = "Interpolate"
        '
        'btnHelp
        '
        Me.btnHelp.Location = New Point(312, 176)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New Size(72, 24)
        Me.btnHelp.TabIndex = 4
        Me.btnHelp.Text = "Help"
        '
        'prgUpdate
        '
        Me.prgUpdate.Location = New Point(8, 208)
        Me.prgUpdate.Name = "prgUpdate"
        Me.prgUpdate.Size = New Size(376, 12)
        Me.prgUpdate.Style = ProgressBarStyle.Marquee
        Me.prgUpdate.Visible = False
        '
        'PDEInterpForm
        '
        Me.ClientSize = New Size(392, 228)
        Me.Controls.AddRange(New Control() {Me.grdSections, Me.chkStretchProfile, Me.chkDebug, Me.btnInterpolate, Me.btnHelp, Me.prgUpdate})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "PDEInterpForm"
        CType(Me.grdSections, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

    ''' <summary>
    ''' Nothing until the Domain property is set. Members are reached by late binding, so
    ''' NumSections, Length and GetPath are resolved at run time.
    ''' </summary>
    Private mvarDomain As Object
    ''' <summary>
    ''' Replaced with a fresh instance by TakeDomain, once when the domain is assigned and again
    ''' after every interpolation.
    ''' </summary>
    Private mvarPDEInterp As PDEInterpCore.PDEInterp
    ''' <summary>
    ''' Row k of the grid is section k + 1, and CheckCellValue relies on that by indexing this list
    ''' with the grid's row index.
    ''' </summary>
    Private mvarSections As ArrayList

    Public Property Domain() As Object
        Get
            Return mvarDomain
        End Get
        Set(ByVal Value As Object)
            ' The order matters: UpdateSections reads mvarSections, so it must come after
            ' BuildSections has filled it.
            mvarDomain = Value
            TakeDomain()
            BuildSections()
            UpdateSections()
            Me.Text = mvarDomain.GetPath
        End Set
    End Property

    ''' <summary>
    ''' A new PDEInterp captures the profiles over the domain as they are now.
    ''' </summary>
    Private Sub TakeDomain()
        mvarPDEInterp = New PDEInterpCore.PDEInterp
        ' A fresh instance does not have the checkbox settings, so they are copied over here.
        ' After that, the CheckedChanged handlers keep them in step.
        mvarPDEInterp.StretchProfile = chkStretchProfile.Checked
        mvarPDEInterp.DebugOn = chkDebug.Checked
        mvarPDEInterp.Domain = mvarDomain
        mvarPDEInterp.FindDependents()
    End Sub

    Private Sub BuildSections()
        mvarSections = New ArrayList
        ' Sections are numbered from 1. When there are zero sections the list stays empty and the
        ' grid shows no rows.
        For k As Integer = 1 To mvarDomain.NumSections.Value
            mvarSections.Add(New Section(mvarDomain, k))
        Next
        ' The table style's MappingName is "ArrayList", which is the name the DataGrid matches for
        ' an ArrayList source, so the four column styles only apply while the source is an
        ' ArrayList.
        grdSections.DataSource = mvarSections
    End Sub

    Private Function CheckCellValue(ByVal ColumnHeader As String, ByVal RowIndex As Integer, ByVal NewValue As Double) As Double
        Dim s As Section = mvarSections(RowIndex)
        If ColumnHeader = "Location" Then
            ' Max is applied before Min, so if Lower ever exceeds Upper the result is Upper.
            ' Example: bounds 0 to 5 turn an entry of 7 into 5. The first section has Lower =
            ' Upper = its own location, so any new location snaps back.
            Return Math.Min(Math.Max(NewValue, s.LocationLower), s.LocationUpper)
        Else
            ' Every header other than "Location" is treated as the spacing column.
            Return Math.Min(Math.Max(NewValue, s.SpacingPreferenceLower), s.SpacingPreferenceUpper)
        End If
    End Function

    Private Sub FireProgressBar()
        prgUpdate.Visible = True
    End Sub

    Private Sub KillProgressBar()
        prgUpdate.Visible = False
    End Sub

    Private Sub EnableInterpolate()
        btnInterpolate.Enabled = mvarPDEInterp.DomainChanged
    End Sub

    ''' <summary>
    ''' Reads every section again and bounds each one between its neighbours: the first section
    ''' stays where it is, and the spacing lies between a hundredth of the section and all of it.
    ''' </summary>
    Private Sub UpdateSections()
        ' When the section count has not changed, the existing Section objects are refreshed in
        ' place and the grid keeps its binding. Only a change in count rebuilds the list.
        If mvarSections.Count <> mvarDomain.NumSections.Value Then
            BuildSections()
        Else
            For Each s As Section In mvarSections
                s.Refresh()
            Next
        End If
        Dim Length As Double = mvarDomain.Length.Value("CurrentUnits")
        For k As Integer = 0 To mvarSections.Count - 1
            Dim s As Section = mvarSections(k)
            ' Example: length 10 with sections at 0 and 5. Section 1 gets location 0 to 0 and
            ' spacing 0.05 to 5. Section 2 gets location 0 to 10 and spacing 0.05 to 5.
            Dim Finish As Double = If(k = mvarSections.Count - 1, Length, mvarSections(k + 1).Location)
            s.LocationLower = If(k = 0, s.Location, mvarSections(k - 1).Location)
            s.LocationUpper = If(k = 0, s.Location, Finish)
            s.SpacingPreferenceLower = (Finish - s.Location) / 100
            s.SpacingPreferenceUpper = Finish - s.Location
        Next
        grdSections.Refresh()
    End Sub

    Private Sub chkStretchProfile_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkStretchProfile.CheckedChanged
        ' CheckedChanged can fire before any domain has been assigned. In that case the setting
        ' reaches the PDEInterp later, through TakeDomain.
        If mvarPDEInterp IsNot Nothing Then mvarPDEInterp.StretchProfile = chkStretchProfile.Checked
    End Sub

    Private Sub chkDebug_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkDebug.CheckedChanged
        If mvarPDEInterp IsNot Nothing Then mvarPDEInterp.DebugOn = chkDebug.Checked
    End Sub

    Private Sub btnInterpolate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnInterpolate.Click
        mvarPDEInterp.Interpolate()
        ' The next change starts from the profiles just written.
        TakeDomain()
        ' The button stays off until the next EnableInterpolate call finds DomainChanged true
        ' again.
        btnInterpolate.Enabled = False
    End Sub

    Private Sub PDEInterpForm_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        ' Before a domain has been assigned, both mvarSections and mvarPDEInterp are Nothing.
        If mvarDomain Is Nothing Then Return
        ' Re-reading the sections each time the window is activated picks up changes made to the
        ' domain while it was out of focus.
        UpdateSections()
        EnableInterpolate()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnHelp.Click
        Try
            ' Me.Text holds the domain path, set by the Domain property.
            OpenHelpTopic(mvarDomain, "PDEInterp.chm", "", 0, Me.Text)
        Catch ex As Exception
            ' No domain, or a context without Application.Simulation: Windows' own help viewer.
            Call New WinHelp().OpenHelpID("PDEInterp.chm")
        End Try
    End Sub
End Class
End Namespace
