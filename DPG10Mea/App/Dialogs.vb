' Routes text either to modal message boxes or to a late-bound Target object. ShowMessage goes
' through ShowMessageBox, which shows a box only when IsInteractive is set and otherwise forwards
' the prompt to WriteToTarget. WriteToLogFile prefixes a PageLoader message and writes straight to
' the target.
Option Compare Text

Imports Microsoft.VisualBasic.CompilerServices

Namespace App
Module Dialogs

    Friend Language As String
    Friend Target As Object
    Friend IsInteractive As Boolean
    Private messageList As New Collection


    Friend Sub WriteToTarget(ByVal text As String, Optional ByVal quiet As Boolean = False)
        text = Replace(text, "", "")
        ' When Target is Nothing, the text is silently dropped.
        If Target IsNot Nothing Then
            Dim args As Object() = New Object() {text}
            Dim copyBack As Boolean() = New Boolean() {True}
            NewLateBinding.LateCall(Target, Nothing, "", args, Nothing, Nothing, copyBack, True)
            If copyBack(0) Then
                text = CStr(Conversions.ChangeType(args(0), GetType(String)))
            End If
        End If
    End Sub


    Friend Sub WriteToLogFile(ByVal text As String)
        WriteToTarget(PageLoader.LookupMessage("") & "" & text, False)
    End Sub


    Friend Sub ShowMessage(ByVal prompt As String, Optional ByVal title As String = "", Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly)
        ShowMessageBox(prompt, title, style)
    End Sub


    Friend Function ShowMessageBox(ByVal prompt As String, Optional ByVal title As String = "", Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
        Dim result As MsgBoxResult
        If IsInteractive Then
            If title = "" Then
                title = My.Application.Info.Title
            End If
            ' Bringing this process forward can fail, so errors are ignored and the box still
            ' shows.
            Try
                AppActivate(Process.GetCurrentProcess().Id)
            Catch ex As Exception
            End Try
            Return MsgBox(prompt, style, title)
        End If
        ' Non-interactive calls return the unassigned default result, never a button choice.
        WriteToTarget(prompt, False)
        Return result
    End Function


End Module
End Namespace
