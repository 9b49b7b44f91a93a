' Keeps error and warning messages in memory in the order they are added, each made of a leading
' text, a timestamp, a separator and the message. SaveMessages writes them to a text file, one per
' line, and encodes control characters as hexadecimal codes between two markers. LoadMessages
' reads such a file back, picks a new leading text from each line's original one, and decodes the
' codes. ReadNextMessage then returns the loaded entries one by one through the shared LineIndex
' cursor, so LoadMessages must run first.
Option Compare Text
Option Explicit On

Imports System.IO

Namespace App.Shared
Friend Module MessageLog

    ''' <summary>
    ''' Cursor into LoggedMessages that ReadNextMessage uses; Collection indices start at 1.
    ''' </summary>
    Private LineIndex As Integer

    Friend LoggingEnabled As Boolean = True
    Friend VerboseOutput As Boolean = False

    ''' <summary>
    ''' Collection containing all logged messages.
    ''' </summary>
    ''' <remarks></remarks>
    Private LoggedMessages As Collection = New Collection

    Private Function GetTimeStamp() As String

        ' Parts are not zero-padded: at 9:05:07.042 the result is 9, 5, 7 and 42 joined by
        ' separators, so its length varies.
        Return CStr(Now.Hour) & ResourceStrings.ReadResourceString(365) & CStr(Now.Minute) & ResourceStrings.ReadResourceString(365) & CStr(Now.Second) & ResourceStrings.ReadResourceString(368) & CStr(Now.Millisecond)

    End Function

    Friend Sub AddError(ByVal Message As String)

        LoggedMessages.Add(ResourceStrings.ReadResourceString(371) & GetTimeStamp() & ResourceStrings.ReadResourceString(384) & Message)

    End Sub

    Friend Sub AddWarning(ByVal Message As String)

        ' Same layout as AddError with a different leading text, which lets LoadMessages tell
        ' warnings from errors.
        LoggedMessages.Add(ResourceStrings.ReadResourceString(387) & GetTimeStamp() & ResourceStrings.ReadResourceString(384) & Message)

    End Sub

    Friend Sub SaveMessages(ByVal DataFileName As String)

        LineIndex = 0

        Dim TempChr As Char
        Dim Prefix As String, StrTemp As String
        Dim J As Integer
        Dim I As Integer = 0
        Dim Parts() As String

        ' False overwrites an existing file instead of appending to it.
        Dim TextFileWriter As StreamWriter = New StreamWriter(DataFileName, False)

        Dim LStr As String

        For Each LStr In LoggedMessages
            ' The text before the first '>' is written as the line header, followed by the message.
            Parts = LStr.Split(New Char() {">"c}, 2)
            ' Only the first '>' splits the entry, so later '>' characters stay in the message;
            ' Parts(1) exists only if the entry holds a '>'.
            Prefix = Parts(0)
            LStr = Parts(1)
            StrTemp = ""
            For J = 0 To Len(LStr) - 1
                TempChr = LStr.Chars(J)
                ' Characters below 32 would break the one-line-per-entry layout; a line feed (10)
                ' becomes the hex code A between the two markers.
                If Asc(TempChr) < 32 Then

                    'Control characters are written as their hexadecimal code
                    StrTemp = StrTemp & ResourceStrings.ReadResourceString(400) & Hex(Asc(LStr.Chars(J))) & ResourceStrings.ReadResourceString(403)

                Else

                    StrTemp = StrTemp & TempChr

                End If
            Next J

            TextFileWriter.WriteLine(Prefix & ResourceStrings.ReadResourceString(365) & StrTemp)

            I = I + 1

        Next LStr

        TextFileWriter.Flush()
        TextFileWriter.Close()
        MsgBox(ResourceStrings.ReadResourceString(406) & DataFileName & ResourceStrings.ReadResourceString(465), MsgBoxStyle.OkOnly)

    End Sub

    Friend Sub LoadMessages(ByVal DataFileName As String)
        ' Earlier entries are dropped even if the file later proves unreadable.
        LoggedMessages.Clear()

        Dim TempChr As Char
        Dim Position As Integer

        Dim Reader As StreamReader = New StreamReader(DataFileName)

        Try
            While Not Reader.EndOfStream

                Dim TotalCommand As String
                Dim Str As String = Reader.ReadLine

                If Str.StartsWith(ResourceStrings.ReadResourceString(371)) Then
                    TotalCommand = ResourceStrings.ReadResourceString(468)
                ElseIf Str.StartsWith(ResourceStrings.ReadResourceString(387)) Then
                    TotalCommand = ResourceStrings.ReadResourceString(471)
                Else
                    ' An unrecognised line stops the load; entries read before it stay in the
                    ' collection, and LineIndex is not set to 1 on this path.
                    MsgBox(ResourceStrings.ReadResourceString(474) & Str & ResourceStrings.ReadResourceString(465), MsgBoxStyle.OkOnly)
                    Reader.Close()
                    Return
                End If

                ' Everything up to the first separator is discarded, so only the encoded message
                ' is decoded.
                Position = InStr(Str, ResourceStrings.ReadResourceString(365))
                Str = Str.Substring(Position + 1)

                Position = 0
                While Position < Len(Str)

                    TempChr = Str.Chars(Position)
                    If TempChr = ResourceStrings.ReadResourceString(400) Then

                        ' The hex digits up to the closing character are read, then the marker, the
                        ' digits and the closing character are skipped.
                        Dim Closing As Integer = Str.IndexOf(ResourceStrings.ReadResourceString(403), Position + 1)
                        ' The hex digits run from after the marker to the next closing character,
                        ' so the marker, A and the closing character decode to Chr(10).
                        TotalCommand = TotalCommand & Chr(Convert.ToInt32(Str.Substring(Position + 1, Closing - Position - 1), 16))
                        Position = Closing + 1

                    Else

                        TotalCommand = TotalCommand & TempChr
                        Position = Position + 1

                    End If

                End While

                LoggedMessages.Add(TotalCommand)

            End While
        Finally
            Reader.Close()
        End Try
        ' Set only after a full read, so the first ReadNextMessage call returns the first entry.
        LineIndex = 1

    End Sub

    Friend Function ReadNextMessage() As String
        ' Returns entries in load order and advances the shared cursor after each read.
        Dim Temp As String = CStr(LoggedMessages.Item(LineIndex))
        LineIndex += 1
        Return Temp
    End Function

End Module
End Namespace
