' Opens an HTML Help file from the application's Help folder through the HtmlHelpA export of
' hhctrl.ocx. It shows a topic by context ID, or the index when no ID is given, and reports
' success as a Boolean.
Namespace GUIElements
Class WinHelp

    Private Const HH_DISPLAY_INDEX As Short = &H2S
    Private Const HH_HELP_CONTEXT As Short = &HFS

    Private Declare Ansi Function HTMLHelp_BaseCall Lib "hhctrl.ocx" Alias "HtmlHelpA" (ByVal hWnd As IntPtr, ByVal lpHelpFile As String, ByVal uCommand As Integer, ByVal dwData As Integer) As Integer

    Function OpenHelpID(ByVal Help_File As String, Optional ByVal Help_ID As Integer = 0, Optional ByVal Help_Window As String = "") As Boolean
        ' Any error moves on to the next statement, and the check on Err.Number at the end turns
        ' it into a False result.
        On Error Resume Next
        ' TempHWND is never assigned, so the help window is opened with a zero owner handle.
        Dim ReturnCode, TempHWND As Integer
        Dim OK As Boolean = False

        If Len(Help_File) Then
            Dim AdjustedName As String = Trim(Help_File)
            Dim AppPath As String = Application.StartupPath
            ' For example, "...\App\bin" and "...\App\bin\Debug" become "...\App\Help\" before the
            ' file name is added. A path with no "\bin" takes "\Help\" at its end.
            Dim BinAt As Integer = InStrRev(AppPath, "\bin", , CompareMethod.Binary)
            Dim FullHelpPath As String = String.Concat(If(BinAt > 0, Left(AppPath, BinAt - 1), AppPath), "\Help\", AdjustedName)
            If Help_Window <> "" Then FullHelpPath = FullHelpPath + ">" + Help_Window

            If Help_ID <> 0 Then
                ReturnCode = HTMLHelp_BaseCall(TempHWND, FullHelpPath, HH_HELP_CONTEXT, Help_ID)
            Else
                ReturnCode = HTMLHelp_BaseCall(TempHWND, FullHelpPath, HH_DISPLAY_INDEX, 0)
            End If
            ' A nonzero return from the call counts as success.
            If ReturnCode Then OK = True
        Else
            MsgBox("No help has been defined", MsgBoxStyle.Exclamation, "OpenHelpID")
        End If

        If Err.Number <> 0 Then OK = False

        Return OK
    End Function
End Class
End Namespace
