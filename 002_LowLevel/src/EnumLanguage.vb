Imports System

''' <summary>
''' Six languages numbered 0 (italian) to 5 (greek) in declaration order, so inserting a member
''' shifts later values.
''' </summary>
Public Enum enumLanguage
    italian
    english
    french
    spanish
    german
    greek
End Enum
Public Enum enumLanguageMode
    INIfile
    XMLfile
    File
    StringhePerDispositivo
    StringheInterneSLeSL96
End Enum
