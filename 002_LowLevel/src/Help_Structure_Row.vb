''' <summary>
''' One block of a help page. The managers set ObjectType_txt from ObjectType.ToString() each time;
''' setting ObjectType alone leaves the text column unchanged.
''' </summary>
Public Class Help_Structure_Row
	  Inherits DataRow

    ''' <summary>
    ''' The DataRowBuilder is supplied by the owning DataTable while it creates a row, and this
    ''' constructor only passes it on to DataRow.
    ''' </summary>
    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub

    Public Property PageName() As String
        Get
            ' Each getter looks its column up by name and casts the stored value, so a DBNull cell
            ' makes CType throw instead of returning Nothing.
            Return CType(Me.Item("PageName"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("PageName") = Value
        End Set
    End Property

    Public Property Order() As Integer
        Get
            ' An empty Order cell throws here rather than reading as zero.
            Return CType(Me.Item("Order"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("Order") = Value
        End Set
    End Property

    Public Property ObjectType() As Enum_Help_ObjectType
        Get
            ' The stored value is cast back to the enum, so the column must hold a value that
            ' converts to Enum_Help_ObjectType.
            Return CType(Me.Item("ObjectType"), Enum_Help_ObjectType)
        End Get
        Set(ByVal Value As Enum_Help_ObjectType)
            Me.Item("ObjectType") = Value
        End Set
    End Property

    Public Property ObjectType_txt() As String
        Get
            Return CType(Me.Item("ObjectType_txt"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("ObjectType_txt") = Value
        End Set
    End Property

    Public Property ObjectID() As String
        Get
            Return CType(Me.Item("ObjectID"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("ObjectID") = Value
        End Set
    End Property

End Class
