''' <summary>
''' DataTable named Help_Index by default whose rows are Help_Index_Row. DefineSchema lays out the
''' five columns that the row properties read.
''' </summary>
Public Class Help_Index_Table
    Inherits MyTable(Of Help_Index_Row)

    Public Sub New()
        MyBase.New("Help_Index")
    End Sub

    Public Sub New(ByVal tableName As String)

        MyBase.New(tableName)

    End Sub

    Protected Friend Overrides Sub DefineSchema()

        ' The order columns are Int32, so sorting them with Select orders them numerically rather
        ' than as text.
        Me.Columns.Add("Section_Description", GetType(System.String))
        Me.Columns.Add("Section_Order", GetType(System.Int32))
        Me.Columns.Add("Page_Description", GetType(System.String))
        Me.Columns.Add("Page_Order", GetType(System.Int32))
        Me.Columns.Add("PageName", GetType(System.String))

    End Sub

    Public Sub AddHelp_Index(ByVal r As Help_Index_Row)
        Me.Rows.Add(r)
    End Sub

    Public Function CheckIntegrity(ByVal r As Help_Index_Row) As Boolean
        Dim bRet As Boolean = True

        Return bRet
    End Function

    ''' <summary>
    ''' Makes NewRow return Help_Index_Row instances, which the typed properties depend on.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return New Help_Index_Row(builder)
    End Function

End Class
