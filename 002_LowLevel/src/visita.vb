''' <summary>
''' Decodes a received SMS, given as a hex PDU string, into an SMS_Message. Decod stores the text in
''' pduMessage and calls the get functions in PDU order: service center, first octet, sender
''' address, timestamp, then user data length and text. Each get function consumes its field from
''' the front, so that order must be kept. DecodeASCII unpacks the 7-bit text with the hex and
''' binary helpers, and a concatenation header is read when the first octet flags one. Because
''' pduMessage is shared state, one instance should decode one PDU at a time.
''' </summary>
Public Class PDU_Management

    ''' <summary>
    ''' Holds the hex text still to be parsed. Each get function cuts its own field off the front.
    ''' </summary>
    Private pduMessage As String = ""

    ''' <summary>
    ''' Returns IncompleteMessage as soon as the remaining text is too short for the next field.
    ''' Fields already decoded stay in sms.
    ''' </summary>
    Public Function Decod(ByVal pdu As String, ByRef sms As SMS_Message) As EnumPDUDecod

        ' Every output field is reset first, so an early return never leaves values from a
        ' previous message. A PartsNumber and PartOfMessage of 1 mark a single message.
        pduMessage = pdu
        sms.Message = ""
        sms.TimeStamp = ""
        sms.ReceivingDate = Nothing
        sms.ServiceCenter = ""
        sms.PhoneNumber = ""
        sms.ID_MultipleMessage = ""
        sms.PartsNumber = 1
        sms.PartOfMessage = 1

        Dim TP_OctetMsg As String
        Dim OctetMsg As Integer
        Dim SeptetMsg As Integer
        Dim fieldValue As String

        fieldValue = getServiceCenter()
        If fieldValue Is Nothing Then Return EnumPDUDecod.IncompleteMessage
        sms.ServiceCenter = fieldValue
        If pduMessage.Length < 2 Then Return EnumPDUDecod.IncompleteMessage
        ' The first PDU octet is kept as two hex digits for the header-indicator test after the
        ' text is decoded.
        TP_OctetMsg = pduMessage.Substring(0, 2)
        pduMessage = pduMessage.Substring(2)
        fieldValue = getPhoneNumber()
        If fieldValue Is Nothing Then Return EnumPDUDecod.IncompleteMessage
        sms.PhoneNumber = fieldValue
        fieldValue = getTimeStamp()
        If fieldValue Is Nothing Then Return EnumPDUDecod.IncompleteMessage
        sms.TimeStamp = fieldValue
        sms.ReceivingDate = getReceiveDate(sms.TimeStamp)

        If pduMessage.Length < 2 Then Return EnumPDUDecod.IncompleteMessage
        ' The user data length counts 7-bit characters, and the octets needed are septets × 7 / 8
        ' rounded up. Example: 10 septets are 70 bits, and 70 \ 8 = 8 with a remainder, so 9
        ' octets; 160 septets give exactly 140.
        SeptetMsg = CInt("&H" & pduMessage.Substring(0, 2))
        OctetMsg = (SeptetMsg * 7) \ 8
        If (SeptetMsg * 7) Mod 8 > 0 Then OctetMsg = OctetMsg + 1
        pduMessage = pduMessage.Substring(2)

        ' Decode Message, cut to the declared septets: seven spare bits in the last octet would
        ' otherwise give one more character.
        sms.Message = Left(DecodeASCII(pduMessage.Substring(0)), SeptetMsg)

        'E' un messaggio multiplo?
        '&H42 -> 7'. bit
        '     -> ci deve essere anche il user data header
        If Mid(Right("00000000" & DecodeHexToBin(TP_OctetMsg), 8), 2, 1) = "1" Then

            Dim ss As String = ""

            ' A concatenated part needs at least 12 hex digits of header and 7 decoded characters
            ' to strip.
            If pduMessage.Length < 12 OrElse sms.Message.Length < 7 Then Return EnumPDUDecod.IncompleteMessage

            ' Skips the header length, element id and element length octets, then reads the
            ' reference, total and sequence octets. Example: header '050003A70201' gives ID 'A7',
            ' 2 parts, part 1.
            ss = pduMessage.Substring(6, 6)
            sms.ID_MultipleMessage = ss.Substring(0, 2)
            sms.PartsNumber = CInt("&H" & ss.Substring(2, 2))
            sms.PartOfMessage = CInt("&H" & ss.Substring(4, 2))

            ' The 6 header octets plus one fill bit make exactly 7 septets, which DecodeASCII
            ' turned into 7 characters. Those characters are dropped from the text here.
            sms.Message = sms.Message.Substring(7)

        End If

        ' The check runs after decoding, so a short PDU still returns IncompleteMessage with
        ' whatever text it held. The division is floating, so an odd digit counts as half an
        ' octet.
        If pduMessage.Length / 2 < OctetMsg Then
            Return EnumPDUDecod.IncompleteMessage
        End If

        Return EnumPDUDecod.OK

    End Function

    ''' <summary>
    ''' The first octet gives the address length in octets, type octet included, and is doubled here
    ''' to hex digits. Type 91 gets a leading plus. Example: '059121436587' gives '+12345678'; a
    ''' padded odd number such as '91214365F7' is cut at the F to '+1234567'.
    ''' </summary>
    Private Function getServiceCenter() As String

        Dim Len_SCA, TempServiceCenter As String
        Dim Len_ServiceCenter As Integer
        Dim ServiceCenter As String

        ' ServiceCenter section
        If pduMessage.Length < 2 Then Return Nothing
        Len_ServiceCenter = CInt("&H" & pduMessage.Substring(0, 2)) * 2
        If pduMessage.Length < 2 + Len_ServiceCenter Then Return Nothing
        Len_SCA = pduMessage.Substring(2, Len_ServiceCenter)
        TempServiceCenter = ""

        If Len_SCA.Length >= 2 AndAlso Len_SCA.Substring(0, 2) = "91" Then
            ServiceCenter = "+" & RotateOctets(Len_SCA.Substring(2))
        Else
            ServiceCenter = RotateOctets(Len_SCA)
        End If

        If ServiceCenter.IndexOf("F") > 0 Then ServiceCenter = ServiceCenter.Substring(0, ServiceCenter.IndexOf("F"))

        ' Removes the length octet and the whole address, so the next step starts at the PDU's
        ' first octet.
        pduMessage = pduMessage.Substring(2 + Len_ServiceCenter)

        Return ServiceCenter

    End Function

    Private Function getPhoneNumber() As String

        Dim Len_SCA As String
        Dim Len_PhoneNumber As Integer
        Dim PhoneNumber, TempPhoneNumber As String

        ' Phone Number section
        If pduMessage.Length < 2 Then Return Nothing
        ' The first octet counts digits, rounded up here to whole octets, plus 2 for the type octet.
        Len_PhoneNumber = ((CInt("&H" & pduMessage.Substring(0, 2)) + 1) \ 2) * 2 + 2
        ' Needs the address plus the four hex digits after it, which are skipped unread (the
        ' protocol identifier and coding scheme octets in the PDU layout). Example: 11 digits give
        ' (12 \ 2) × 2 + 2 = 14 hex digits.
        If pduMessage.Length < 2 + Len_PhoneNumber + 4 Then Return Nothing
        Len_SCA = pduMessage.Substring(2, Len_PhoneNumber)
        TempPhoneNumber = ""

        ' The computed length is never below 2, so the type octet can be read without a further
        ' check.
        If Len_SCA.Substring(0, 2) = "91" Then
            PhoneNumber = "+" & RotateOctets(Len_SCA.Substring(2))
        Else
            PhoneNumber = RotateOctets(Len_SCA)
        End If

        If PhoneNumber.IndexOf("F") > 0 Then PhoneNumber = PhoneNumber.Substring(0, PhoneNumber.IndexOf("F"))
        pduMessage = pduMessage.Substring(2 + Len_PhoneNumber + 4)

        Return PhoneNumber

    End Function

    Private Function getTimeStamp() As String

        ' The timestamp is always seven octets, 14 hex digits.
        If pduMessage.Length < 14 Then Return Nothing
        Dim tStamp As String = DecodeSCTS(pduMessage.Substring(0, 14))
        pduMessage = pduMessage.Substring(14)
        Return tStamp

    End Function

    ''' <summary>
    ''' An empty stamp gives the default Date. Any other text must keep the dd/MM/yy HH:mm:ss form
    ''' that DecodeSCTS writes, or ParseExact throws.
    ''' </summary>
    Private Function getReceiveDate(ByVal ts As String) As Date
        If ts = "" Then
            Return Nothing
        Else
            ' Drops " +N GMT" and reads the rest as day/month/year under any culture.
            Return Date.ParseExact(ts.Substring(0, ts.IndexOf("+") - 1), "dd/MM/yy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End If
    End Function

    ''' <summary>
    ''' Swaps the two digits of each octet, the semi-octet order used for numbers and dates.
    ''' Example: '2143' becomes '1234'. With an odd length, the last digit is dropped.
    ''' </summary>
    Private Function RotateOctets(ByVal Octets As String) As String

        Dim i As Integer
        Dim Temp As String = ""

        For i = 1 To Octets.Length - 1 Step 2
            Temp = Temp & Octets.Substring(i, 1) & Octets.Substring(i - 1, 1)
        Next

        Return Temp

    End Function

    ''' <summary>
    ''' Turns a two-digit hex octet into eight binary digits, high bit first. The low digit is
    ''' converted first and the high digit then prepended. Example: '4A' becomes '0100' &amp; '1010'
    ''' = '01001010'.
    ''' </summary>
    Private Function DecodeHexToBin(ByVal HexValue As String) As String

        'HexValue è un numero di due cifre
        Dim Temp As String
        Dim imax As Long
        Temp = ""
        imax = 0

        calcolo("&H" & HexValue.Substring(1, 1), Temp)
        calcolo("&H" & HexValue.Substring(0, 1), Temp)

        Return Temp

    End Function
    ''' <summary>
    ''' Prepends the four low bits of x to temp, lowest bit first, so the finished nibble reads high
    ''' bit first.
    ''' </summary>
    Private Sub calcolo(ByVal x As Long, ByRef temp As String)

        For i = 1 To 4
            temp = (x Mod 2) & temp
            x = x \ 2
        Next

    End Sub

    ''' <summary>
    ''' Reads a string of binary digits with the rightmost digit as bit 0. Example: '1101000' is 64
    ''' + 32 + 8 = 104.
    ''' </summary>
    Private Function DecodeBinToDec(ByVal BinValue As String) As Long
        'hmmmm... long long binary values :(

        Dim Decimals As Long = 0
        Dim imax As Long

        imax = 0

        For i As Integer = BinValue.Length To 1 Step -1
            Decimals = Decimals + CLng(BinValue.Substring(i - 1, 1)) * (2 ^ imax)
            imax = imax + 1
        Next

        Return Decimals

    End Function

    ''' <summary>
    ''' The seven octets are year, month, day, hour, minute, second and zone, each with swapped
    ''' digits, and the output is ordered day/month/year. Example: '21305101325480' gives '15/03/12
    ''' 10:23:45 +2 GMT'.
    ''' </summary>
    Private Function DecodeSCTS(ByVal Octets As String) As String

        Dim ts As String

        ts = RotateOctets(Octets.Substring(4, 2)) & "/"
        ts = ts & RotateOctets(Octets.Substring(2, 2)) & "/"
        ts = ts & RotateOctets(Octets.Substring(0, 2)) & " "

        ts = ts & RotateOctets(Octets.Substring(6, 2)) & ":"
        ts = ts & RotateOctets(Octets.Substring(8, 2)) & ":"
        ts = ts & RotateOctets(Octets.Substring(10, 2)) & " "

        ' The zone counts quarter hours in swapped decimal digits. For example, "21" swaps to "12",
        ' and 12 \ 4 gives "+3 GMT".
        ts = ts & "+" & Val(RotateOctets(Octets.Substring(12, 2))) \ 4 & " GMT"

        Return ts

    End Function

    ''' <summary>
    ''' Unpacks 7-bit packed text. Each octet's low bits, joined with the bits left over from the
    ''' previous octet, form one character. Every seventh octet leaves a whole 7-bit group, which is
    ''' emitted as an extra character. Example: 'E8329BFD06' decodes to 'hello'.
    ''' </summary>
    Private Function DecodeASCII(ByVal Octets As String) As String

        Dim Temp As String = ""
        Dim mGruppo As Long
        Dim LLLL7, Gruppo_ As String
        Dim RestoGruppo_, ASCIIChr As String

        ' mGruppo is the octet's position k in a seven-octet cycle. Octet k gives its low 8 − k
        ' bits to the current character and keeps its high k bits for the next one.
        mGruppo = 1
        LLLL7 = ""
        Gruppo_ = ""
        RestoGruppo_ = ""
        ASCIIChr = ""

        For counter = 1 To Octets.Length - 1 Step 2

            Temp = DecodeHexToBin(Octets.Substring(counter - 1, 2))

            If ((mGruppo + 1) Mod 8) <> 0 Then
                LLLL7 = Temp.Substring((mGruppo + 1) Mod 8 - 1)
                Gruppo_ = Temp.Substring(0, (mGruppo + 1) Mod 8 - 1)
            Else
                LLLL7 = Temp.Substring(7)
                Gruppo_ = Temp.Substring(0, 7)
            End If

            ' The current octet's low bits form the high part of the character, and the previous
            ' octet's leftover bits form its low part.
            ASCIIChr = ASCIIChr & Chr(DecodeBinToDec(LLLL7 & RestoGruppo_))
            RestoGruppo_ = Gruppo_

            If RestoGruppo_.Length = 7 Then
                ASCIIChr = ASCIIChr & Chr(DecodeBinToDec(RestoGruppo_))
                RestoGruppo_ = ""
                ' The extra step skips the count that would land on a multiple of 8, so the next
                ' octet starts a fresh cycle exactly like the first.
                mGruppo = mGruppo + 1
            End If

            mGruppo = mGruppo + 1

        Next

        Return ASCIIChr

    End Function


End Class

''' <summary>
''' Plain holder for one decoded SMS. Decod resets every property before filling it, so the defaults
''' here matter only for instances not yet passed to Decod.
''' </summary>
Public Class SMS_Message

    Private m_Message As String = ""
    Public Property Message() As String
        Get
            Return m_Message
        End Get
        Set(ByVal Value As String)
            m_Message = Value
        End Set
    End Property

    Private m_TimeStamp As String = ""
    Public Property TimeStamp() As String
        Get
            Return m_TimeStamp
        End Get
        Set(ByVal Value As String)
            m_TimeStamp = Value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the default Date until Decod reads a timestamp.
    ''' </summary>
    Private m_ReceivingDate As Date
    Public Property ReceivingDate() As Date
        Get
            Return m_ReceivingDate
        End Get
        Set(ByVal Value As Date)
            m_ReceivingDate = Value
        End Set
    End Property


    Private m_ServiceCenter As String = ""
    Public Property ServiceCenter() As String
        Get
            Return m_ServiceCenter
        End Get
        Set(ByVal Value As String)
            m_ServiceCenter = Value
        End Set
    End Property

    Private m_PhoneNumber As String = ""
    Public Property PhoneNumber() As String
        Get
            Return m_PhoneNumber
        End Get
        Set(ByVal Value As String)
            m_PhoneNumber = Value
        End Set
    End Property

    Private m_ID_MultipleMessage As String = ""
    ''' <summary>
    ''' Se il sms è multiplo, tutti i messaggi minsieme a loro parte hanno lo stesso ID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ID_MultipleMessage() As String
        Get
            Return m_ID_MultipleMessage
        End Get
        Set(ByVal Value As String)
            m_ID_MultipleMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' In caso di tipo di documento multiplo contiene il numero delle parti di cui si compone il messaggio multiplo
    ''' Se minore o uguale a 1 il messaggio non è multiplo
    ''' </summary>
    ''' <remarks></remarks>
    Private m_PartsNumber As Integer = 0
    Public Property PartsNumber() As Integer
        Get
            Return m_PartsNumber
        End Get
        Set(ByVal Value As Integer)
            m_PartsNumber = Value
        End Set
    End Property

    ''' <summary>
    '''In caso di messaggio multiplo contiene il numero che identifica la parte di messaggio a cui appartiene
    ''' </summary>
    ''' <remarks></remarks>
    Private m_PartOfMessage As Integer = 0
    Public Property PartOfMessage() As Integer
        Get
            Return m_PartOfMessage
        End Get
        Set(ByVal Value As Integer)
            m_PartOfMessage = Value
        End Set
    End Property


End Class
