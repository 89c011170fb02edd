''' <summary>
''' DataTable of Help_Grid_Input_Row that AddGrid takes as input. By default it is named Help_Grid
''' like the stored grid table, but its schema has no ObjectID or Order and adds NewDescription.
''' </summary>
Public Class Help_Grid_Input_Table
    Inherits MyTable(Of Help_Grid_Input_Row)

    Public Sub New()
        MyBase.New("Help_Grid")
    End Sub

    Public Sub New(ByVal tableName As String)

        MyBase.New(tableName)

    End Sub

    Protected Friend Overrides Sub DefineSchema()

        Me.Columns.Add("Row_Type", GetType(System.Int32))
        Me.Columns.Add("Label_LangCode", GetType(System.String))
        Me.Columns.Add("Label_LangFileID", GetType(System.Int32))
        Me.Columns.Add("Desc_LangCode", GetType(System.String))
        Me.Columns.Add("Desc_LangFileID", GetType(System.Int32))
        Me.Columns.Add("NewDescription", GetType(System.String))

    End Sub

    Public Sub AddHelp_Grid(ByVal r As Help_Grid_Input_Row)
        Me.Rows.Add(r)
    End Sub

    Public Function CheckIntegrity(ByVal r As Help_Grid_Input_Row) As Boolean
        Dim bRet As Boolean = True

        Return bRet
    End Function

    ''' <summary>
    ''' DataTable.NewRow builds rows through this override, so every row of the table is a
    ''' Help_Grid_Input_Row and RowValid can be called on it.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return New Help_Grid_Input_Row(builder)
    End Function

End Class
