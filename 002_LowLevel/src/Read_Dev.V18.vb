''' <summary>
''' Typed row and table for device reads. Read_Dev_Row maps each property to the column of the same
''' name, and Read_Dev_Table defines those columns and makes NewRow produce Read_Dev_Row objects.
''' Date parts, read type and task are kept as text next to the DateTime columns ReadDate and
''' GPS_Date. The table also carries one extra flag, AutomaticallyYearModified, which it only
''' stores.
''' </summary>
Public Class Read_Dev_Row
    Inherits DataRow

    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)


    End Sub
    ''' <summary>
    ''' Getters cast directly with CType, so reading a column that is still DBNull throws; set a
    ''' column before reading it.
    ''' </summary>
    Public Property TagCodeOtto() As String
        Get
            Return CType(Me.Item("TagCodeOtto"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("TagCodeOtto") = Value
        End Set
    End Property

    ''' <summary>
    ''' TagCode and TagCodeOtto are separate string columns, and this class does no conversion
    ''' between them.
    ''' </summary>
    Public Property TagCode() As String
        Get
            Return CType(Me.Item("TagCode"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("TagCode") = Value
        End Set
    End Property

    ''' <summary>
    ''' Year, Month, Day, Hour, Minute and Second are separate string columns. Nothing in this class
    ''' builds ReadDate from them or checks their ranges.
    ''' </summary>
    Public Property Year() As String
        Get
            Return CType(Me.Item("Year"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("Year") = Value
        End Set
    End Property

    Public Property Month() As String
        Get
            Return CType(Me.Item("Month"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("Month") = Value
        End Set
    End Property

    Public Property Day() As String
        Get
            Return CType(Me.Item("Day"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("Day") = Value
        End Set
    End Property

    Public Property Hour() As String
        Get
            Return CType(Me.Item("Hour"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("Hour") = Value
        End Set
    End Property

    Public Property Minute() As String
        Get
            Return CType(Me.Item("Minute"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("Minute") = Value
        End Set
    End Property

    Public Property Second() As String
        Get
            Return CType(Me.Item("Second"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("Second") = Value
        End Set
    End Property

    ''' <summary>
    ''' ReadType holds text while ReadType_Enum holds the Int32 enum value, and the row does not
    ''' keep the two in step.
    ''' </summary>
    Public Property ReadType() As String
        Get
            Return CType(Me.Item("ReadType"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("ReadType") = Value
        End Set
    End Property

    Public Property Task() As String
        Get
            Return CType(Me.Item("Task"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("Task") = Value
        End Set
    End Property

    ''' <summary>
    ''' A DateTime column, so unlike the date-part strings it can be compared and sorted as a date.
    ''' </summary>
    Public Property ReadDate() As Date
        Get
            Return CType(Me.Item("ReadDate"), Date)
        End Get
        Set(ByVal Value As Date)
            Me.Item("ReadDate") = Value
        End Set
    End Property

    ''' <summary>
    ''' Latitude and Longitude are stored as strings, so no numeric parsing or range check happens
    ''' here.
    ''' </summary>
    Public Property Latitude() As String
        Get
            Return CType(Me.Item("Latitude"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("Latitude") = Value
        End Set
    End Property

    Public Property Longitude() As String
        Get
            Return CType(Me.Item("Longitude"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("Longitude") = Value
        End Set
    End Property


    ''' <summary>
    ''' A second DateTime column, separate from ReadDate; nothing here sets one from the other.
    ''' </summary>
    Public Property GPS_Date() As Date
        Get
            Return CType(Me.Item("GPS_Date"), Date)
        End Get
        Set(ByVal Value As Date)
            Me.Item("GPS_Date") = Value
        End Set
    End Property

    ''' <summary>
    ''' Plain text that the row neither formats nor validates.
    ''' </summary>
    Public Property TagPrintHex() As String
        Get
            Return CType(Me.Item("TagPrintHex"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("TagPrintHex") = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the raw column value and relies on late-bound conversion from Int32 to
    ''' enumReadType, which fails when the value is DBNull.
    ''' </summary>
    Public Property ReadType_Enum() As enumReadType
        Get
            Return Me.Item("ReadType_Enum")
        End Get
        Set(ByVal value As enumReadType)
            Me.Item("ReadType_Enum") = value
        End Set
    End Property

    ''' <summary>
    ''' Values 0, 1 and 2 are what the Int32 ReadType_Enum column stores.
    ''' </summary>
    Public Enum enumReadType
        ingresso = 0
        uscita = 1
        continua = 2
    End Enum

    ''' <summary>
    ''' CustId, OffId and OpId are Int32 columns, each paired with a description string column that
    ''' is set separately.
    ''' </summary>
    Public Property CustId() As Integer
        Get
            Return CType(Me.Item("CustId"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("CustId") = Value
        End Set
    End Property

    Public Property CustDescription() As String
        Get
            Return CType(Me.Item("CustDescription"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("CustDescription") = Value
        End Set
    End Property


    Public Property OffId() As Integer
        Get
            Return CType(Me.Item("OffId"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("OffId") = Value
        End Set
    End Property

    Public Property OffDescription() As String
        Get
            Return CType(Me.Item("OffDescription"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("OffDescription") = Value
        End Set
    End Property

    Public Property OpId() As Integer
        Get
            Return CType(Me.Item("OpId"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("OpId") = Value
        End Set
    End Property


    Public Property OpDescription() As String
        Get
            Return CType(Me.Item("OpDescription"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("OpDescription") = Value
        End Set
    End Property

    Public Property TagDescription() As String
        Get
            Return CType(Me.Item("TagDescription"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("TagDescription") = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer column kept as a plain number, with no enum applied to it here.
    ''' </summary>
    Public Property Tagrfidtype() As Integer
        Get
            Return CType(Me.Item("Tagrfidtype"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("Tagrfidtype") = Value
        End Set
    End Property

    Public Property TaskDescription() As String
        Get
            Return CType(Me.Item("TaskDescription"), String)
        End Get
        Set(ByVal Value As String)
            Me.Item("TaskDescription") = Value
        End Set
    End Property

    ''' <summary>
    ''' Boolean columns are read through CType as well, so they also throw when left DBNull.
    ''' </summary>
    Public Property TagToInsert() As Boolean
        Get
            Return CType(Me.Item("TagToInsert"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.Item("TagToInsert") = Value
        End Set
    End Property

    Public Property ReadError() As Boolean
        Get
            Return CType(Me.Item("ReadError"), Boolean)
        End Get
        Set(ByVal Value As Boolean)
            Me.Item("ReadError") = Value
        End Set
    End Property
    ''' <summary>
    ''' Maps to the Int32 Order column, which DefineSchema adds last.
    ''' </summary>
    Public Property [Order]() As Integer
        Get
            Return CType(Me.Item("Order"), Integer)
        End Get
        Set(ByVal Value As Integer)
            Me.Item("Order") = Value
        End Set
    End Property
End Class
''' <summary>
''' Table named Read_Dev by default. Both constructors pass the name to MyTable and start with
''' AutomaticallyYearModified set to False.
''' </summary>
Public Class Read_Dev_Table
    Inherits MyTable(Of Read_Dev_Row)


    ''' <summary>
    ''' Backing field for AutomaticallyYearModified. It belongs to the table, not to any row, so no
    ''' column stores it.
    ''' </summary>
    Private m_AutomaticallyYearModified As Boolean
    Public Sub New()
        MyBase.New("Read_Dev")
        Me.m_AutomaticallyYearModified = False
    End Sub

    Public Sub New(ByVal tableName As String)

        MyBase.New(tableName)
        Me.m_AutomaticallyYearModified = False
    End Sub

    ''' <summary>
    ''' Column names must match the strings used by Read_Dev_Row, and the types must suit its casts.
    ''' That means Int32 for the enum and the ids, DateTime for the two dates and Boolean for the
    ''' two flags.
    ''' </summary>
    Protected Friend Overrides Sub DefineSchema()
        Me.Columns.Add("TagCodeOtto", GetType(System.String))
        Me.Columns.Add("TagCode", GetType(System.String))

        Me.Columns.Add("Year", GetType(System.String))
        Me.Columns.Add("Month", GetType(System.String))
        Me.Columns.Add("Day", GetType(System.String))
        Me.Columns.Add("Hour", GetType(System.String))
        Me.Columns.Add("Minute", GetType(System.String))
        Me.Columns.Add("Second", GetType(System.String))
        Me.Columns.Add("ReadType", GetType(System.String))
        Me.Columns.Add("Task", GetType(System.String))

        Me.Columns.Add("ReadDate", GetType(System.DateTime))
        Me.Columns.Add("Latitude", GetType(System.String))
        Me.Columns.Add("Longitude", GetType(System.String))
        Me.Columns.Add("GPS_Date", GetType(System.DateTime))

        Me.Columns.Add("TagPrintHex", GetType(System.String))
        Me.Columns.Add("ReadType_Enum", GetType(System.Int32))
        Me.Columns.Add("CustId", GetType(System.Int32))
        Me.Columns.Add("CustDescription", GetType(System.String))
        Me.Columns.Add("OffId", GetType(System.Int32))
        Me.Columns.Add("OffDescription", GetType(System.String))
        Me.Columns.Add("OpId", GetType(System.Int32))
        Me.Columns.Add("OpDescription", GetType(System.String))
        Me.Columns.Add("TagDescription", GetType(System.String))
        Me.Columns.Add("Tagrfidtype", GetType(System.Int32))
        Me.Columns.Add("TaskDescription", GetType(System.String))
        Me.Columns.Add("TagToInsert", GetType(System.Boolean))
        Me.Columns.Add("ReadError", GetType(System.Boolean))
        Me.Columns.Add("Order", GetType(System.Int32))
    End Sub

    ''' <summary>
    ''' Expects a row from this table's NewRow. Rows.Add throws if the row already belongs to a
    ''' table.
    ''' </summary>
    Public Sub AddRead_Dev(ByVal r As Read_Dev_Row)
        Me.Rows.Add(r)
    End Sub

    Public Function CheckIntegrity(ByVal r As Read_Dev_Row) As Boolean
        Dim bRet As Boolean = True

        Return bRet
    End Function

    ''' <summary>
    ''' DataTable.NewRow creates rows through this override, so rows from this table are
    ''' Read_Dev_Row and the typed properties work on them.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return New Read_Dev_Row(builder)
    End Function

    ''' <summary>
    ''' Only stored and returned; nothing in the table or the row reads it to change Year or any
    ''' other column.
    ''' </summary>
    Public Property AutomaticallyYearModified() As Boolean
        Get
            Return Me.m_AutomaticallyYearModified
        End Get
        Set(ByVal Value As Boolean)
            Me.m_AutomaticallyYearModified = Value
        End Set
    End Property


End Class
