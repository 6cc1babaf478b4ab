Namespace StringDecoding
''' <summary>
''' Stand-in: the code hides its strings, and this passes each one through unchanged; it decodes
''' nothing.
''' </summary>
Module StringDecoder

    Public Function DecodeBase64Unicode(ByVal text As String) As String
        Return text
    End Function

End Module
End Namespace
