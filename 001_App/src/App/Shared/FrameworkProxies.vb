Imports System.IO.Ports
Imports Microsoft.VisualBasic.ApplicationServices

Namespace App.Shared
' Each module below stands for one framework or project member, under the name its callers use.

''' <summary>Sets ProgressBar.Value.</summary>
Friend Module Holder014
    Friend Sub Run(ByVal gauge As ProgressBar, ByVal value As Integer)
        gauge.Value = value
    End Sub
End Module

''' <summary>InputBox.</summary>
Friend Module Holder019
    Friend Function Invoke(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal xPos As Integer, ByVal yPos As Integer) As String
        Return InputBox(prompt, title, defaultResponse, xPos, yPos)
    End Function
End Module

''' <summary>DPG10Mea.Root.ClearFuerMessung.</summary>
Friend Module Holder022
    Friend Sub Run(ByVal root As DPG10Mea.Root)
        root.ClearFuerMessung()
    End Sub
End Module

''' <summary>Collection.Item.</summary>
Friend Module Holder023
    Friend Function Run(ByVal items As Collection, ByVal index As Integer) As Object
        Return items(index)
    End Function
End Module

''' <summary>Left.</summary>
Friend Module Holder026
    Friend Function Invoke(ByVal text As String, ByVal length As Integer) As String
        Return Left(text, length)
    End Function
End Module

''' <summary>String.Concat of three parts.</summary>
Friend Module Holder035
    Friend Function Invoke(ByVal first As String, ByVal second As String, ByVal third As String) As String
        Return String.Concat(first, second, third)
    End Function
End Module

''' <summary>Form.ActiveForm, the window handed to the send routines.</summary>
Friend Module Holder036
    Friend ReadOnly Property Window As Form
        Get
            Return Form.ActiveForm
        End Get
    End Property
End Module

''' <summary>Array.GetLength.</summary>
Friend Module Holder045
    Friend Function Run(ByVal values As Array, ByVal dimension As Integer) As Integer
        Return values.GetLength(dimension)
    End Function
End Module

''' <summary>String.Concat of two parts.</summary>
Friend Module Holder052
    Friend Function Invoke(ByVal first As String, ByVal second As String) As String
        Return String.Concat(first, second)
    End Function
End Module

''' <summary>My.Application.Info.</summary>
Friend Module Holder062
    Friend Function Run(ByVal application As ApplicationBase) As AssemblyInfo
        Return application.Info
    End Function
End Module

''' <summary>Sets ProgressBar.Visible.</summary>
Friend Module Holder065
    Friend Sub Run(ByVal gauge As ProgressBar, ByVal visible As Boolean)
        gauge.Visible = visible
    End Sub
End Module

''' <summary>String.Contains.</summary>
Friend Module Holder073
    Friend Function Run(ByVal text As String, ByVal value As String) As Boolean
        Return text.Contains(value)
    End Function
End Module

''' <summary>The omitted optional argument.</summary>
Friend Module Holder083
    Friend ReadOnly State As Object = Nothing
End Module

''' <summary>CLng.</summary>
Friend Module Holder086
    Friend Function Invoke(ByVal value As Object) As Long
        Return CLng(value)
    End Function
End Module

''' <summary>Space, the receive buffer of the expected length.</summary>
Friend Module Holder088
    Friend Function Invoke(ByVal length As Integer) As String
        Return Space(length)
    End Function
End Module

''' <summary>Sets ProgressBar.Minimum.</summary>
Friend Module Holder095
    Friend Sub Run(ByVal gauge As ProgressBar, ByVal value As Integer)
        gauge.Minimum = value
    End Sub
End Module

''' <summary>CStr of a number.</summary>
Friend Module Holder096
    Friend Function Invoke(ByVal value As Integer) As String
        Return CStr(value)
    End Function
End Module

''' <summary>IIf.</summary>
Friend Module Holder117
    Friend Function Invoke(ByVal expression As Boolean, ByVal truePart As Object, ByVal falsePart As Object) As Object
        Return IIf(expression, truePart, falsePart)
    End Function
End Module

''' <summary>Collection.Count.</summary>
Friend Module Holder119
    Friend Function Run(ByVal items As Collection) As Integer
        Return items.Count
    End Function
End Module

''' <summary>Collection.Add.</summary>
Friend Module Holder129
    Friend Sub Run(ByVal items As Collection, ByVal item As Object, ByVal key As String, ByVal before As Object, ByVal after As Object)
        items.Add(item, key, before, after)
    End Sub
End Module

