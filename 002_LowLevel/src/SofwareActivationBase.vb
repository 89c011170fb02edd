''' <summary>
''' Keeps three key parts and a local machine identifier, packs them into a reversible encoded
''' string and unpacks it again. ActivationKeyCrypto pads each part to 8 characters, appends the ID
''' and encodes the result. ActivationKeyDecrypto reverses this into the protected fields using the
''' same fixed-width layout. CheckData first asks the overridable CheckCDKey for a status. Only if
''' that status is OK does it decode the activation key and compare the decoded ID with
''' ut.MyComputerLocalID().
''' </summary>
Public Class SofwareActivationBase
    ''' <summary>
    ''' Packing and unpacking both split the string at multiples of this width.
    ''' </summary>
    Private maxLenK As Integer = 8
    Protected m_cdkey_1 As String = ""
    Protected m_cdkey_2 As String = ""
    Protected m_cdkey_3 As String = ""
    Protected m_localID As String = ""
    Protected m_MaxDevice As Integer = 0
    Protected m_expiryDate As DateTime = DateTime.MaxValue
    Protected m_KeyExpired As Boolean = False


    ''' <summary>
    ''' Parts shorter than 8 are space-padded so the ID always starts at character 25. A part longer
    ''' than 8 would shift every later field, so parts must not exceed 8 characters.
    ''' </summary>
    Public Function ActivationKeyCrypto(cdKey_1 As String, cdKey_2 As String, cdKey_3 As String, localID As String) As String
        Dim s As String = ""
        s = s & cdKey_1.PadRight(maxLenK, " "c)
        s = s & cdKey_2.PadRight(maxLenK, " "c)
        s = s & cdKey_3.PadRight(maxLenK, " "c)
        s = s & localID

        Return MyCripto(s)
    End Function

    Public Function CheckData(cdKey_1 As String, cdKey_2 As String, cdKey_3 As String, activationKey As String) As enumSoftwareActivationStatus
        ' Any status other than OK is returned unchanged, so the activation key is decoded only
        ' after the key parts pass.
        Dim cdKeyStatus As enumSoftwareActivationStatus = CheckCDKey(cdKey_1, cdKey_2, cdKey_3)
        Select Case cdKeyStatus
            Case enumSoftwareActivationStatus.OK
            Case Else
                Return cdKeyStatus
        End Select

        ' Decoding overwrites m_cdkey_1 to m_cdkey_3 and m_localID. The localID property read next
        ' therefore returns the ID decoded here.
        Call ActivationKeyDecrypto(activationKey)

        If ut.MyComputerLocalID() <> localID Then
            Return enumSoftwareActivationStatus.ActivationKeyNotValid
        End If

        Return enumSoftwareActivationStatus.OK

    End Function
    ''' <summary>
    ''' Without an override, this returns the enum's zero value. SofwareActivation supplies the real
    ''' check.
    ''' </summary>
    Public Overridable Function CheckCDKey(cdKey1 As String, cdKey2 As String, cdKey3 As String) As enumSoftwareActivationStatus

    End Function

    ''' <summary>
    ''' Each input character becomes two: a random digit from '0' to '8' followed by the transformed
    ''' character. The output is therefore twice as long, and the same input encodes differently on
    ''' each call.
    ''' </summary>
    Private Function MyCripto(s As String) As String
        Dim s1 As String = ""
        Dim r As New Random
        For i As Integer = 0 To s.Length - 1
            s1 += Chr(r.Next(48, 57))
            s1 += transform(s.Substring(i, 1), 0)
        Next
        Return s1
    End Function

    ''' <summary>
    ''' Keeps only the odd indices, dropping the random digits, and transforms each kept character
    ''' back. For example, "3B5A" decodes to "C@".
    ''' </summary>
    Private Function MyDecripto(s As String) As String
        Dim s1 As String = ""
        For i As Integer = 0 To s.Length - 1
            If i Mod 2 = 1 Then
                s1 += transform(s.Substring(i, 1), 1)
            End If
        Next
        Return s1
    End Function

    ''' <summary>
    ''' For codes from '0' to 'Y', each even code swaps with the next odd one: 'A' (65) becomes '@'
    ''' (64), and 'B' (66) becomes 'C' (67). Other codes, such as space, pass through unchanged.
    ''' Applying the swap twice restores the character.
    ''' </summary>
    Private Function transform(c As String, senso As Integer) As String
        Dim cc As Integer = Asc(c)
        If cc < Asc("0") Then
            Return c
        End If
        If cc > Asc("Y") Then
            Return c
        End If
        If cc Mod 2 = 0 Then
            Return Chr(cc + 1)
        End If
        Return Chr(cc - 1)
    End Function


    ''' <summary>
    ''' The fields are cleared first, so a short string leaves the later parts empty. Each
    ''' 8-character slice is taken only when fully present, and the ID is whatever follows character
    ''' 24. Padding spaces are kept in the decoded key parts.
    ''' </summary>
    Protected Sub ActivationKeyDecrypto(ActivationKeyCrypted As String)
        Dim s As String

        s = MyDecripto(ActivationKeyCrypted)
        m_cdkey_1 = ""
        m_cdkey_2 = ""
        m_cdkey_3 = ""
        m_localID = ""

        If s.Length >= (maxLenK * 1) Then
            m_cdkey_1 = s.Substring(maxLenK * 0, maxLenK)
        End If
        If s.Length >= (maxLenK * 2) Then
            m_cdkey_2 = s.Substring(maxLenK * 1, maxLenK)
        End If
        If s.Length >= (maxLenK * 3) Then
            m_cdkey_3 = s.Substring(maxLenK * 2, maxLenK)
        End If
        If s.Length > (maxLenK * 3) Then
            m_localID = s.Substring(maxLenK * 3)
        End If
    End Sub

    ''' <summary>
    ''' CheckData reads this property right after decoding to get the ID it compares.
    ''' </summary>
    Public Property localID As String
        Get
            Return m_localID
        End Get
        Set(value As String)
            m_localID = value
        End Set
    End Property

    Public Property cdKey_1 As String
        Get
            Return m_cdkey_1
        End Get
        Set(value As String)
            m_cdkey_1 = value
        End Set
    End Property
    Public Property cdKey_2 As String
        Get
            Return m_cdkey_2
        End Get
        Set(value As String)
            m_cdkey_2 = value
        End Set
    End Property
    Public Property cdKey_3 As String
        Get
            Return m_cdkey_3
        End Get
        Set(value As String)
            m_cdkey_3 = value
        End Set
    End Property
    Public Property MaxDevice As Integer
        Get
            Return m_MaxDevice
        End Get
        Set(value As Integer)
            m_MaxDevice = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to DateTime.MaxValue. The subclass check overwrites it only for keys that never
    ''' expire or that have expired.
    ''' </summary>
    Public Property expiryDate As DateTime
        Get
            Return m_expiryDate
        End Get
        Set(value As DateTime)
            m_expiryDate = value
        End Set
    End Property

    Public Property KeyExpired As Boolean
        Get
            Return m_KeyExpired
        End Get
        Set(value As Boolean)
            m_KeyExpired = value
        End Set
    End Property
End Class
