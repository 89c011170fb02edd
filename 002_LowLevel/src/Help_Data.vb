''' <summary>
''' Typed DataSet named Help_Set. Its constructor creates the structure, text and grid tables
''' between BeginInit and EndInit, and its properties return each table by position.
''' </summary>
Public Class Help_Data
    Inherits DataSet

    Public Sub New()
        MyBase.New("Help_Set")
        Me.InitDataSet()
    End Sub


    Protected Overridable Sub InitDataSet()

        Me.BeginInit()
        Me.MakeTables()
        Me.MakeRelations()
        Me.EndInit()

    End Sub

    Protected Overridable Sub MakeTables()

        ' The properties below fetch the tables by index 0, 1 and 2, so this order must not
        ' change.
        Me.Tables.Add(New Help_Structure_Table)
        Me.Tables.Add(New Help_Text_Table)
        Me.Tables.Add(New Help_Grid_Table)

    End Sub

    Protected Overridable Sub MakeRelations()

    End Sub

    ''' <summary>
    ''' Empties all three tables but keeps their columns, which LoadHelp relies on before calling
    ''' ReadXml.
    ''' </summary>
    Public Sub Pulisci()

        Me.Help_Structure.Clear()
        Me.Help_Text.Clear()
        Me.Help_Grid.Clear()

    End Sub

    Public ReadOnly Property Help_Structure() As Help_Structure_Table
        Get
            Return CType(Me.Tables.Item(0), Help_Structure_Table)
        End Get
    End Property

    Public ReadOnly Property Help_Text() As Help_Text_Table
        Get
            Return CType(Me.Tables.Item(1), Help_Text_Table)
        End Get
    End Property

    Public ReadOnly Property Help_Grid() As Help_Grid_Table
        Get
            Return CType(Me.Tables.Item(2), Help_Grid_Table)
        End Get
    End Property
End Class
