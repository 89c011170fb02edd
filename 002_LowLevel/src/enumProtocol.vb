''' <summary>
''' Two protocol choices: standard is 0, the default value, and other is 1.
''' </summary>
Public Enum enumProtocol
    standard
    other
End Enum
