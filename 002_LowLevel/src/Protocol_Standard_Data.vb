''' <summary>
''' Carries one standard-protocol record. Which properties matter depends on the data type. Log
''' events use LogEventString or LogEventType plus DateEvent. Other types use TagCode, DateEvent,
''' and AlarmType or Task with ReadingType. Latitude, Longitude and GPSDate are used only when the
''' packet type is WithGPS.
''' </summary>
Public Class Protocol_Standard_Data
    Private m_AlarmType As enumSTDProt_AlarmType
    Private m_ReadingType As enumSTDProt_ReadingType
    Private m_LogEventType As enumSTDProt_LogEventType
    Private m_TagCode As String
    Private m_Task As Integer
    Private m_DateEvent As DateTime
    ''' <summary>
    ''' Decimal degrees as text. Either "." or "," works as the separator, since StringToDouble
    ''' normalises both.
    ''' </summary>
    Private m_Latitude As String
    Private m_Longitude As String
    Private m_GPSDate As DateTime
    ''' <summary>
    ''' When this is not empty, it overrides LogEventType as the four-character event code.
    ''' </summary>
    Private m_LogEventString As String

    ''' <summary>
    ''' These defaults let an unset record still encode: the empty tag becomes "0000000000", the
    ''' Nothing dates are year 1 and encode as eight zeros, the empty latitude gives "B0000000" and
    ''' the empty longitude "00000000".
    ''' </summary>
    Public Sub New()
        m_AlarmType = enumSTDProt_AlarmType.Unknown
        m_ReadingType = enumSTDProt_ReadingType.Unknown
        m_LogEventType = enumSTDProt_LogEventType.Unknown
        m_TagCode = ""
        m_Task = 0
        m_DateEvent = Nothing
        m_Latitude = ""
        m_Longitude = ""
        m_GPSDate = Nothing
        m_LogEventString = ""
    End Sub


    Public Property AlarmType() As enumSTDProt_AlarmType
        Get
            Return m_AlarmType
        End Get
        Set(ByVal value As enumSTDProt_AlarmType)
            m_AlarmType = value
        End Set
    End Property

    Public Property ReadingType() As enumSTDProt_ReadingType
        Get
            Return m_ReadingType
        End Get
        Set(ByVal value As enumSTDProt_ReadingType)
            m_ReadingType = value
        End Set
    End Property

    Public Property LogEventType() As enumSTDProt_LogEventType
        Get
            Return m_LogEventType
        End Get
        Set(ByVal value As enumSTDProt_LogEventType)
            m_LogEventType = value
        End Set
    End Property

    Public Property LogEventString() As String
        Get
            Return m_LogEventString
        End Get
        Set(ByVal value As String)
            m_LogEventString = value
        End Set
    End Property

    Public Property TagCode() As String
        Get
            Return m_TagCode
        End Get
        Set(ByVal value As String)
            m_TagCode = value
        End Set
    End Property

    Public Property Task() As Integer
        Get
            Return m_Task
        End Get
        Set(ByVal value As Integer)
            m_Task = value
        End Set
    End Property

    Public Property DateEvent() As DateTime
        Get
            Return m_DateEvent
        End Get
        Set(ByVal value As DateTime)
            m_DateEvent = value
        End Set
    End Property

    Public Property GPSDate() As DateTime
        Get
            Return m_GPSDate
        End Get
        Set(ByVal value As DateTime)
            m_GPSDate = value
        End Set
    End Property

    Public Property Latitude() As String
        Get
            Return m_Latitude
        End Get
        Set(ByVal value As String)
            m_Latitude = value
        End Set
    End Property

    Public Property Longitude() As String
        Get
            Return m_Longitude
        End Get
        Set(ByVal value As String)
            m_Longitude = value
        End Set
    End Property

End Class
