''' <summary>
''' Typed row and table for help text entries, each linking an object id and a language code to a
''' help language file id and a style. Help_Text_Table defines its four columns through MyTable's
''' DefineSchema, which runs in the constructor, and creates each row through NewRowFromBuilder, so
''' NewRow and Select hand back Help_Text_Row objects. The two enum properties are stored as Integer
''' columns.
''' </summary>
Public Class Help_Text_Row
    Inherits DataRow
    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub
    Public Property ObjectID() As String
        Get
            Return CType(Me.Item("ObjectID"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("ObjectID") = Value
        End Set
    End Property
    Public Property LangCode() As String
        Get
            Return CType(Me.Item("LangCode"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("LangCode") = Value
        End Set
    End Property
    ''' <summary>
    ''' The column holds an Integer and is cast to the enum on read, so a row never given a value
    ''' reads as 0, the default that MyDefaults sets for Integer columns.
    ''' </summary>
    Public Property LangFileID() As Enum_Help_LangFileID
        Get
            Return CType(Me.Item("LangFileID"), Enum_Help_LangFileID)
        End Get
        Set(ByVal Value As Enum_Help_LangFileID)
            Me.Item("LangFileID") = Value
        End Set
    End Property

    Public Property Style() As Enum_Help_Text_Style
        Get
            Return CType(Me.Item("Style"), Enum_Help_Text_Style)
        End Get
        Set(ByVal Value As Enum_Help_Text_Style)
            Me.Item("Style") = Value
        End Set
    End Property
End Class
Public Class Help_Text_Table
    Inherits MyTable(Of Help_Text_Row)
    Public Sub New()
        MyBase.New("Help_Text")
    End Sub
    Public Sub New(ByVal tableName As String)
        MyBase.New(tableName)
    End Sub
    Protected Friend Overrides Sub DefineSchema()
        Me.Columns.Add("ObjectID", GetType(String))
        Me.Columns.Add("LangCode", GetType(String))
        Me.Columns.Add("LangFileID", GetType(Integer))
        Me.Columns.Add("Style", GetType(Integer))
    End Sub
    Public Sub AddHelp_Text(ByVal r As Help_Text_Row)
        Me.Rows.Add(r)
    End Sub
    Public Function CheckIntegrity(ByVal r As Help_Text_Row) As Boolean
        CheckIntegrity = True
    End Function
    ''' <summary>
    ''' The DataTable base calls this for every new row, which makes every row a Help_Text_Row so
    ''' the casts in MyTable.NewRow and MySelect succeed.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return New Help_Text_Row(builder)
    End Function

End Class
