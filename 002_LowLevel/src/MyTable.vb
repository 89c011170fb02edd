#Region "Imports"
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.OleDb
#End Region

''' <summary>
''' Class base per la gestione delle tabelle.
''' </summary>
''' <typeparam name="MyDataRow">Classe derivata da System.Data.DataRow</typeparam>
Public MustInherit Class MyTable(Of MyDataRow As System.Data.DataRow)
	Inherits System.Data.DataTable
	''' <summary>
	''' Subclasses add their columns here; it runs inside BeginInit/EndInit before MyDefaults, which
	''' then gives those columns their defaults.
	''' </summary>
	Protected Friend MustOverride Sub DefineSchema()
	''' <summary>
	''' Must return a MyDataRow instance, or the casts in NewRow and MySelect throw
	''' InvalidCastException.
	''' </summary>
	Protected MustOverride Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
	Private m_TableName As String
	''' <summary>
	''' Istanzia DataTable Interno
	''' </summary>
	Protected Friend Sub New()
		' Lascia costruttore System.Data.DataTable public
	End Sub
	''' <summary>
	''' Istanzia DataTable Interno avente nome passato in input
	''' </summary>
	Public Sub New(ByVal tableName As String)
		m_TableName = tableName
		InitDataTable(tableName)
	End Sub
	''' <summary>
	''' Crea una nuova Table caricandola con il contenuto di un altra
	''' System.Data.DataTable
	''' </summary>
	Protected Friend Sub New(ByVal table As System.Data.DataTable)
		TableName = table.TableName
		' Requires table to belong to a DataSet; only settings that differ from the DataSet's are
		' copied, and neither columns nor rows are.
		If table.CaseSensitive <> table.DataSet.CaseSensitive Then
			CaseSensitive = table.CaseSensitive
		End If
		If table.Locale.ToString <> table.DataSet.Locale.ToString Then
			Locale = table.Locale
		End If
		If table.Namespace <> table.DataSet.Namespace Then
			Me.Namespace = table.Namespace
		End If
		Prefix = table.Prefix
		MinimumCapacity = table.MinimumCapacity
	End Sub
	''' <summary>
	''' Costruttore usato dalla serializzazione
	''' </summary>
	Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
		' The base constructor restores the name and columns; an empty name becomes "tb".
		m_TableName = TableName
		If m_TableName = "" Then m_TableName = "tb"
		If Columns.Count = 0 Then InitDataTable(m_TableName)
	End Sub
	''' <summary>
	''' Restituisce il tipo della DataRow
	''' </summary>
	Protected Overrides Function GetRowType() As System.Type
		Return GetType(MyDataRow)
	End Function
	''' <summary>
	''' Inizializza la table
	''' </summary>
	''' <param name="tableName">Table name</param>
	Protected Overridable Sub InitDataTable(ByVal tableName As String)
		' An empty name keeps the current TableName.
		If tableName.Length > 0 Then
			Me.TableName = tableName
		End If
		Me.BeginInit()
		DefineSchema()
		MyDefaults()
		Me.EndInit()
	End Sub
    ''' <summary>
    ''' Set degli stantard value per il DataTable indicati come parametro
    ''' </summary>
	Protected Overridable Sub MyDefaults()

		Dim c As DataColumn
		For Each c In Me.Columns
			' Types not listed here, such as Long or Double, get no default and start as DBNull.
			If c.DataType Is GetType(String) Then
				c.DefaultValue = ""
			ElseIf c.DataType Is GetType(Integer) Then
				c.DefaultValue = 0
			ElseIf c.DataType Is GetType(Decimal) Then
				c.DefaultValue = 0
			ElseIf c.DataType Is GetType(Boolean) Then
				c.DefaultValue = False
			ElseIf c.DataType Is GetType(DateTime) Then
				' Now is taken once when the schema is built, so every new row gets that same
				' time, not its own creation time.
				c.DefaultValue = Now
			End If
		Next

	End Sub
    ''' <summary>
    ''' Seleziona un determinato array di riga dal System.Data.DataRow[] con nuove istanze del System.Data.DataRow.
    ''' </summary>
	Protected Function MySelect(ByVal rows() As DataRow) As MyDataRow()
		' Empty input gives an empty array; a row of another type throws InvalidCastException.
		Dim a As New System.Collections.Generic.List(Of MyDataRow)
		Dim r As DataRow
		For Each r In rows
			a.Add(CType(r, MyDataRow))
		Next
		Return a.ToArray
	End Function
    ''' <summary>
    ''' Crea una riga.
    ''' </summary>
	Public Overridable Overloads Function NewRow() As MyDataRow
		' The row is only created, not added; call Rows.Add or the table's own Add method.
		Return CType(MyBase.NewRow, MyDataRow)
	End Function
    ''' <summary>
    ''' Trova tutte le righe del data table. 
    ''' </summary>
	Public Overloads Function [Select]() As MyDataRow()
		Return MySelect(MyBase.Select)
	End Function
    ''' <summary>
    ''' Trova tutte le righe del data table che corrispondono al filtro specifico.
    ''' </summary>
    ''' <param name="filterExpression">Espressione da filtrare.</param>
    ''' <returns>Righe filtrate.</returns>
	Public Overloads Function [Select](ByVal filterExpression As String) As MyDataRow()
		Return MySelect(MyBase.Select(filterExpression))
	End Function
    ''' <summary>
    ''' Trova tutte le righe del data table che corrispondono al filtro specifico , ordinando i risultati
    ''' </summary>
    ''' <param name="filterExpression">Espressione da filtrare.</param>
    ''' <param name="sort">Colonna da ordinare. </param>
    ''' <returns>Righe filtrate.</returns>
	Public Overloads Function [Select](ByVal filterExpression As String, ByVal sort As String) As MyDataRow()
		Return MySelect(MyBase.Select(filterExpression, sort))
	End Function
    ''' <summary>
    ''' Trova tutte le righe del data table che corrispondono al filtro specifico , ordinando i risultati così da soddisfare un criterio specificato in uno DataViewRowState parametro.
    ''' </summary>
	''' <param name="filterExpression">Espressione da filtrare.</param>
	''' <param name="sort">Colonna da ordinare, in più si possono usare le parole chiavi DESC e ASC</param>
	''' <param name="recordStates">DataViewRowState criterio.</param>
    ''' <returns>Righe filtrate.</returns>
	Public Overloads Function [Select](ByVal filterExpression As String, ByVal sort As String, ByVal recordStates As DataViewRowState) As MyDataRow()
		Return MySelect(MyBase.Select(filterExpression, sort, recordStates))
	End Function
End Class
