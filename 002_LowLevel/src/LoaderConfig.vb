''' <summary>
''' Oggetto per la gestione del file loaderconfig.xml .
''' Al suo interno inserisce la lingua selezionata per i programmi ed è usata sia dal Testacode che dal TCPlayer
''' </summary>
Public Class LoaderConfig
#Region "Propiretà"
    ''' <summary>
    ''' Indica l'id della lingua selezionata e presente nel programma selezionato
    ''' </summary>
    Public Property idLanguage() As enumLanguage
        Get
            ' Each get re-reads LoaderConfig.xml into a new table, and each set reads, changes and
            ' rewrites the whole file, so no value is cached between calls.
            Dim o As New LoaderConfig_Table
            Load(o)
            ' Rows(0) exists because Load adds a row when the file has none; only the first row is
            ' ever used.
            Return CType(CType(o.Rows(0), LoaderConfig_Row).idLanguage, enumLanguage)
        End Get
        Set(ByVal Value As enumLanguage)
            Dim o As New LoaderConfig_Table
            Load(o)
            CType(o.Rows(0), LoaderConfig_Row).idLanguage = Value
            Save(o)
            o = Nothing
        End Set
    End Property
    ''' <summary>
    ''' Indica l'id della lingua nel DB
    ''' </summary>
    Public Property cdKeyLocalID() As String
        Get
            Dim o As New LoaderConfig_Table
            Load(o)
            Return CType(o.Rows(0), LoaderConfig_Row).cdKeyLocalID
        End Get
        Set(ByVal Value As String)
            Dim o As New LoaderConfig_Table
            Load(o)
            CType(o.Rows(0), LoaderConfig_Row).cdKeyLocalID = Value
            Save(o)
            o = Nothing
        End Set
    End Property
    ''' <summary>
    ''' Ritorna la riga della tabella LoaderConfig (LoaderConfig_Row) inserita nel file di configurazione
    ''' </summary>
    Public ReadOnly Property ConfigRow() As LoaderConfig_Row
        Get
            ' The row belongs to a table built for this call, so edits to it are written only if
            ' its Table is passed to Save.
            Dim o As New LoaderConfig_Table
            Load(o)
            Return CType(o.Rows(0), LoaderConfig_Row)
        End Get
    End Property

#End Region
#Region "Metodi"
    ''' <summary>
    ''' Instance field, so the path is fixed to the assembly folder when the object is created.
    ''' </summary>
    Dim fullXMLPath As String = PathAssembly() + "\LoaderConfig.xml"
    ''' <summary>
    ''' Carica la tabella indicata come parametro dal file XML
    ''' </summary>
    ''' <param name="dt">Tabella da caricare</param>
    Public Sub Load(ByVal dt As LoaderConfig_Table)
        dt.Clear()
        If My.Computer.FileSystem.FileExists(fullXMLPath) Then
            dt.ReadXml(fullXMLPath)
        End If
        ToglieNull(dt)
        ' A missing or empty file yields one row with idLanguage 1 and the column defaults ("" and
        ' 0), written to disk at once, so even a read creates the file.
        If dt.Rows.Count = 0 Then
            Dim val As LoaderConfig_Row = dt.NewRow
            val.idLanguage = 1
            dt.AddLoaderConfig(val)
            Save(dt)
        End If
    End Sub
    ''' <summary>
    ''' Salva la tabella indicata nel file XML
    ''' </summary>
    ''' <param name="dt">Tabella da salvare</param>
    Public Sub Save(ByVal dt As LoaderConfig_Table)
        ' WriteXml with a file name writes no schema, so reading back depends on the columns set
        ' up in DefineSchema; an existing file is overwritten.
        dt.WriteXml(fullXMLPath)
    End Sub
#End Region
End Class
''' <summary>
''' Tabella usata per trasferire l'id della lingua dal testacode al tcplayer e all'interno degli stessi
''' </summary>
Public Class LoaderConfig_Table
    Inherits MyTable(Of LoaderConfig_Row)
    Public Sub New()
        MyBase.New("LoaderConfig")
    End Sub
    Public Sub New(ByVal tableName As String)
        MyBase.New(tableName)
    End Sub
    ''' <summary>
    ''' Column names double as element names in LoaderConfig.xml, so renaming one changes the file
    ''' format.
    ''' </summary>
    Protected Friend Overrides Sub DefineSchema()
        Me.Columns.Add("idLanguage", GetType(Integer))
        Me.Columns.Add("cdKeyLocalID", GetType(String))
        Me.Columns.Add("dbType", GetType(Integer))
        Me.Columns.Add("dbHost", GetType(String))
        Me.Columns.Add("dbUser", GetType(String))
        Me.Columns.Add("dbPwd", GetType(String))
        Me.Columns.Add("dbPort", GetType(Integer))
        Me.Columns.Add("dbName", GetType(String))
        ' The clock offsets are kept as strings rather than numbers.
        Me.Columns.Add("DiffServerTimeHH", GetType(String))
        Me.Columns.Add("DiffServerTimeMM", GetType(String))
    End Sub
    Public Sub AddLoaderConfig(ByVal r As LoaderConfig_Row)
        Me.Rows.Add(r)
    End Sub
    Public Function CheckIntegrity(ByVal r As LoaderConfig_Row) As Boolean
        CheckIntegrity = True
    End Function
    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return New LoaderConfig_Row(builder)
    End Function
End Class
''' <summary>
''' Row usata per il trasferire l'id della lingua dal testacode al tcplayer e all'interno degli stessi
''' </summary>
Public Class LoaderConfig_Row
    Inherits DataRow
    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub
    Public Property idLanguage() As Integer
        Get
            Return CType(Me.Item("idLanguage"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("idLanguage") = Value
        End Set
    End Property
    Public Property cdKeyLocalID() As String
        Get
            Return CType(Me.Item("cdKeyLocalID"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("cdKeyLocalID") = Value
        End Set
    End Property
    Public Property dbType() As Integer
        Get
            Return CType(Me.Item("dbType"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("dbType") = Value
        End Set
    End Property
    Public Property dbHost() As String
        Get
            Return CType(Me.Item("dbHost"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("dbHost") = Value
        End Set
    End Property
    Public Property dbUser() As String
        Get
            Return CType(Me.Item("dbUser"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("dbUser") = Value
        End Set
    End Property
    Public Property dbPwd() As String
        Get
            Return CType(Me.Item("dbPwd"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("dbPwd") = Value
        End Set
    End Property
    Public Property dbPort() As Integer
        Get
            Return CType(Me.Item("dbPort"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("dbPort") = Value
        End Set
    End Property
    Public Property dbName() As String
        Get
            Return CType(Me.Item("dbName"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("dbName") = Value
        End Set
    End Property
    Public Property DiffServerTimeHH() As String
        Get
            ' An empty value reads as "0"; the stored value itself is left empty.
            If CType(Me.Item("DiffServerTimeHH"), String) = "" Then
                Return "0"
            Else
                Return CType(Me.Item("DiffServerTimeHH"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.Item("DiffServerTimeHH") = Value
        End Set
    End Property
    Public Property DiffServerTimeMM() As String
        Get
            If CType(Me.Item("DiffServerTimeMM"), String) = "" Then
                Return "0"
            Else
                Return CType(Me.Item("DiffServerTimeMM"), String)
            End If
        End Get
        Set(ByVal Value As String)
            Me.Item("DiffServerTimeMM") = Value
        End Set
    End Property

End Class
