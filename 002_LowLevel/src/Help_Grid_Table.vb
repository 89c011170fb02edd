''' <summary>
''' DataTable named Help_Grid by default that holds Help_Grid_Row rows, several per grid object.
''' Each row is tied to its object through ObjectID and placed by Order.
''' </summary>
Public Class Help_Grid_Table
    Inherits MyTable(Of Help_Grid_Row)

    Public Sub New()
        MyBase.New("Help_Grid")
    End Sub

    Public Sub New(ByVal tableName As String)

        MyBase.New(tableName)

    End Sub

    ''' <summary>
    ''' Row_Type and the LangFileID columns are Int32 so the enum properties of Help_Grid_Row can
    ''' cast them. The column names must match the strings those properties use.
    ''' </summary>
    Protected Friend Overrides Sub DefineSchema()

        Me.Columns.Add("ObjectID", GetType(System.String))
        Me.Columns.Add("Order", GetType(System.Int32))
        Me.Columns.Add("Row_Type", GetType(System.Int32))
        Me.Columns.Add("Label_LangCode", GetType(System.String))
        Me.Columns.Add("Label_LangFileID", GetType(System.Int32))
        Me.Columns.Add("Desc_LangCode", GetType(System.String))
        Me.Columns.Add("Desc_LangFileID", GetType(System.Int32))

    End Sub

    Public Sub AddHelp_Grid(ByVal r As Help_Grid_Row)
        Me.Rows.Add(r)
    End Sub

    Public Function CheckIntegrity(ByVal r As Help_Grid_Row) As Boolean
        Dim bRet As Boolean = True

        Return bRet
    End Function

    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return New Help_Grid_Row(builder)
    End Function

End Class
