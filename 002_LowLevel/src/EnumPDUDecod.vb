Imports Microsoft.VisualBasic

''' <summary>
''' Decoding outcome: OK is 0, which is also the default value, and IncompleteMessage is 1.
''' </summary>
Public Enum EnumPDUDecod
    OK
    IncompleteMessage
End Enum
