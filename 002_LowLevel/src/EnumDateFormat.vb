Imports Microsoft.VisualBasic

''' <summary>
''' Two date-format choices: locale is 0 and UTC is 1, by implicit numbering.
''' </summary>
Public Enum EnumDateFormat
    locale
    UTC
End Enum
