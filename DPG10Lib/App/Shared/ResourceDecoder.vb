Namespace App.Shared
''' <summary>
''' Decodes the hidden string pool that ResourceStrings reads. The pool is not part of this build,
''' so every read stops here.
''' </summary>
Friend Module ResourceDecoder

    Friend Function Decode(ByVal key As Long, ByVal source As System.IO.Stream) As Byte()
        Throw New NotSupportedException("The string pool is not part of this build; ResourceStrings cannot be read.")
    End Function

End Module
End Namespace
