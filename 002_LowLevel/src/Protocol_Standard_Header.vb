''' <summary>
''' Supplies the fields that Protocol_Standard.BuildHeader writes: serial number, firmware, period,
''' SIM number, and the display flag and date format that together choose the date-mode digit.
''' </summary>
Public Class Protocol_Standard_Header
    Private m_SerialNumber As String
    Private m_Firmware As Double
    Private m_Period As Integer
    Private m_Display As Boolean
    Private m_DateFormat As EnumDateFormat
    Private m_SIMNumber As String

    Public Sub New()
        ' BuildHeader takes the first seven characters, so this empty default must be replaced by
        ' a serial number at least that long, or Substring throws.
        m_SerialNumber = ""
        m_Firmware = 0.0
        ' The default period of 1 is written as "0001".
        m_Period = 1
        m_Display = False
        ' With UTC and Display False, the header's date-mode digit is 0.
        m_DateFormat = EnumDateFormat.UTC
        m_SIMNumber = ""
    End Sub

    Public Property SerialNumber() As String
        Get
            Return m_SerialNumber
        End Get
        Set(ByVal value As String)
            m_SerialNumber = value
        End Set
    End Property

    Public Property Firmware() As Double
        Get
            Return m_Firmware
        End Get
        Set(ByVal value As Double)
            m_Firmware = value
        End Set
    End Property

    Public Property Period() As Integer
        Get
            Return m_Period
        End Get
        Set(ByVal value As Integer)
            m_Period = value
        End Set
    End Property

    Public Property Display() As Boolean
        Get
            Return m_Display
        End Get
        Set(ByVal value As Boolean)
            m_Display = value
        End Set
    End Property

    Public Property DateFormat() As EnumDateFormat
        Get
            Return m_DateFormat
        End Get
        Set(ByVal value As EnumDateFormat)
            m_DateFormat = value
        End Set
    End Property

    Public Property SIMNUmber() As String
        Get
            Return m_SIMNumber
        End Get
        Set(ByVal value As String)
            m_SIMNumber = value
        End Set
    End Property
End Class
