''' <summary>
''' Five grid row kinds, text through button, numbered 0 to 4 implicitly.
''' </summary>
Public Enum Enum_Help_Grid_RowType
    text
    checkbox
    edit
    delete
    button
End Enum
