''' <summary>
''' Typed row of the stored grid table. Each property reads or writes the column of the same name,
''' and Row_Type and the two LangFileID properties are cast from Int32 columns to enums. The getters
''' cast directly, so a DBNull column throws instead of returning a default.
''' </summary>
Public Class Help_Grid_Row
    Inherits DataRow

    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub

    ''' <summary>
    ''' Holds the GUID string shared with the grid's Help_Structure row, and getHelp_GridRows
    ''' selects on it.
    ''' </summary>
    Public Property ObjectID() As String
        Get
            Return CType(Me.Item("ObjectID"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("ObjectID") = Value
        End Set
    End Property

    ''' <summary>
    ''' 1-based position inside one grid. AddGrid numbers valid input rows consecutively, and
    ''' getHelp_GridRows sorts by this value.
    ''' </summary>
    Public Property Order() As Integer
        Get
            Return CType(Me.Item("Order"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("Order") = Value
        End Set
    End Property

    Public Property Row_Type() As Enum_Help_Grid_RowType
        Get
            Return CType(Me.Item("Row_Type"), Enum_Help_Grid_RowType)
        End Get
        Set(ByVal Value As Enum_Help_Grid_RowType)
            Me.Item("Row_Type") = Value
        End Set
    End Property

    ''' <summary>
    ''' There is no null check here, unlike Help_Grid_Input_Row. AddGrid always writes a string,
    ''' which is empty when the input was null.
    ''' </summary>
    Public Property Label_LangCode() As String
        Get
            Return CType(Me.Item("Label_LangCode"), String)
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
            Return CType(Me.Item("Desc_LangCode"), String)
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

End Class