''' <summary>String.Compare; 0 means equal.</summary>
Friend Module Holder130
    Friend Function Invoke(ByVal first As String, ByVal second As String, ByVal ignoreCase As Boolean) As Integer
        Return String.Compare(first, second, ignoreCase)
    End Function
End Module

''' <summary>Process.GetCurrentProcess.</summary>
Friend Module Holder138
    Friend Function Invoke() As Process
        Return Process.GetCurrentProcess()
    End Function
End Module

''' <summary>Sets ProgressBar.Maximum.</summary>
Friend Module Holder143
    Friend Sub Run(ByVal gauge As ProgressBar, ByVal value As Integer)
        gauge.Maximum = value
    End Sub
End Module

''' <summary>AssemblyInfo.Title.</summary>
Friend Module Holder144
    Friend Function Run(ByVal info As AssemblyInfo) As String
        Return info.Title
    End Function
End Module

''' <summary>AppActivate.</summary>
Friend Module Holder145
    Friend Sub Invoke(ByVal processId As Integer)
        AppActivate(processId)
    End Sub
End Module

''' <summary>Mid.</summary>
Friend Module TextSlicer
    Friend Function Invoke(ByVal text As String, ByVal start As Integer, ByVal length As Integer) As String
        Return Mid(text, start, length)
    End Function
End Module

''' <summary>Math.Round to the given decimals.</summary>
Friend Module RowValueConverter
    Friend Function Invoke(ByVal value As Double, ByVal decimals As Integer) As Double
        Return Math.Round(value, decimals)
    End Function
End Module

''' <summary>Format.</summary>
Friend Module ValueFormatter
    Friend Function Invoke(ByVal value As Object, ByVal style As String) As String
        Return Format(value, style)
    End Function
End Module

''' <summary>CSng of a text.</summary>
Friend Module SingleParser
    Friend Function Invoke(ByVal text As String) As Single
        Return CSng(text)
    End Function
End Module

''' <summary>CStr of a Single.</summary>
Friend Module SingleFormatter
    Friend Function Invoke(ByVal value As Single) As String
        Return CStr(value)
    End Function
End Module

''' <summary>IsNumeric.</summary>
Friend Module NumericCheck
    Friend Function Invoke(ByVal text As String) As Boolean
        Return IsNumeric(text)
    End Function
End Module

''' <summary>MsgBox.</summary>
Friend Module MessagePrompt
    Friend Function Invoke(ByVal prompt As String, ByVal style As MsgBoxStyle, ByVal title As String) As MsgBoxResult
        Return MsgBox(prompt, style, title)
    End Function
End Module

''' <summary>A string array with the given number of slots.</summary>
Friend Module StringArrayFactory
    Friend Function Create(ByVal length As Integer) As String()
        Return New String(length - 1) {}
    End Function
End Module

''' <summary>Thread.Sleep.</summary>
Friend Module ThreadSleeper
    Friend Sub Invoke(ByVal milliseconds As Integer)
        Threading.Thread.Sleep(milliseconds)
    End Sub
End Module

''' <summary>Application.DoEvents.</summary>
Friend Module BetaInstanceHolder
    Friend Sub Invoke()
        Application.DoEvents()
    End Sub
End Module

''' <summary>Reads ProgressBar.Maximum.</summary>
Friend Module GaugeMaximumReader
    Friend Function Run(ByVal gauge As ProgressBar) As Integer
        Return gauge.Maximum
    End Function
End Module

''' <summary>AssemblyInfo.Version as text.</summary>
Friend Module InfoProxy
    Friend Function Run(ByVal info As AssemblyInfo) As String
        Return info.Version.ToString()
    End Function
End Module

''' <summary>Process.Id.</summary>
Friend Module ValueProxy
    Friend Function Run(ByVal target As Process) As Integer
        Return target.Id
    End Function
End Module

''' <summary>SerialPort.DiscardInBuffer.</summary>
Friend Module PortInputClearer
    Friend Sub Run(ByVal port As SerialPort)
        port.DiscardInBuffer()
    End Sub
End Module

''' <summary>SerialPort.DiscardOutBuffer.</summary>
Friend Module PortOutputClearer
    Friend Sub Run(ByVal port As SerialPort)
        port.DiscardOutBuffer()
    End Sub
End Module

''' <summary>Flushes SerialPort.BaseStream.</summary>
Friend Module PortStateUpdater
    Friend Sub Run(ByVal port As SerialPort)
        port.BaseStream.Flush()
    End Sub
End Module

''' <summary>DPG10Mea.Root.GetInternalValue, with the value handed back as an Integer.</summary>
Friend Module PulseDurationUpdater
    Friend Function Run(ByVal root As DPG10Mea.Root, ByVal number As Integer, ByRef value As Integer, ByVal parameter As Object) As Boolean
        Return root.GetInternalValue(number, value, parameter)
    End Function
End Module

End Namespace
