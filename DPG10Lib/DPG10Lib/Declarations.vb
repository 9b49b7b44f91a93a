' Shared declarations. Measurement is a plain data holder whose row indexes, multipliers and
' Collections of values are filled and read elsewhere. AppGlobals keeps process-wide state (device
' model, settings path, serial port, mode, busy flag, progress bar) and derives Range from the
' first character of DeviceModel whenever SetDeviceModel runs. ResourceStrings loads and decodes
' one embedded resource on first use, then returns strings from it by byte offset; both AppGlobals
' and SystemHelpers use these strings in their comparisons. Option Compare Text makes those
' comparisons and Like matches ignore case.
Option Compare Text
Option Explicit On
Imports System
Imports System.Text
Imports System.IO

Namespace DPG10Lib


''' <summary>
''' Every Collection is created with each instance, so it starts empty rather than Nothing. The row
''' fields are Friend and visible only within this assembly, while the value series and multipliers
''' are public.
''' </summary>
Public Class Measurement
    Friend IncrementRowL As Integer
    Friend IncrementRowLSUdt As Integer
    Friend IncrementRowPsi As Integer
    Friend IncrementRowCo As Integer
    Friend SecondaryRowL As Integer
    Friend SecondaryRowLSUdt As Integer

    Public I_inc_Values As New Collection
    Public LI_inc_Values As New Collection
    Public SUdt_inc_Values As New Collection
    Public LSUdt_inc_Values As New Collection

    Public I_sec_Values As New Collection
    Public LI_sec_Values As New Collection
    Public SUdt_sec_Values As New Collection
    Public LSUdt_sec_Values As New Collection

    Public I_Psi_Values As New Collection
    Public PsiI_Values As New Collection
    Public I_Co_Values As New Collection
    Public CoI_Values As New Collection
    Public Multiplier_L As Integer
    Public Multiplier_LSUdt As Integer
    Public Multiplier_Psi As Integer
    Public Multiplier_Co As Integer
    Public UsedPulseDuration As Integer
    Public Resistance As Single

    Friend Row3Ph As Integer
    Friend Row3PhAngle As Integer

    Public I3Ph_m_Values As New Collection
    Public LI3Ph_m_Values As New Collection
    Public I3Ph_a_Values As New Collection
    Public LI3Ph_a_Values As New Collection
    Public Multiplier_L3Ph As Integer
End Class

End Namespace

Namespace App.Shared
Module AppGlobals
    Friend DeviceModel As String
    Friend SettingsPath As String
    Friend Connection As System.IO.Ports.SerialPort
    Friend ModeSetting As String

    ''' <summary>
    ''' In every model that ApplyScaleRange sets, the six thresholds never decrease from Minimum to
    ''' MaxLimit. A fresh ScaleRange, like Range before the first SetDeviceModel, has all six at
    ''' zero.
    ''' </summary>
    Friend Structure ScaleRange
        Friend Minimum As Single
        Friend LowLimit As Single
        Friend MidLimit As Single
        Friend HighLimit As Single
        Friend UpperLimit As Single
        Friend MaxLimit As Single
    End Structure
    Friend Range As ScaleRange
    Friend IsBusy As Boolean
    Friend ProgressGauge As Windows.Forms.ProgressBar

    ''' <summary>
    ''' DeviceModel must be non-empty, because Chars(0) is read directly.
    ''' </summary>
    Friend Function IsPortSettingOff() As Boolean
        ' The Char is widened to a String before comparing, so this is True only when the resource
        ' text is that single character, ignoring case. IsDebugOff and IsLoggingOff work the same
        ' way with other offsets.
        Return DeviceModel.Chars(0) = ResourceStrings.ReadResourceString(327)
    End Function

    Friend Function IsDebugOff() As Boolean
        Return DeviceModel.Chars(0) = ResourceStrings.ReadResourceString(333)
    End Function

    Friend Function IsLoggingOff() As Boolean
        Return DeviceModel.Chars(0) = ResourceStrings.ReadResourceString(336)
    End Function

    ''' <summary>
    ''' Only the first character of DeviceModel picks the model. '1' and '2' share every limit
    ''' except MaxLimit (999 vs 1500). '3' uses limits one tenth as large. Any other character
    ''' sets every limit to zero. An empty DeviceModel leaves targetRange as it was.
    ''' </summary>
    Friend Sub ApplyScaleRange(ByRef targetRange As ScaleRange)
        If DeviceModel = "" Then
            Exit Sub
        End If
        ' Example: DeviceModel "2A" selects the second case, giving Minimum 1 and MaxLimit 1500,
        ' while "a2" falls to Case Else and zeroes every limit.
        Select Case DeviceModel.Chars(0)
            Case "1"c
                With targetRange
                    .Minimum = 1.0!
                    .LowLimit = 9.0!
                    .MidLimit = 10.0!
                    .HighLimit = 99.0!
                    .UpperLimit = 100.0!
                    .MaxLimit = 999.0!
                End With
            Case "2"c
                With targetRange
                    .Minimum = 1.0!
                    .LowLimit = 9.0!
                    .MidLimit = 10.0!
                    .HighLimit = 99.0!
                    .UpperLimit = 100.0!
                    .MaxLimit = 1500.0!
                End With
            Case "3"c
                With targetRange
                    .Minimum = 0.1!
                    .LowLimit = 0.9!
                    .MidLimit = 1.0!
                    .HighLimit = 9.9!
                    .UpperLimit = 10.0!
                    .MaxLimit = 99.9!
                End With
            Case Else
                With targetRange
                    .Minimum = 0
                    .LowLimit = 0
                    .MidLimit = 0
                    .HighLimit = 0
                    .UpperLimit = 0
                    .MaxLimit = 0
                End With
        End Select
    End Sub

    ''' <summary>
    ''' Range is recomputed on every change, so it always follows the latest device model except
    ''' when the new name is empty.
    ''' </summary>
    Friend Sub SetDeviceModel(ByVal newDeviceModel As String)
        DeviceModel = newDeviceModel
        ApplyScaleRange(Range)
    End Sub

    ''' <summary>
    ''' Scans PendingItems from index 1 upward and stops at the first item matching the Like pattern
    ''' at offset 339. The result defaults to False, so with no match or no items, matchedItem is
    ''' left unchanged.
    ''' </summary>
    Friend Function FindMatchingLine(Optional ByRef matchedItem As String = "") As Boolean
        Dim index As Integer
        For index = 1 To RuntimeSettings.PendingItems.Count
            If RuntimeSettings.PendingItems(index) Like ResourceStrings.ReadResourceString(339) Then
                FindMatchingLine = True
                Exit For
            End If
        Next index

        ' Exit For keeps index on the matching item; after a full scan without a match, index
        ' would be Count + 1, which this guard never reads.
        If FindMatchingLine Then
            matchedItem = CStr(RuntimeSettings.PendingItems(index))
        End If
    End Function

    Friend Function HasSpecialPrefix() As Boolean
        ' Uses the same resource offset as IsModeOff, so the text checked against ModeSetting
        ' there is the one looked up in PendingItems here.
        Return RuntimeSettings.PendingItems.Contains(ResourceStrings.ReadResourceString(348))
    End Function
End Module
End Namespace


Namespace App.Shared
Friend Class ResourceStrings
    Friend Shared ReadOnly ResourceBytes As Byte()

    ''' <summary>
    ''' The shared constructor runs once, before the first access to the class, so ResourceBytes is
    ''' filled before any ReadResourceString call. The resource name is kept Base64-encoded and is
    ''' turned back into text with UTF-8 before the manifest resource is opened.
    ''' </summary>
    Shared Sub New()
        If ResourceBytes Is Nothing Then
            Dim resourceName As String = "RFBHMTBMaWIk"
            Dim nameBytes As Byte() = System.Convert.FromBase64String(resourceName)
            resourceName = System.Text.Encoding.UTF8.GetString(nameBytes, 0, nameBytes.Length)
            Dim resourceStream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            ResourceBytes = ResourceDecoder.Decode(97L, resourceStream)
        End If
    End Sub

    ''' <summary>
    ''' The offset points at a length prefix. If the top bit is clear, the length is one byte from 0
    ''' to 127; top bits 10 give a 14-bit length over two bytes; top bits 11 give a 30-bit length
    ''' over four bytes. Example: bytes 0x81 0x02 give (1 &lt;&lt; 8) Or 2 = 258. The length counts
    ''' bytes of UTF-16, so that is 129 characters.
    ''' </summary>
    Friend Shared Function ReadResourceString(ByVal offset As Integer) As String
        Dim length As Integer = 0
        If (ResourceBytes(offset) And 128) = 0 Then
            length = ResourceBytes(offset)
            offset += 1
        ElseIf (ResourceBytes(offset) And 64) = 0 Then
            ' And -129 clears bit 7, the form marker, and keeps the remaining high bits; the
            ' four-byte form uses -193 to clear bits 7 and 6.
            length = (ResourceBytes(offset) And -129) << 8
            length = length Or ResourceBytes(offset + 1)
            offset += 2
        Else
            length = (ResourceBytes(offset) And -193) << 24
            length = length Or (CInt(ResourceBytes(offset + 1)) << 16)
            length = length Or (CInt(ResourceBytes(offset + 2)) << 8)
            length = length Or ResourceBytes(offset + 3)
            offset += 4
        End If
        If length < 1 Then
            Return String.Empty
        End If
        Dim text As String = System.Text.Encoding.Unicode.GetString(ResourceBytes, offset, length)
        ' Interning makes repeated reads of the same offset return one shared string instance.
        Return String.Intern(text)
    End Function
End Class
End Namespace

Namespace DPG10Lib
Public Class InfoDelegator
    ''' <summary>
    ''' Any Sub taking a single Object parameter can be wrapped in this delegate; InfoDelegator has
    ''' no other members and only serves as its container.
    ''' </summary>
    Public Delegate Sub InfoDelegate(ByVal pParam As Object)
End Class
End Namespace
