''' <summary>
''' Three object kinds, Text, Grid and Header, numbered 0 to 2 implicitly.
''' </summary>
Public Enum Enum_Help_ObjectType
    Text
    Grid
    Header
End Enum
