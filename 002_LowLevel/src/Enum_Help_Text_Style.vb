''' <summary>
''' Thirteen text styles numbered 0 to 12 in declaration order, so reordering members changes their
''' numeric values.
''' </summary>
Public Enum Enum_Help_Text_Style
    Intestazione_Riga
    Paragrafo_Testa
    Paragrafo_Riga
    Nota
    Obj_Action_Cancel
    Obj_Action_Save
    Obj_Action_Add
    Obj_Action_Show
    Toolbar_Grid
    Toolbar_Excel
    Toolbar_PDF
    Toolbar_Mail
    Toolbar_Trace
End Enum
