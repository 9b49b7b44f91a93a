Namespace App.Shared
' Routines whose content the files do not hold: what they send the device, what they read back
' and which keys they look for cannot be derived from their callers. They keep their callers'
' signatures and are not reconstructed.

Partial Module MeasurementRunner

    ''' <summary>
    ''' Each routine below throws NotSupportedException on every call, with its own name followed by
    ''' this text as the message.
    ''' </summary>
    Private Const NotReconstructed As String = " is not reconstructed: the device exchange it makes is not in the sources."

    ''' <summary>
    ''' Root.CheckCurrent calls this when AppGlobals.DeviceModel is empty, as the Root constructor
    ''' leaves it. GetInternalValue case 2 calls it when pParam2 is True, and there the throw skips
    ''' the assignment of the device model to pValue.
    ''' </summary>
    Friend Function CheckLog(ByVal quiet As Boolean) As Boolean
        Throw New NotSupportedException(NameOf(CheckLog) & NotReconstructed)
    End Function

    Private Function RunMeasurement(ByRef counter As Integer, ByVal quiet As Boolean, ByRef aborted As Boolean) As Boolean
        Throw New NotSupportedException(NameOf(RunMeasurement) & NotReconstructed)
    End Function

    Private Function InitializeSequence(ByVal useDefault As Boolean) As Boolean
        Throw New NotSupportedException(NameOf(InitializeSequence) & NotReconstructed)
    End Function

    ''' <summary>
    ''' The throw comes before any ByRef argument is assigned, so the caller's row variables keep
    ''' their values.
    ''' </summary>
    Private Function ReadIncrementRows(ByRef rowL As Integer, ByRef rowLSUdt As Integer, ByRef rowPsi As Integer, ByRef rowCo As Integer, ByRef secondaryRowL As Integer, ByRef secondaryRowLSUdt As Integer, ByVal readAll As Boolean) As Boolean
        Throw New NotSupportedException(NameOf(ReadIncrementRows) & NotReconstructed)
    End Function

    Private Function ReadThreePhaseRows(ByRef row3Ph As Integer, ByRef row3PhAngle As Integer, ByVal phaseCount As Integer, ByVal phaseAngle As Single) As Boolean
        Throw New NotSupportedException(NameOf(ReadThreePhaseRows) & NotReconstructed)
    End Function

End Module

Partial Module RuntimeSettings

    Private Const NotReconstructed As String = " is not reconstructed: the entries and keys it reads are not in the sources."

    ''' <summary>
    ''' Root.Init calls this before it sets its initialized flag, so the throw leaves the flag False
    ''' and every later Init call throws again. CheckResources is never reached from Init.
    ''' </summary>
    Friend Sub FillCollection(ByVal items As Collection, ByVal clear As Boolean)
        Throw New NotSupportedException(NameOf(FillCollection) & NotReconstructed)
    End Sub

    Friend Function CheckResources() As Boolean
        Throw New NotSupportedException(NameOf(CheckResources) & NotReconstructed)
    End Function

End Module

End Namespace
