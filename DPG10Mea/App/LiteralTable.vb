Namespace App
''' <summary>
''' The hidden string pool that PageLoader, ResourceStrings and Dialogs read their texts from. The
''' pool itself is not part of this build, so every read stops here.
''' </summary>
Friend Module LiteralTable

    Friend Function GetText(ByVal offset As Integer) As String
        Throw New NotSupportedException("The string pool is not part of this build; text " & offset & " cannot be read.")
    End Function

End Module
End Namespace
