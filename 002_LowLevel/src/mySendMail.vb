' Sends one email over SMTP from values that callers set on the public properties. SendMail first
' runs validateField, which reports the first missing required value. It then builds a MailMessage
' with sender, recipient, subject, priority, body, attachments and CC/BCC. It also builds an
' SmtpClient with host, port, optional credentials and SSL. Any exception while building or
' sending becomes InvioNonAvvenuto, so callers get a status code rather than an exception. The
' fields persist between calls, so one instance can send several messages with the same server
' settings.
Imports System.Net
Imports System.Net.Mail

Public Class mySendMail

    ''' <summary>
    ''' Every text field starts empty. validateField treats an empty recipient, sender or server as
    ''' missing. An empty CC, CCN, subject, body or display name is allowed.
    ''' </summary>
    Private m_Email_Destinatario As String = ""
    Private m_Email_Mittente As String = ""
    Private m_NomeDaVisualizzare As String = ""
    Private m_CC As String = ""
    Private m_CCN As String = ""
    Private m_OggettoMail As String = ""
    Private m_TestoMail As String = ""
    ''' <summary>
    ''' Any value other than High or Low, including the field's default when never set, is sent as
    ''' Normal priority.
    ''' </summary>
    Private m_Priorita As enumPriorityMail
    ''' <summary>
    ''' Starts as an empty list. SendMail also accepts Nothing here, because it checks for Nothing
    ''' before adding attachments.
    ''' </summary>
    Private m_Allegati As New List(Of String)

    Private m_ServerSMTP As String = ""
    ''' <summary>
    ''' Zero counts as missing, and validateField rejects it before any connection is tried.
    ''' </summary>
    Private m_PortaSMTP As Integer = 0

    ''' <summary>
    ''' When True, validateField requires both UserSMTP and PwdSMTP to be non-empty.
    ''' </summary>
    Private m_RichiestaAutenticazione As Boolean = False
    Private m_UserSMTP As String = ""
    Private m_PwdSMTP As String = ""

    Private m_RichiestaConnessioneProtetta As Boolean = False

    ''' <summary>
    ''' validateField runs before any object is built, so a missing field never opens a connection,
    ''' and its status is returned unchanged. Failures after that point come back as
    ''' InvioNonAvvenuto.
    ''' </summary>
    Public Function SendMail() As EnumSendMail

        If validateField() <> EnumSendMail.DatiOK Then Return validateField()

        Try
            Using mMsg As New MailMessage

            ' MailAddress throws FormatException on a malformed sender, and the Catch turns that
            ' into InvioNonAvvenuto.
            mMsg.From = New MailAddress(m_Email_Mittente, m_NomeDaVisualizzare)
            ' To.Add reads the string as a comma-separated address list. CC and CCN below each
            ' become one MailAddress, so they take a single address.
            mMsg.To.Add(m_Email_Destinatario)
            mMsg.Subject = m_OggettoMail
            Select Case m_Priorita
                Case enumPriorityMail.High
                    mMsg.Priority = MailPriority.High
                Case enumPriorityMail.Low
                    mMsg.Priority = MailPriority.Low
                Case Else
                    mMsg.Priority = MailPriority.Normal
            End Select
            mMsg.Body = m_TestoMail

            If Not m_Allegati Is Nothing AndAlso m_Allegati.Count > 0 Then
                Dim strAttachment As String
                For Each strAttachment In m_Allegati
                    ' Each path is opened as a file attachment, and a missing or unreadable file
                    ' throws, which abandons the whole send. Disposing the message at End Using
                    ' also disposes these attachments and releases the files.
                    mMsg.Attachments.Add(New System.Net.Mail.Attachment(strAttachment))
                Next
            End If

            If m_CC <> "" Then mMsg.CC.Add(New MailAddress(m_CC))
            If m_CCN <> "" Then mMsg.Bcc.Add(New MailAddress(m_CCN))

            ' The client is created with the host only; port, credentials and SSL are all set on
            ' it before Send.
            Using smtp As New System.Net.Mail.SmtpClient(m_ServerSMTP)
            smtp.UseDefaultCredentials = False

            ' The flag is set first and Credentials after it. The later assignment replaces the
            ' credential the flag put there, so the given user and password are the ones in
            ' effect.
            If m_RichiestaAutenticazione Then
                smtp.UseDefaultCredentials = True
                smtp.Credentials = New NetworkCredential(m_UserSMTP, m_PwdSMTP)
            End If

            ' SSL is only ever switched on here; otherwise the client keeps its default of off.
            If Me.m_RichiestaConnessioneProtetta Then smtp.EnableSsl = True

            smtp.Port = m_PortaSMTP
            smtp.Send(mMsg)
            End Using
            End Using


        Catch ex As Exception
            ' Exceptions from address parsing, attachment loading and the SMTP exchange all end
            ' here, and the exception detail is not kept.
            Return EnumSendMail.InvioNonAvvenuto
        End Try

    End Function

    ''' <summary>
    ''' Checks in a fixed order (recipient, sender, server, port, then credentials) and returns only
    ''' the first failure. For example, with both recipient and server empty, the result is
    ''' EmailDestinatarioMancante.
    ''' </summary>
    Private Function validateField() As EnumSendMail

        If m_Email_Destinatario = "" Then Return EnumSendMail.EmailDestinatarioMancante
        If m_Email_Mittente = "" Then Return EnumSendMail.EmailMittenteMancante
        If m_ServerSMTP = "" Then Return EnumSendMail.ServerSMTPMancante

        Try
            If m_PortaSMTP = 0 Then Return EnumSendMail.PortaSMTPErrataOMancante
        Catch ex As Exception
            Return EnumSendMail.PortaSMTPErrataOMancante
        End Try

        ' Credentials are checked only when authentication is requested, and either an empty user
        ' or an empty password alone fails.
        If m_RichiestaAutenticazione AndAlso (m_UserSMTP = "" Or m_PwdSMTP = "") Then Return EnumSendMail.UserAndPasswordSMTPMancanti
        Return EnumSendMail.DatiOK

    End Function

    Public Property Email_Destinatario() As String
        Get
            Return m_Email_Destinatario
        End Get
        Set(ByVal Value As String)
            m_Email_Destinatario = Value
        End Set
    End Property

    Public Property Email_Mittente() As String
        Get
            Return m_Email_Mittente
        End Get
        Set(ByVal Value As String)
            m_Email_Mittente = Value
        End Set
    End Property

    Public Property NomeDaVisualizzare() As String
        Get
            Return m_NomeDaVisualizzare
        End Get
        Set(ByVal Value As String)
            m_NomeDaVisualizzare = Value
        End Set
    End Property

    Public Property CC() As String
        Get
            Return m_CC
        End Get
        Set(ByVal Value As String)
            m_CC = Value
        End Set
    End Property

    Public Property CCN() As String
        Get
            Return m_CCN
        End Get
        Set(ByVal Value As String)
            m_CCN = Value
        End Set
    End Property


    Public Property OggettoMail() As String
        Get
            Return m_OggettoMail
        End Get
        Set(ByVal Value As String)
            m_OggettoMail = Value
        End Set
    End Property

    Public Property TestoMail() As String
        Get
            Return m_TestoMail
        End Get
        Set(ByVal Value As String)
            m_TestoMail = Value
        End Set
    End Property


    Public Property Priorita() As enumPriorityMail
        Get
            Return m_Priorita
        End Get
        Set(ByVal Value As enumPriorityMail)
            m_Priorita = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands back the live list, so callers can add paths to it directly instead of
    ''' assigning a new list.
    ''' </summary>
    Public Property Allegati() As List(Of String)
        Get
            Return m_Allegati
        End Get
        Set(ByVal Value As List(Of String))
            m_Allegati = Value
        End Set
    End Property

    Public Property ServerSMTP() As String
        Get
            Return m_ServerSMTP
        End Get
        Set(ByVal Value As String)
            m_ServerSMTP = Value
        End Set
    End Property

    Public Property PortaSMTP() As Integer
        Get
            Return m_PortaSMTP
        End Get
        Set(ByVal Value As Integer)
            m_PortaSMTP = Value
        End Set
    End Property

    Public Property RichiestaAutenticazione() As Boolean
        Get
            Return m_RichiestaAutenticazione
        End Get
        Set(ByVal Value As Boolean)
            m_RichiestaAutenticazione = Value
        End Set
    End Property

    Public Property UserSMTP() As String
        Get
            Return m_UserSMTP
        End Get
        Set(ByVal Value As String)
            m_UserSMTP = Value
        End Set
    End Property

    Public Property PwdSMTP() As String
        Get
            Return m_PwdSMTP
        End Get
        Set(ByVal Value As String)
            m_PwdSMTP = Value
        End Set
    End Property

    Public Property RichiestaConnessioneProtetta() As Boolean
        Get
            Return m_RichiestaConnessioneProtetta
        End Get
        Set(ByVal Value As Boolean)
            m_RichiestaConnessioneProtetta = Value
        End Set
    End Property

End Class
