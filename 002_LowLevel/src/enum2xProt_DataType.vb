''' <summary>
''' Data kinds: Alive is 0, Alarm is 1 and Reading is 2, with Unknown fixed at 999.
''' </summary>
Public Enum enum2xProt_DataType
    Alive
    Alarm
    Reading
    Unknown = 999
End Enum
