''' <summary>
''' Two language file identifiers: RTS_Language is 0 and Help_Language is 1.
''' </summary>
Public Enum Enum_Help_LangFileID
    RTS_Language
    Help_Language
End Enum
