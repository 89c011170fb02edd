Imports Microsoft.VisualBasic

''' <summary>
''' Implementers expose one read-only Boolean, IsValid, and the interface declares nothing else.
''' </summary>
Public Interface IInputValid
    ReadOnly Property IsValid() As Boolean
End Interface
