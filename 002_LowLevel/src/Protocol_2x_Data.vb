''' <summary>
''' Holds one Protocol 2.x record as plain properties with no validation.
''' Protocol_2x.BuildSinglePacket reads TagCode and DateEvent for every record, AlarmType only for
''' alarms, and Task with ReadingType only for readings.
''' </summary>
Public Class Protocol_2x_Data
    Private m_AlarmType As enumSTDProt_AlarmType
    Private m_ReadingType As enumSTDProt_ReadingType
    ''' <summary>
    ''' With no constructor this stays Nothing until it is set, and BuildSinglePacket calls PadLeft
    ''' on it directly, so it must be set before building.
    ''' </summary>
    Private m_TagCode As String
    Private m_Task As Integer
    Private m_DateEvent As DateTime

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
End Class
