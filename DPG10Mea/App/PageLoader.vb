' Loads a base text file and, for one language value, a translated file, and links their entries
' through shared 7-character codes. The links are kept in two module-level collections,
' translations and originals, which are cleared on each import. ImportPages must run before
' LookupMessage or FormatMessage can find anything. FormatMessage first calls LookupMessage and
' then fills numbered placeholders from its arguments. ExportPages is separate: it copies the base
' file and numbers its entry lines by section, page and entry. Option Compare Text makes the =, <>
' and Like comparisons below ignore case.
Option Compare Text

Imports System.IO

Namespace App
Module PageLoader
    ''' <summary>
    ''' Maps a base text to its translated text and is filled only while the translated file is
    ''' read.
    ''' </summary>
    Private translations As New Collection
    ''' <summary>
    ''' Maps a translated text back to its base text, the reverse of translations.
    ''' </summary>
    Private originals As New Collection

    Friend Sub ImportPages(ByVal language As String)

        ' Maps each code to its base text for the length of one import, so that translated lines
        ' can be joined to base lines by code.
        Dim baseTexts As Collection = New Collection
        baseTexts.Clear()
        ' Both maps are cleared first, so an import for a different language leaves no stale pairs
        ' behind.
        translations.Clear()
        originals.Clear()

        Dim line As String
        Dim code As String
        Dim text As String
        Dim filePath As String = My.Application.Info.DirectoryPath & LiteralTable.GetText(118)
        Dim reader As StreamReader = New StreamReader(filePath)
        Try
            While Not reader.EndOfStream
                line = reader.ReadLine()
                ' Lines shorter than 7 characters are skipped, because the first seven characters
                ' hold the code.
                If line.Length >= 7 Then
                    code = line.Substring(0, 7)
                    text = Trim(line.Substring(7))
                    ' The same two replacements are applied to codes in both files, so that
                    ' matching codes compare equal.
                    code = code.Replace(LiteralTable.GetText(151), LiteralTable.GetText(154))
                    code = code.Replace(LiteralTable.GetText(157), LiteralTable.GetText(160))
                    ' And is not short-circuiting here, so both Like tests always run; a line that
                    ' fails either pattern is skipped.
                    If (code Like LiteralTable.GetText(163) And text Like LiteralTable.GetText(178)) = False Then
                        GoTo NextBaseLine
                    End If
                    ' Drops the first and last character, so a 5-character text keeps its middle
                    ' 3.
                    text = text.Substring(1, text.Length - 2)
                    If text <> "" Then
                        ' Empty texts are not stored. A repeated code raises an error, because
                        ' Collection keys must be unique.
                        baseTexts.Add(text, code)
                    End If
NextBaseLine:
                End If
            End While
        Finally
            reader.Close()
        End Try
        reader.Dispose()

        reader = Nothing

        ' Any other language leaves both maps empty, so every lookup falls through to the
        ' unknown-key branch.
        If language = LiteralTable.GetText(185) Then
            filePath = My.Application.Info.DirectoryPath & LiteralTable.GetText(200)
            reader = New StreamReader(filePath)
            Try
                While Not reader.EndOfStream
                    line = reader.ReadLine()
                    If line.Length >= 7 Then
                        code = line.Substring(0, 7)
                        text = Trim(line.Substring(7))
                        code = code.Replace(LiteralTable.GetText(151), LiteralTable.GetText(154))
                        code = code.Replace(LiteralTable.GetText(157), LiteralTable.GetText(160))
                        If (code Like LiteralTable.GetText(163) And text Like LiteralTable.GetText(178)) = False Then
                            GoTo NextTranslatedLine
                        End If
                        text = text.Substring(1, text.Length - 2)

                        ' baseTexts(code) raises an error for a code that is missing from the base
                        ' file. When a base text appears twice, the first translation wins.
                        If translations.Contains(CStr(baseTexts(code))) = False Then
                            translations.Add(text, CStr(baseTexts(code)))
                        End If
                        ' When a translated text appears twice, the first base text it was paired
                        ' with is kept.
                        If originals.Contains(text) = False Then
                            originals.Add(baseTexts(code), text)
                        End If

NextTranslatedLine:
                    End If
                End While
            Finally
                reader.Close()
            End Try
            reader.Dispose()

            reader = Nothing
        End If

        baseTexts.Clear()
    End Sub

    Friend Function FormatMessage(ByVal messageKey As String, ByVal ParamArray args() As String) As String
        messageKey = LookupMessage(messageKey)

        Dim result As String = messageKey
        ' Placeholders are a marker followed by one 1-based digit, so a digit of 2 selects
        ' args(1).
        Dim position As Integer = result.IndexOf(LiteralTable.GetText(233))
        Dim argIndex As Integer
        Do While position >= 0
            argIndex = CInt(result.Substring(position + 1, 1)) - 1
            ' Stops at the first placeholder that has no matching argument; with no arguments the
            ' upper bound is -1, so nothing is replaced.
            If argIndex > args.GetUpperBound(0) Then
                Exit Do
            End If

            ' Removes the marker and its digit, and the argument is then spliced in at the same
            ' position.
            result = result.Remove(position, 2)

            result = result.Substring(0, position) & args(argIndex) & result.Substring(position)
            ' The search restarts after the inserted argument, so markers inside an argument are
            ' never expanded.
            position = result.IndexOf(LiteralTable.GetText(233), position + args(argIndex).Length)
        Loop

        result = result.Replace(LiteralTable.GetText(236), LiteralTable.GetText(76))
        Return result
    End Function

    Friend Function LookupMessage(ByVal messageKey As String) As String
        Static lookupCache As Collection = New Collection

        Dim result As String

        ' A key that is a base text returns itself for one language value and its translation
        ' otherwise.
        If translations.Contains(messageKey) Then
            If Dialogs.Language = LiteralTable.GetText(241) Then
                result = messageKey
            Else
                result = CStr(translations(messageKey))

                ' For such values, the second Chr(1)-separated field is returned, so A, Chr(1), B
                ' yields B.
                If result.EndsWith(LiteralTable.GetText(256)) = True Then
                    Dim separators(0) As Char
                    separators(0) = Chr(1)
                    Dim parts() As String = result.Split(separators)
                    result = parts(1)

                End If
            End If

        ElseIf originals.Contains(messageKey) Then
            ' A key that is a translated text returns itself for the translated language and its
            ' base text otherwise.
            If Dialogs.Language = LiteralTable.GetText(185) Then
                result = messageKey
            Else
                result = CStr(originals(messageKey))

                If result.EndsWith(LiteralTable.GetText(256)) = True Then
                    Dim originalSeparators(0) As Char
                    originalSeparators(0) = Chr(1)
                    Dim originalParts() As String = result.Split(originalSeparators)
                    result = originalParts(1)

                End If
            End If

        Else
            ' A key found in neither map comes back wrapped on both sides with the same literal.
            result = LiteralTable.GetText(259) & messageKey & LiteralTable.GetText(259)

        End If

        result = result.Replace(LiteralTable.GetText(236), LiteralTable.GetText(76))
        LookupMessage = result

    End Function

    ''' <summary>
    ''' Writes a copy of the base file in which every entry line gets a fresh number in place of its
    ''' first seven characters; all other lines are written unchanged.
    ''' </summary>
    Friend Sub ExportPages()
        Dim reader As StreamReader = New StreamReader(My.Application.Info.DirectoryPath & LiteralTable.GetText(118))
        Dim writer As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & LiteralTable.GetText(262), False)

        Dim pageNumber As Integer
        Dim line As String
        Dim isEntry As Boolean
        Dim sectionIndex As Integer
        Dim pageIndex As Integer
        Dim entryIndex As Integer
        While Not reader.EndOfStream
            isEntry = False
            line = reader.ReadLine()

            ' A section line advances the section count and restarts the page and entry counts.
            If line.StartsWith(LiteralTable.GetText(299)) Then
                sectionIndex = sectionIndex + 1
                pageIndex = 0
                entryIndex = 0
            ElseIf line.StartsWith(LiteralTable.GetText(302)) Then
                pageIndex = pageIndex + 1
                entryIndex = 0

            ElseIf line.StartsWith(LiteralTable.GetText(151)) Then
                isEntry = True
                line = line.Substring(7)

            End If

            If isEntry = True Then
                entryIndex = entryIndex + 1
                ' For example, section 2, page 3 and the fourth entry give 2000 + 300 + 4 = 2304.
                ' The numbers stay unique only while a page has fewer than 100 entries and a
                ' section has fewer than 10 pages.
                pageNumber = CInt(sectionIndex * 1000 + pageIndex * 100 + CDbl(Format(entryIndex, LiteralTable.GetText(305))))
                line = LiteralTable.GetText(151) & CStr(pageNumber) & LiteralTable.GetText(312) & line
            End If
            writer.WriteLine(line)
        End While
        reader.Close()
        reader.Dispose()
        ' Flushed before closing, so buffered lines reach the output file.
        writer.Flush()

        writer.Close()
        writer.Dispose()

    End Sub

    ''' <summary>
    ''' Has an empty body, so calling it does nothing.
    ''' </summary>
    Friend Sub Startup()

    End Sub

    Friend Sub Shutdown()

    End Sub
End Module
End Namespace
