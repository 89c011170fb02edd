''' <summary>
''' Typed row with section and page descriptions, their Int32 order values and a page name. Each
''' property reads or writes the column of the same name defined by Help_Index_Table.
''' </summary>
Public Class Help_Index_Row
    Inherits DataRow

    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub

    Public Property Section_Description() As String
        Get
            Return CType(Me.Item("Section_Description"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("Section_Description") = Value
        End Set
    End Property

    ''' <summary>
    ''' Getters cast without a null check, so reading a column left as DBNull throws
    ''' InvalidCastException.
    ''' </summary>
    Public Property Section_Order() As Integer
        Get
            Return CType(Me.Item("Section_Order"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("Section_Order") = Value
        End Set
    End Property

    Public Property Page_Description() As String
        Get
            Return CType(Me.Item("Page_Description"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("Page_Description") = Value
        End Set
    End Property

    Public Property Page_Order() As Integer
        Get
            Return CType(Me.Item("Page_Order"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("Page_Order") = Value
        End Set
    End Property

    ''' <summary>
    ''' Help_Data does not include an index table, so SaveHelp and LoadHelp do not cover these rows.
    ''' </summary>
    Public Property PageName() As String
        Get
            Return CType(Me.Item("PageName"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("PageName") = Value
        End Set
    End Property

End Class
