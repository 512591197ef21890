' Grammatical gender stored as a Byte; the Short literals 1S and 2S convert to the Byte values 1
' and 2.
Namespace Common

    Public Enum Gender As Byte
        Masculine = 1S
        Feminine = 2S
    End Enum
End Namespace
