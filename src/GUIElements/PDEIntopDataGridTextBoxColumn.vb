Option Strict Off
Option Explicit On

Imports System.ComponentModel

Namespace GUIElements
Class PDEIntopDataGridTextBoxColumn
    Inherits DataGridTextBoxColumn

#Region " Windows Form Designer generated code "

    Public Sub New(ByVal Container As IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)

    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New Container
    End Sub

#End Region

    Public Delegate Function fnCheckCellValue(ByVal ColumnHeader As String, ByVal RowIndex As Integer, ByVal NewValue As Double) As Double
    Public CheckCellValue As fnCheckCellValue
    Public Delegate Sub sbFireProgressBar()
    Public FireProgressBar As sbFireProgressBar
    Public Delegate Sub sbEnableInterpolate()
    Public EnableInterpolate As sbEnableInterpolate
    Public Delegate Sub sbKillProgressBar()
    Public KillProgressBar As sbKillProgressBar
    Public Delegate Sub sbUpdateSections()
    Public UpdateSections As sbUpdateSections

    ''' <summary>
    ''' Only the Location and Spacing Preference columns are checked here. CheckCellValue returns
    ''' the value it will accept, so a mismatch means the entry was rejected or adjusted. All five
    ''' delegates must be set before these cells are edited, because they are invoked without a null
    ''' check.
    ''' </summary>
    Protected Overloads Overrides Sub SetColumnValueAtRow(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal value As Object)
        'Performs the validation on the cell's data
        'Then it passes it back to the datagrid
        Select Case Me.HeaderText
            Case "Location", "Spacing Preference"
                Dim SendBack As Double
                ' CDbl throws on text that is not a number, before the checker is ever called.
                SendBack = CheckCellValue.Invoke(Me.HeaderText, rowNum, CDbl(value))
                If SendBack = CDbl(value) Then
                    ' The progress bar is started before the write and stopped only after the
                    ' sections are rebuilt, so it covers the whole update.
                    FireProgressBar.Invoke()
                    MyBase.SetColumnValueAtRow(source, rowNum, value)
                    EnableInterpolate.Invoke()
                    UpdateSections.Invoke()
                    KillProgressBar.Invoke()
                Else
                    ' The corrected value is written instead, and interpolation and the section
                    ' update are not triggered.
                    MyBase.SetColumnValueAtRow(source, rowNum, SendBack)
                End If
            Case Else
                ' Other columns are written as entered.
                MyBase.SetColumnValueAtRow(source, rowNum, value)
        End Select
    End Sub
End Class
End Namespace
