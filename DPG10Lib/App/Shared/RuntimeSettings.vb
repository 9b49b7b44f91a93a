Option Compare Text
Option Explicit On

Imports System.IO.Ports
Imports DPG10Mea

Namespace App.Shared
Friend Module RuntimeSettings

    Friend ScriptTarget As Object
    Friend IsInteractive As Boolean

    Friend ApiRoot As DPG10Mea.Root
    Friend WindowHandle As IntPtr

    ''' <summary>
    ''' The value is copied when the module starts, so DefaultDelay stays at 2500 even if ShortDelay
    ''' is changed later.
    ''' </summary>
    Friend ShortDelay As Integer = 2500
    Friend MediumDelay As Integer = 6000
    Friend LongDelay As Integer = 40000
    Friend DefaultDelay As Integer = ShortDelay
    Friend PollInterval As Integer = 1000
    Friend ResponseTimeout As Integer = 6000

    Friend Texts As New TextProvider

    ''' <summary>
    ''' Collection of items waiting to be processed.
    ''' </summary>
    ''' <remarks></remarks>
    Friend PendingItems As Collection = New Collection

    ''' <summary>
    ''' Reads a text and replaces its numbered placeholders with the given arguments.
    ''' </summary>
    ''' <param name="TextKey">Key of the text</param>
    ''' <param name="Arguments">Values for the placeholders, the first one being number 1</param>
    ''' <remarks></remarks>
    Friend Function FormatText(ByVal TextKey As String, ByVal ParamArray Arguments() As String) As String

        Dim Index As Integer, ArgumentIndex As Integer
        Dim Result As String

        Result = GetText(TextKey)

        ' Each pass searches from the start of the text, so placeholders are filled one at a time
        ' in the order they appear.
        Index = Result.IndexOf(ResourceStrings.ReadResourceString(513))
        While Index >= 0

            ' Only the single character after the marker is read as the placeholder number, so
            ' placeholders 1 to 9 can be addressed. For example, number 2 maps to Arguments(1).
            ArgumentIndex = CInt(Result.Substring(Index + 1, 1)) - 1
            ' If a placeholder has no matching argument, it and all later placeholders stay in the
            ' text. With no arguments the upper bound is -1, so the first placeholder stops the
            ' loop.
            If ArgumentIndex > Arguments.GetUpperBound(0) Then
                Exit While
            End If

            ' Removes the marker and its digit before the argument is inserted at the same
            ' position.
            Result = Result.Remove(Index, 2)
            Result = Result.Substring(0, Index) & Arguments(ArgumentIndex) & Result.Substring(Index)

            Index = Result.IndexOf(ResourceStrings.ReadResourceString(513))
        End While

        Result = Result.Replace(ResourceStrings.ReadResourceString(516), ResourceStrings.ReadResourceString(521))
        Return Result

    End Function

    Friend Function GetText(ByVal TextKey As String) As String

        Dim Result As String = Nothing
        ApiRoot.GetInternalValue(7, Result, TextKey)
        Return Result

    End Function

    Friend Sub NoOperation(ByVal Message As String)

    End Sub

    Friend Sub SendToTarget(ByVal Message As String, Optional ByVal Suppress As Boolean = False)

        Message = Message.Replace(ResourceStrings.ReadResourceString(526), ResourceStrings.ReadResourceString(521))

        ' Without a script target the message is dropped. CallByName binds late, so the target
        ' only needs a method with the expected name.
        If ScriptTarget IsNot Nothing Then
            CallByName(ScriptTarget, ResourceStrings.ReadResourceString(535), CallType.Method, Message)
        End If

    End Sub

    Friend Function TryGetCurrentBorders(ByRef MaxCurrent As Integer, ByRef MinCurrent As Single) As Boolean

        Dim Applied As Boolean

        ' An empty device model returns False without a message, and MaxCurrent and MinCurrent are
        ' left unchanged.
        If AppGlobals.DeviceModel <> "" Then

            ' The first character of the device model selects the borders. Any other character shows
            ' a message and returns False, and MaxCurrent and MinCurrent are left unchanged.
            Select Case AppGlobals.DeviceModel.Chars(0)
                Case "1"c
                    MinCurrent = 1.0F
                    MaxCurrent = 1000
                    Applied = True
                Case "2"c
                    MinCurrent = 1.0F
                    MaxCurrent = 1500
                    Applied = True
                Case "3"c
                    MinCurrent = 0.1F
                    MaxCurrent = 100
                    Applied = True
                Case Else
                    SystemHelpers.ShowMessage(GetText(ResourceStrings.ReadResourceString(736)) & ResourceStrings.ReadResourceString(365) & AppGlobals.DeviceModel, "", MsgBoxStyle.OkOnly)
            End Select

        End If

        Return Applied

    End Function

    Public Sub Initialize()

        ' An existing connection is kept. The port is reconfigured on every call.
        If AppGlobals.Connection Is Nothing Then
            AppGlobals.Connection = New SerialPort
        End If

        SerialLink.ConfigurePort()

    End Sub

End Module
End Namespace
