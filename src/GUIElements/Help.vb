Option Strict Off
Option Explicit On
Namespace GUIElements
Module Help
    Public Function OpenHelpTopic(ByVal ControlContext As Object, ByVal Help_File As String, ByVal Help_Window As String, ByVal Help_ID As Int64, ByVal Form_Name As String) As Boolean
        Dim HelpPath As String
        Dim ObjHTMLHelp As Object

        ' This line is outside the Try, so a context without Application.Simulation throws to the
        ' caller instead of showing the message.
        ObjHTMLHelp = ControlContext.Application.Simulation
        ' Display help
        Try
            If Help_File <> "" Then
                ' The Help folder is found as a sibling of the application directory.
                HelpPath = My.Application.Info.DirectoryPath + "\..\Help\" + Help_File
                If Help_Window <> "" Then
                    ' If the help project defines a secondary window (ie. presentation style) and we want
                    ' to show it then we need to pass it on.
                    HelpPath = HelpPath + ">" + Help_Window
                End If
                ' Any nonzero ID opens that topic and 0 opens the index.
                If Help_ID <> 0 Then
                    ' If the help ID is passed then assume that we want detailed help.
                    ObjHTMLHelp.ShowContextHelp(HelpPath, Help_ID)
                Else
                    ' If it is not passed then we want to open the front page of the help system
                    ObjHTMLHelp.ShowHelpIndex(HelpPath)
                End If
                Return True
            Else
                MsgBox("No help is available", MsgBoxStyle.Exclamation, Form_Name)
                Return False
            End If
        Catch e As Exception
            MsgBox("No help is available", MsgBoxStyle.Exclamation, Form_Name)
            Return False
        End Try
    End Function
End Module
End Namespace
