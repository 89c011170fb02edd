''' <summary>
''' DataTable named Help_Structure by default with one row per object of every help page. Each row
''' gives the object's page, position and type, and the GUID that links it to its text or grid rows.
''' </summary>
Public Class Help_Structure_Table
    Inherits MyTable(Of Help_Structure_Row)

    Public Sub New()
        MyBase.New("Help_Structure")
    End Sub

    Public Sub New(ByVal tableName As String)

        MyBase.New(tableName)

    End Sub

    Protected Friend Overrides Sub DefineSchema()

        Me.Columns.Add("PageName", GetType(System.String))
        Me.Columns.Add("Order", GetType(System.Int32))
        ' ObjectType is stored as Int32, and ObjectType_txt holds the enum name that Help_Manager
        ' writes alongside it.
        Me.Columns.Add("ObjectType", GetType(System.Int32))
        Me.Columns.Add("ObjectType_txt", GetType(System.String))
        Me.Columns.Add("ObjectID", GetType(System.String))

    End Sub

    Public Sub AddHelp_Structure(ByVal r As Help_Structure_Row)
        Me.Rows.Add(r)
    End Sub

    Public Function CheckIntegrity(ByVal r As Help_Structure_Row) As Boolean
        Dim bRet As Boolean = True

        Return bRet
    End Function

    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return New Help_Structure_Row(builder)
    End Function

End Class
