' Small shared helpers: mode checks that compare AppGlobals.ModeSetting with strings read from
' ResourceStrings, one TextProvider created with the module, version text, a DBNull test, number
' validators, and a message box that forwards its text when not interactive. Option Compare Text
' makes the = comparisons here ignore case.
Option Compare Text
Namespace App.Shared
Module SystemHelpers
    ''' <summary>
    ''' Created once, when the module is first used; GetState returns this same instance on every
    ''' call.
    ''' </summary>
    Private currentState As New TextProvider


    Friend Function IsModeOff() As Boolean

        ' IsModeOn differs only in the resource offset, so both return False when ModeSetting
        ' matches neither string.
        Return AppGlobals.ModeSetting = ResourceStrings.ReadResourceString(348)

    End Function

    Friend Function IsModeOn() As Boolean

        Return AppGlobals.ModeSetting = ResourceStrings.ReadResourceString(355)

    End Function


    Friend Function GetState() As TextProvider
        Return currentState
    End Function
    Friend Function GetAppVersion() As String

        Return My.Application.Info.Version.ToString() & ResourceStrings.ReadResourceString(362)

    End Function


    Friend Function IsDbNull(ByVal value As Object) As Boolean
        Return value Is DBNull.Value
    End Function

    Friend Function TryParseInt(ByVal text As String, Optional ByVal allowZero As Boolean = True) As Boolean
        Dim result As Boolean
        Dim parsedValue As Integer
        result = Integer.TryParse(text, parsedValue)
        If result Then
            ' This only validates; the parsed number is discarded. With allowZero True, "0" passes
            ' and "-5" fails; with False, "0" fails too. Text that Integer.TryParse rejects, such
            ' as "" or "1.5", returns False. TryParseSingle applies the same rule to Single
            ' values.
            result = CBool(IIf(allowZero, parsedValue >= 0, parsedValue > 0))
        End If
        Return result
    End Function

    Friend Function TryParseSingle(ByVal text As String, Optional ByVal allowZero As Boolean = True) As Boolean
        Dim result As Boolean
        Dim parsedValue As Single
        result = Single.TryParse(text, parsedValue)
        If result Then
            result = CBool(IIf(allowZero, parsedValue >= 0.0!, parsedValue > 0.0!))
        End If
        Return result
    End Function

    ''' <summary>
    ''' When not interactive, the message is forwarded instead of shown, and Cancel is returned.
    ''' Callers must not treat that as a user answer.
    ''' </summary>
    Friend Function ShowMessage(ByVal message As String, Optional ByVal title As String = "", Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
        If RuntimeSettings.IsInteractive Then
            If title = "" Then
                title = My.Application.Info.Title
            End If
            Try
                ' Brings this process's window forward before the box opens; any failure is
                ' ignored so that the message is still shown.
                AppActivate(Process.GetCurrentProcess().Id)
            Catch ex As Exception
            End Try

            Return MsgBox(message, style, title)
        Else
            RuntimeSettings.SendToTarget(message, False)
            Return MsgBoxResult.Cancel
        End If
    End Function

End Module
End Namespace
