Imports Microsoft.VisualBasic

''' <summary>
''' Mail priorities where Normal is 0, so an unassigned value of this type reads as Normal.
''' </summary>
Public Enum enumPriorityMail
    Normal
    High
    Low
End Enum
