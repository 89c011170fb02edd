''' <summary>
''' Typed row for the grid editing table. Each property reads or writes the column of the same name,
''' casting the Int32 columns to the help enums. RowValid decides which rows AddGrid copies into the
''' stored grid.
''' </summary>
Public Class Help_Grid_Input_Row
    Inherits DataRow

    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub


    Public Property Row_Type() As Enum_Help_Grid_RowType
        Get
            Return CType(Me.Item("Row_Type"), Enum_Help_Grid_RowType)
        End Get
        Set(ByVal Value As Enum_Help_Grid_RowType)
            Me.Item("Row_Type") = Value
        End Set
    End Property


    Public Property Label_LangCode() As String
        Get
            ' A null label code reads as an empty string, and RowValid relies on that. The enum
            ' getters have no such check and cast the column directly.
            If Me.IsNull("Label_LangCode") Then
                Return ""
            Else
                Return CType(Me.Item("Label_LangCode"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.Item("Label_LangCode") = Value
        End Set
    End Property

    
    Public Property Label_LangFileID() As Enum_Help_LangFileID
        Get
            Return CType(Me.Item("Label_LangFileID"), Enum_Help_LangFileID)
        End Get
        Set(ByVal Value As Enum_Help_LangFileID)
            Me.Item("Label_LangFileID") = Value
        End Set
    End Property


    Public Property Desc_LangCode() As String
        Get
            ' Follows the same null-to-empty rule as Label_LangCode, so AddGrid always copies a
            ' string.
            If Me.IsNull("Desc_LangCode") Then
                Return ""
            Else
                Return CType(Me.Item("Desc_LangCode"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.Item("Desc_LangCode") = Value
        End Set
    End Property

    
    Public Property Desc_LangFileID() As Enum_Help_LangFileID
        Get
            Return CType(Me.Item("Desc_LangFileID"), Enum_Help_LangFileID)
        End Get
        Set(ByVal Value As Enum_Help_LangFileID)
            Me.Item("Desc_LangFileID") = Value
        End Set
    End Property

    ''' <summary>
    ''' Help_Grid_Row has no such column, so AddGrid does not carry this value into the stored grid.
    ''' </summary>
    Public Property NewDescription() As String
        Get
            Return CType(Me.Item("NewDescription"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("NewDescription") = Value
        End Set
    End Property

    Public ReadOnly Property RowValid As Boolean
        Get
            Dim bRet As Boolean = False

            ' A row is valid when its label code has non-blank text or its type is edit or delete.
            ' For example, a row whose label is only spaces and whose type is anything else is
            ' dropped. Or evaluates both sides, so Row_Type is read even when the label test has
            ' already passed.
            bRet = (Label_LangCode.Trim<>"") Or (Me.Row_Type = Enum_Help_Grid_RowType.edit) Or (Me.Row_Type = Enum_Help_Grid_RowType.delete)

            Return bRet
        End Get
    End Property

End Class
