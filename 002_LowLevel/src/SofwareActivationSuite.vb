Option Strict On
Option Explicit On

''' <summary>
''' Validates a three-part suite activation key and, when it passes, decodes licence data from it
''' into the public flag properties. SoftwareActivationStatus first calls ActivationKeyDecrypto with
''' the local ID, then passes cdKey_1, cdKey_2 and cdKey_3 to CheckData. CheckCDKey turns
''' SuiteSerialNumberIsValid's result, together with m_KeyExpired, into an
''' enumSoftwareActivationStatus. Validation reads only the first eight characters of each part and
''' turns each character into its position 0–35 in a private 36-symbol table. It then checks one
''' checksum character per part and subtracts per-part offsets modulo 36 to recover an expiry year
''' and month and several bit fields. The properties are rewritten only after both the checksum and
''' the expiry check pass, so they should be read only after a successful check.
''' </summary>
Public Class SofwareActivationSuite
    Inherits SofwareActivationBase

  ''' <summary>
  ''' Checks if the software is activated or not. Activated means with the correct key and serial number
  ''' </summary>
  Public Function SoftwareActivationStatus(ByVal cdKeyLocalID As String) As enumSoftwareActivationStatus
    '--
    '-- First of all get the customer number the software need and 
    '-- serial number.
    '--
    ActivationKeyDecrypto(cdKeyLocalID)

    '--
    '-- Then activate the software
    '--
    '-- In case that Key1, or Key2 or Key3 is empty. Means
    '-- Key is not equal to serial number, then disable
    '-- this one
    '--
    Return CheckData(cdKey_1, cdKey_2, cdKey_3, cdKeyLocalID)
  End Function

  ''' <summary>
  ''' A passing key always gives OK; m_KeyExpired is read only after a failure, to tell an expired
  ''' key from a malformed one, so any earlier rejection reports CdKeyNotValid unless m_KeyExpired
  ''' is already True.
  ''' </summary>
  Public Overrides Function CheckCDKey(ByVal cdKey1 As String, ByVal cdKey2 As String, ByVal cdKey3 As String) As enumSoftwareActivationStatus
    If SuiteSerialNumberIsValid(cdKey1, cdKey2, cdKey3) Then
      Return enumSoftwareActivationStatus.OK
    Else
      If m_KeyExpired Then
        Return enumSoftwareActivationStatus.PeriodExpired
      Else
        Return enumSoftwareActivationStatus.CdKeyNotValid
      End If
    End If
  End Function

  ''' <summary>
  ''' Builds binary digits by repeated Mod 2 and integer division, prepending each remainder and
  ''' then the last quotient (0 or 1), and left-pads to a multiple of four digits. Example: 5 gives
  ''' "101", padded to "0101"; 0 gives "0000"; 35 gives "100011", padded to "00100011". Inputs 0–15
  ''' thus return four digits and 16–35 return eight, which shifts every Mid position the callers
  ''' read.
  ''' </summary>
  Private Function Int2Bin(ByVal Num As Long) As String
    Dim i As Integer

    'Accepts a long integer value and returns a formatted string representing binary equivalent. 
    Int2Bin = ""
    Dim AccumNum As Long
    Dim NextNum As Long
    Dim BinStr As String = ""
    AccumNum = Num
    Do While AccumNum > 1
      NextNum = AccumNum Mod 2
      BinStr = NextNum & BinStr
      AccumNum = AccumNum \ 2
    Loop
    BinStr = AccumNum & BinStr

    If Len(BinStr) Mod 4 <> 0 Then
      ' * Pad with leading zeros to a multiple of 4 digits
      For i = 1 To 4 - (Len(BinStr) Mod 4)
        BinStr = "0" & BinStr
      Next
    End If
    Int2Bin = BinStr
  End Function

  ''' <summary>
  ''' Returns True only when all three parts pass the checksum and the encoded date has not passed.
  ''' It sets expiryDate and KeyExpired on the expiry paths and, on success, rewrites CustomerNumber
  ''' and every flag property. Any early exit returns the Boolean default False and leaves the
  ''' properties unchanged.
  ''' </summary>
  Private Function SuiteSerialNumberIsValid(ByVal Key1 As String, ByVal Key2 As String, ByVal Key3 As String) As Boolean
    ' Lookup table of 36 distinct single characters. A character's value is its index here, and
    ' sums are reduced modulo 36 back into an index, so changing or reordering an entry changes
    ' the meaning of every issued key. A character missing from the table matches nothing and
    ' counts as 0.
    Dim hash(35) As String
    hash(0) = "T"
    hash(1) = "I"
    hash(2) = "3"
    hash(3) = "G"
    hash(4) = "A"
    hash(5) = "Y"
    hash(6) = "9"
    hash(7) = "N"
    hash(8) = "7"
    hash(9) = "Q"
    hash(10) = "6"
    hash(11) = "F"
    hash(12) = "S"
    hash(13) = "X"
    hash(14) = "M"
    hash(15) = "B"
    hash(16) = "Z"
    hash(17) = "R"
    hash(18) = "H"
    hash(19) = "D"
    hash(20) = "J"
    hash(21) = "4"
    hash(22) = "P"
    hash(23) = "C"
    hash(24) = "W"
    hash(25) = "U"
    hash(26) = "0"
    hash(27) = "K"
    hash(28) = "2"
    hash(29) = "8"
    hash(30) = "E"
    hash(31) = "5"
    hash(32) = "O"
    hash(33) = "1"
    hash(34) = "L"
    hash(35) = "V"

    '* Leave if nothing to parse.
    If Key1 = "" Or Key2 = "" Or Key3 = "" Then
      SuiteSerialNumberIsValid = False
      Exit Function
    End If

    ' Only characters 1–8 of each part are ever read, so anything past the eighth is ignored; this
    ' check guarantees every Mid below returns one character.
    If Len(Key1) < 8 Or Len(Key2) < 8 Or Len(Key3) < 8 Then
      SuiteSerialNumberIsValid = False
      Exit Function
    End If

    ' Key1 must start with this literal prefix, and both of its characters still count toward
    ' Key1's checksum sum.
    If Mid(Key1, 1, 2) <> "SU" Then
      SuiteSerialNumberIsValid = False
      Exit Function
    End If

    'stored data in these
    Dim TEMP_strA_KEY1_9thCharModulo36 As Integer
    Dim TEMP_strB_KEY2_8thCharModulo36 As Integer
    Dim TEMP_strC_KEY3_9thCharModulo36 As Integer

    Dim TEMP_Char_5_USlot_month_VersionNumbers As Integer
    Dim TEMP_Char_8_USlot_month_VersionNumbers As Integer

    Dim Char_5_USlot_month_VersionNumbers As Integer
    Dim Char_8_USlot_month_VersionNumbers As Integer

    Dim Char_7_1_year_VersionNumbers As Integer = 0
    Dim Char_7_2_month_VersionNumbers As Integer = 0
    Dim Char_7_2_year_VersionNumbers As Integer = 0

    Dim i As Integer

    '--
    '-- Temp match used for the sum
    '--
    Dim TEMPEquivKEY1CharacterHashPosNumber As Integer
    Dim TEMPEquivKEY2CharacterHashPosNumber As Integer
    Dim TEMPEquivKEY3CharacterHashPosNumber As Integer

    '--
    '-- Value to check if serial number is valid
    '--
    Dim strEquivKEY1CharacterHash As String
    Dim strEquivKEY2CharacterHash As String
    Dim strEquivKEY3CharacterHash As String

    Dim CharVersionConfigOnlyRENLEREN_YEAR_char As Integer
    Dim CharVersionConfigOnlyRENLEREN_MONTH_char As Integer
    Dim CharVersionConfigOnlyRENLEREN_FIRST_DIGIT_PIN_char As Integer
    Dim CharVersionConfigOnlyRENLEREN_SECOND_DIGIT_PIN_char As Integer
    Dim CharVersionConfigOnlyNANO_LAST_char As Integer


    Dim strCharHASHVersionConfigOnlyRENLEREN_YEAR As String
    Dim strCharHASHVersionConfigOnlyRENLEREN_MONTH As String
    Dim strCharHASHVersionConfigOnlyRENLEREN_FIRST_DIGIT_PIN As String
    Dim strCharHASHVersionConfigOnlyRENLEREN_SECOND_DIGIT_PIN As String
    Dim strCharHASHVersionConfigOnlyNANO_FIRST_FIVE_LAST As String
    Dim strCharHASHVersionConfigOnlyNANO_LAST_CHAR As String
    Dim strCharHASHVersionSSSWITRAK_specific_char As String
    Dim strCharHASHVersionSSSNANO_specific_char As String

    '-- i = to keep
    '-- i2  = searching loops
    Dim i2 As Integer

    '--
    '-- Serial number is a mix of these numbers.
    '-- Lets check it.
    '--
    strCharHASHVersionConfigOnlyRENLEREN_YEAR = Mid(Key2, 3, 1)
    strCharHASHVersionConfigOnlyRENLEREN_MONTH = Mid(Key2, 5, 1)
    strCharHASHVersionConfigOnlyNANO_LAST_CHAR = Mid(Key2, 8, 1)

    strCharHASHVersionConfigOnlyRENLEREN_FIRST_DIGIT_PIN = Mid(Key3, 3, 1)
    strCharHASHVersionConfigOnlyRENLEREN_SECOND_DIGIT_PIN = Mid(Key3, 6, 1)

    strCharHASHVersionConfigOnlyNANO_FIRST_FIVE_LAST = Mid(Key1, 8, 1)
    strCharHASHVersionSSSWITRAK_specific_char = Mid(Key2, 1, 1)
    strCharHASHVersionSSSNANO_specific_char = Mid(Key3, 8, 1)

    ' Checksum pass: each inner scan adds the table index of the matching entry, and because the
    ' entries are distinct each character adds at most once.
    TEMPEquivKEY1CharacterHashPosNumber = 0
    TEMPEquivKEY2CharacterHashPosNumber = 0
    TEMPEquivKEY3CharacterHashPosNumber = 0

    For i = 1 To 8
      For i2 = 0 To 35

        ' i <> 8 keeps the 8th character of Key1 and Key3 out of their sums, and i <> 1 does the
        ' same for Key2's 1st character; these excluded characters are the check characters.
        If i <> 8 Then
          If hash(i2) = Mid(Key1, i, 1) Then
            TEMPEquivKEY1CharacterHashPosNumber = i2 + TEMPEquivKEY1CharacterHashPosNumber
          End If

          If hash(i2) = Mid(Key3, i, 1) Then
            TEMPEquivKEY3CharacterHashPosNumber = i2 + TEMPEquivKEY3CharacterHashPosNumber
          End If
        End If

        If i <> 1 Then
          If hash(i2) = Mid(Key2, i, 1) Then
            TEMPEquivKEY2CharacterHashPosNumber = i2 + TEMPEquivKEY2CharacterHashPosNumber
          End If
        End If
      Next
    Next

    ' Reduces each sum to a table index; e.g. positions summing to 100 give 100 Mod 36 = 28, so
    ' that part's check character must be hash(28).
    TEMPEquivKEY1CharacterHashPosNumber = TEMPEquivKEY1CharacterHashPosNumber Mod 36
    TEMPEquivKEY2CharacterHashPosNumber = TEMPEquivKEY2CharacterHashPosNumber Mod 36
    TEMPEquivKEY3CharacterHashPosNumber = TEMPEquivKEY3CharacterHashPosNumber Mod 36

    strEquivKEY1CharacterHash = hash(TEMPEquivKEY1CharacterHashPosNumber)
    strEquivKEY2CharacterHash = hash(TEMPEquivKEY2CharacterHashPosNumber)
    strEquivKEY3CharacterHash = hash(TEMPEquivKEY3CharacterHashPosNumber)

    ' If any check character differs, the whole block is skipped and the function returns False
    ' with expiry and flags untouched.
    If (Mid(Key1, 8, 1) = strEquivKEY1CharacterHash And _
          Mid(Key2, 1, 1) = strEquivKEY2CharacterHash And _
         Mid(Key3, 8, 1) = strEquivKEY3CharacterHash) Then

      ' Resets the values before the lookup loop, so a character absent from the table decodes to
      ' 0 instead of keeping a stale value.
      TEMP_strA_KEY1_9thCharModulo36 = 0
      TEMP_strB_KEY2_8thCharModulo36 = 0
      TEMP_Char_5_USlot_month_VersionNumbers = 0
      TEMP_Char_8_USlot_month_VersionNumbers = 0
      TEMP_strC_KEY3_9thCharModulo36 = 0
      Char_7_2_year_VersionNumbers = 0
      Char_8_USlot_month_VersionNumbers = 0
      Char_7_1_year_VersionNumbers = 0
      Char_5_USlot_month_VersionNumbers = 0

      CharVersionConfigOnlyRENLEREN_YEAR_char = 0
      CharVersionConfigOnlyRENLEREN_MONTH_char = 0
      CharVersionConfigOnlyNANO_LAST_char = 0
      CharVersionConfigOnlyRENLEREN_FIRST_DIGIT_PIN_char = 0
      CharVersionConfigOnlyRENLEREN_SECOND_DIGIT_PIN_char = 0


      '--****** Retreive key2 information.
      Dim strFirstDigit_MONTH_VersionNumbers_Key2 As String
      Dim strSecondDigit_MONTH_VersionNumbers_Key2 As String
      Dim strThirdDigit_YEAR_VersionNumbers_Key2 As String
      Dim strFourthDigit_YEAR_VersionNumbers_Key2 As String

      ' Data characters are Key2 positions 2, 7, 6 and 4 and Key3 positions 4, 7, 1, 2 and 5. Key2
      ' positions 3, 5 and 8 and Key3 positions 3 and 6 were taken above as offsets.
      strFirstDigit_MONTH_VersionNumbers_Key2 = Mid(Key2, 2, 1)
      strSecondDigit_MONTH_VersionNumbers_Key2 = Mid(Key2, 7, 1)

      strThirdDigit_YEAR_VersionNumbers_Key2 = Mid(Key2, 6, 1)
      strFourthDigit_YEAR_VersionNumbers_Key2 = Mid(Key2, 4, 1)

      '--****** Retreive key3 information.
      Dim strA_1stCharMonth_Key3 As String
      Dim strB_2ndCharMonth_Key3 As String
      Dim strC_ThirdCharYear_Key3 As String
      Dim strD_FourthCharYear_Key3 As String
      Dim strE_5thCharMonth_Key3 As String

      strA_1stCharMonth_Key3 = Mid(Key3, 4, 1)
      strB_2ndCharMonth_Key3 = Mid(Key3, 7, 1)
      strC_ThirdCharYear_Key3 = Mid(Key3, 1, 1)
      strD_FourthCharYear_Key3 = Mid(Key3, 2, 1)
      strE_5thCharMonth_Key3 = Mid(Key3, 5, 1)
      '--*************

      For i = 0 To 35

        '--**** retrieve data Key 2
        If hash(i) = strFirstDigit_MONTH_VersionNumbers_Key2 Then
          TEMP_strA_KEY1_9thCharModulo36 = i
        End If

        If hash(i) = strSecondDigit_MONTH_VersionNumbers_Key2 Then
          TEMP_strB_KEY2_8thCharModulo36 = i
        End If

        If hash(i) = strThirdDigit_YEAR_VersionNumbers_Key2 Then
          TEMP_Char_5_USlot_month_VersionNumbers = i
        End If

        If hash(i) = strFourthDigit_YEAR_VersionNumbers_Key2 Then
          TEMP_Char_8_USlot_month_VersionNumbers = i
        End If

        '--**** retrieve data Key 3
        If hash(i) = strA_1stCharMonth_Key3 Then
          TEMP_strC_KEY3_9thCharModulo36 = i
        End If

        If hash(i) = strB_2ndCharMonth_Key3 Then
          Char_7_2_year_VersionNumbers = i
        End If

        If hash(i) = strC_ThirdCharYear_Key3 Then
          Char_8_USlot_month_VersionNumbers = i
        End If

        If hash(i) = strD_FourthCharYear_Key3 Then
          Char_7_1_year_VersionNumbers = i
        End If

        If hash(i) = strE_5thCharMonth_Key3 Then
          Char_5_USlot_month_VersionNumbers = i
        End If

        If hash(i) = strCharHASHVersionConfigOnlyRENLEREN_YEAR Then
          CharVersionConfigOnlyRENLEREN_YEAR_char = i
        End If

        If hash(i) = strCharHASHVersionConfigOnlyRENLEREN_MONTH Then
          CharVersionConfigOnlyRENLEREN_MONTH_char = i
        End If

        If hash(i) = strCharHASHVersionConfigOnlyNANO_LAST_CHAR Then
          CharVersionConfigOnlyNANO_LAST_char = i
        End If

        If hash(i) = strCharHASHVersionConfigOnlyRENLEREN_FIRST_DIGIT_PIN Then
          CharVersionConfigOnlyRENLEREN_FIRST_DIGIT_PIN_char = i
        End If

        If hash(i) = strCharHASHVersionConfigOnlyRENLEREN_SECOND_DIGIT_PIN Then
          CharVersionConfigOnlyRENLEREN_SECOND_DIGIT_PIN_char = i
        End If

      Next

      '---------------------
      ' adjust for the character in the temphash to the initial hash position

      TEMP_strA_KEY1_9thCharModulo36 = TEMP_strA_KEY1_9thCharModulo36 - CharVersionConfigOnlyRENLEREN_YEAR_char
      If TEMP_strA_KEY1_9thCharModulo36 < 0 Then
        TEMP_strA_KEY1_9thCharModulo36 = TEMP_strA_KEY1_9thCharModulo36 + 36
      End If
      TEMP_strB_KEY2_8thCharModulo36 = TEMP_strB_KEY2_8thCharModulo36 - CharVersionConfigOnlyRENLEREN_MONTH_char
      If TEMP_strB_KEY2_8thCharModulo36 < 0 Then
        TEMP_strB_KEY2_8thCharModulo36 = TEMP_strB_KEY2_8thCharModulo36 + 36
      End If
      TEMP_Char_5_USlot_month_VersionNumbers = TEMP_Char_5_USlot_month_VersionNumbers - CharVersionConfigOnlyNANO_LAST_char
      If TEMP_Char_5_USlot_month_VersionNumbers < 0 Then
        TEMP_Char_5_USlot_month_VersionNumbers = TEMP_Char_5_USlot_month_VersionNumbers + 36
      End If
      TEMP_Char_8_USlot_month_VersionNumbers = TEMP_Char_8_USlot_month_VersionNumbers - CharVersionConfigOnlyRENLEREN_YEAR_char
      If TEMP_Char_8_USlot_month_VersionNumbers < 0 Then
        TEMP_Char_8_USlot_month_VersionNumbers = TEMP_Char_8_USlot_month_VersionNumbers + 36
      End If
      TEMP_strC_KEY3_9thCharModulo36 = TEMP_strC_KEY3_9thCharModulo36 - CharVersionConfigOnlyRENLEREN_FIRST_DIGIT_PIN_char
      If TEMP_strC_KEY3_9thCharModulo36 < 0 Then
        TEMP_strC_KEY3_9thCharModulo36 = TEMP_strC_KEY3_9thCharModulo36 + 36
      End If

      Char_7_2_year_VersionNumbers = Char_7_2_year_VersionNumbers - CharVersionConfigOnlyRENLEREN_SECOND_DIGIT_PIN_char
      If Char_7_2_year_VersionNumbers < 0 Then
        Char_7_2_year_VersionNumbers = Char_7_2_year_VersionNumbers + 36
      End If

      Char_8_USlot_month_VersionNumbers = Char_8_USlot_month_VersionNumbers - CharVersionConfigOnlyRENLEREN_SECOND_DIGIT_PIN_char
      If Char_8_USlot_month_VersionNumbers < 0 Then
        Char_8_USlot_month_VersionNumbers = Char_8_USlot_month_VersionNumbers + 36
      End If

      Char_7_1_year_VersionNumbers = Char_7_1_year_VersionNumbers - CharVersionConfigOnlyRENLEREN_SECOND_DIGIT_PIN_char
      If Char_7_1_year_VersionNumbers < 0 Then
        Char_7_1_year_VersionNumbers = Char_7_1_year_VersionNumbers + 36
      End If

      ' The de-offset Key3 2nd character is a year offset, so the expiry year runs from 2010 to
      ' 2045.
      Char_7_2_month_VersionNumbers = Char_7_1_year_VersionNumbers + 2010

      ' Key3's 5th character, once de-offset, is the expiry month that is compared against
      ' Month(Now).
      Char_5_USlot_month_VersionNumbers = Char_5_USlot_month_VersionNumbers - CharVersionConfigOnlyRENLEREN_FIRST_DIGIT_PIN_char
      If Char_5_USlot_month_VersionNumbers < 0 Then
        Char_5_USlot_month_VersionNumbers = Char_5_USlot_month_VersionNumbers + 36
      End If
      '-------------------

      Dim diff As System.DateTime
      ' diff is the first day after the encoded month, and month 12 rolls over to January of the
      ' next year, e.g. year 2015 month 12 gives 1 Jan 2016. DateTime accepts only months 1–12, so
      ' a decoded month above 12 makes this constructor throw ArgumentOutOfRangeException.
      If Char_5_USlot_month_VersionNumbers = 12 Then
        diff = New System.DateTime(Char_7_2_month_VersionNumbers + 1, 1, 1)
      Else
        diff = New System.DateTime(Char_7_2_month_VersionNumbers, Char_5_USlot_month_VersionNumbers + 1, 1)
      End If

      ' Year 2010 with month 1 is the no-expiry marker: expiryDate becomes DateTime.MaxValue and
      ' the date comparison is skipped.
      If Char_7_2_month_VersionNumbers = 2010 And Char_5_USlot_month_VersionNumbers = 1 Then
        expiryDate = DateTime.MaxValue
        KeyExpired = False

      Else

        ' A key stays valid through its whole encoded month. E.g. year 2015 month 6 passes in June
        ' 2015 but fails from July 2015 on, with expiryDate set to 1 July 2015 and KeyExpired set
        ' True.
        If Year(Now) > Char_7_2_month_VersionNumbers Then
          SuiteSerialNumberIsValid = False
          expiryDate = diff
          KeyExpired = True
          Exit Function
        ElseIf Year(Now) = Char_7_2_month_VersionNumbers Then
          If Month(Now) > Char_5_USlot_month_VersionNumbers Then
            SuiteSerialNumberIsValid = False
            expiryDate = diff
            KeyExpired = True
            Exit Function
          End If
        End If
      End If
      '-------------------

      '--
      '-- Now see which type of product is.
      '-- Since version 1.0.3.0 it is two versions
      '-- Over NaNO. The problem is that NaNO Time 
      '-- Attendance use DB from NaNO thru divition
      '-- and should be checked as NaNO software
      '--
      '-- If digit3 is equal to 10 then it is NaNO
      '-- but if is NaNO 2 means NaNO Time
      '-- Attendance (GuardTour No)
      '--
      '-- If is guard tour we are saving the information
      '-- on the same byte digit8 in the same register
      '-- where Time Attendance.
      '-- If there is that information.
      '-- So the way to enter is thru seal number
      If (TEMP_Char_8_USlot_month_VersionNumbers = 2 Or TEMP_Char_8_USlot_month_VersionNumbers = 10) Then
        CustomerNumber = 10
      Else
        If TEMP_Char_5_USlot_month_VersionNumbers = 1 Then
          CustomerNumber = 0    'Vehicles
        Else
          CustomerNumber = 1        'Rest
        End If
      End If

      '-- Skip Version selection
      '-- is the one from time attendance
      If TEMP_Char_8_USlot_month_VersionNumbers >= 8 Then
        boolSkipActivation = True
      Else
        boolSkipActivation = False
      End If

      Dim b As String = ""

      ' Reads bits of the de-offset Key2 2nd value at Mid positions 1, 3 and 4. For 5, "0101"
      ' gives guard tour off, the NaNo-only config off and the RenleRen-only config on. For values
      ' 16 and up the string is eight digits, so position 1 is always a padding zero.
      b = Int2Bin(TEMP_strA_KEY1_9thCharModulo36)
      If Mid(b, 1, 1) = "1" Then
        boolGuardTourEnabled = True
      Else
        boolGuardTourEnabled = False
      End If
      If Mid(b, 3, 1) = "1" Then
        boolOnlyConfigVersionNaNo = True
      Else
        boolOnlyConfigVersionNaNo = False
      End If
      If Mid(b, 4, 1) = "1" Then
        boolOnlyConfigVersionRenleRen = True
      Else
        boolOnlyConfigVersionRenleRen = False
      End If

      ' Uses the same scheme for the de-offset Key2 7th value: position 4 sets time attendance,
      ' position 2 the SSS NaNo version and position 1 the SSS RenleRen version.
      b = Int2Bin(TEMP_strB_KEY2_8thCharModulo36)
      If Mid(b, 4, 1) = "1" Then
        boolTimeAttendanceEnabled = True
      Else
        boolTimeAttendanceEnabled = False
      End If
      If Mid(b, 2, 1) = "1" Then
        boolSSSVersionNaNo = True
      Else
        boolSSSVersionNaNo = False
      End If
      If Mid(b, 1, 1) = "1" Then
        boolSSSVersionRenleRen = True
      Else
        boolSSSVersionRenleRen = False
      End If

      ' Enable all I was saving on BinaryString
      b = Int2Bin(TEMP_strC_KEY3_9thCharModulo36)
      b &= Int2Bin(Char_7_2_year_VersionNumbers)
      b &= Int2Bin(Char_8_USlot_month_VersionNumbers)

      If Mid(b, 1, 1) = "1" Then
        boolProximEnabled = True
      Else
        boolProximEnabled = False
      End If
      If Mid(b, 3, 1) = "1" Then
        boolXTermEnabled = True
      Else
        boolXTermEnabled = False
      End If
      If Mid(b, 5, 1) = "1" Then
        boolMiniEnabled = True
      Else
        boolMiniEnabled = False
      End If
      If Mid(b, 7, 1) = "1" Then
        boolRenleRenEnabled = True
      Else
        boolRenleRenEnabled = False
      End If
      If Mid(b, 9, 1) = "1" Then
        boolMMDEnabled = True
      Else
        boolMMDEnabled = False
      End If
      If Mid(b, 11, 1) = "1" Then
        boolNaNoEnabled = True
      Else
        boolNaNoEnabled = False
      End If
      If Mid(b, 12, 1) = "1" Then
        boolMiniMDEnabled = True
      Else
        boolMiniMDEnabled = False
      End If

      '--
      '-- Temp hack to pass it as the winview extended version is and
      '-- open i have to define how should I charge it.
      '--
      If boolOnlyConfigVersionRenleRen = True Then
        boolGuardTourEnabled = False
        boolTimeAttendanceEnabled = False
        CustomerNumber = 1
        boolProximEnabled = False
        boolXTermEnabled = False
        boolRenleRenEnabled = True
        boolMiniEnabled = False
        boolMMDEnabled = False
        boolMiniMDEnabled = False
        boolNaNoEnabled = False
      ElseIf boolOnlyConfigVersionNaNo = True Then
        boolGuardTourEnabled = False
        boolTimeAttendanceEnabled = False
        CustomerNumber = 1
        boolProximEnabled = False
        boolXTermEnabled = False
        boolRenleRenEnabled = False
        boolMiniEnabled = False
        boolMMDEnabled = False
        boolMiniMDEnabled = False
        boolNaNoEnabled = True
      ElseIf boolSSSVersionRenleRen = True Then
        boolGuardTourEnabled = True
        boolTimeAttendanceEnabled = False
        CustomerNumber = 1
        boolProximEnabled = False
        boolXTermEnabled = False
        boolRenleRenEnabled = True
        boolMiniEnabled = False
        boolMMDEnabled = False
        boolMiniMDEnabled = False
        boolNaNoEnabled = False
      ElseIf boolSSSVersionNaNo = True Then
        boolGuardTourEnabled = False
        boolTimeAttendanceEnabled = True
        CustomerNumber = 1
        boolProximEnabled = False
        boolXTermEnabled = True
        boolRenleRenEnabled = True
        boolMiniEnabled = False
        boolMMDEnabled = False
        boolMiniMDEnabled = False
        boolNaNoEnabled = True
      End If

      ' Reached only when the checksum matched and the date check either passed or was skipped.
      SuiteSerialNumberIsValid = True

    End If

  End Function

#Region "NEW"

#Region "Private"

  '------ Soon must be by adding more devices from this point
  Private m_CustomerNumber As Integer = 0

  ''' <summary>
  ''' Device and feature flags all start False and are rewritten together only by a successful
  ''' SuiteSerialNumberIsValid, so a failed check leaves whatever an earlier successful check set.
  ''' </summary>
  Private m_boolSkipActivation As Boolean = False
  Private m_boolProximEnabled As Boolean = False
  Private m_boolXTermEnabled As Boolean = False
  Private m_boolMiniEnabled As Boolean = False
  Private m_boolRenleRenEnabled As Boolean = False
  Private m_boolMMDEnabled As Boolean = False
  Private m_boolMiniMDEnabled As Boolean = False
  Private m_boolNaNoEnabled As Boolean = False
  Private m_boolGuardTourEnabled As Boolean = False
  Private m_boolTimeAttendanceEnabled As Boolean = False

  ''' <summary>
  ''' Version selectors decoded from Key2 bits; if any is True, SuiteSerialNumberIsValid overrides
  ''' the device flags with a fixed set.
  ''' </summary>
  Private m_boolOnlyConfigVersionRenleRen As Boolean = False
  Private m_boolOnlyConfigVersionNaNo As Boolean = False
  Private m_boolSSSVersionRenleRen As Boolean = False
  Private m_boolSSSVersionNaNo As Boolean = False

#End Region

#Region "Public"

  ''' <summary>
  ''' Each property passes straight through to its field with a public setter, so a value set from
  ''' outside replaces the decoded one until the next successful validation.
  ''' </summary>
  Public Property boolSkipActivation() As Boolean
    Get
      Return m_boolSkipActivation
    End Get
    Set(ByVal Value As Boolean)
      m_boolSkipActivation = Value
    End Set
  End Property

  Public Property boolProximEnabled() As Boolean
    Get
      Return m_boolProximEnabled
    End Get
    Set(ByVal Value As Boolean)
      m_boolProximEnabled = Value
    End Set
  End Property

  Public Property boolXTermEnabled() As Boolean
    Get
      Return m_boolXTermEnabled
    End Get
    Set(ByVal Value As Boolean)
      m_boolXTermEnabled = Value
    End Set
  End Property

  Public Property boolMiniEnabled() As Boolean
    Get
      Return m_boolMiniEnabled
    End Get
    Set(ByVal Value As Boolean)
      m_boolMiniEnabled = Value
    End Set
  End Property

  Public Property boolRenleRenEnabled() As Boolean
    Get
      Return m_boolRenleRenEnabled
    End Get
    Set(ByVal Value As Boolean)
      m_boolRenleRenEnabled = Value
    End Set
  End Property

  Public Property boolMMDEnabled() As Boolean
    Get
      Return m_boolMMDEnabled
    End Get
    Set(ByVal Value As Boolean)
      m_boolMMDEnabled = Value
    End Set
  End Property

  Public Property boolMiniMDEnabled() As Boolean
    Get
      Return m_boolMiniMDEnabled
    End Get
    Set(ByVal Value As Boolean)
      m_boolMiniMDEnabled = Value
    End Set
  End Property

  Public Property boolNaNoEnabled() As Boolean
    Get
      Return m_boolNaNoEnabled
    End Get
    Set(ByVal Value As Boolean)
      m_boolNaNoEnabled = Value
    End Set
  End Property

  ''' <summary>
  ''' Decoded from position 1 of the Key2 2nd value, then forced by the override block: True for SSS
  ''' RenleRen and False for the other three overrides.
  ''' </summary>
  Public Property boolGuardTourEnabled() As Boolean
    Get
      Return m_boolGuardTourEnabled
    End Get
    Set(ByVal Value As Boolean)
      m_boolGuardTourEnabled = Value
    End Set
  End Property

  ''' <summary>
  ''' Decoded from position 4 of the Key2 7th value; of the override blocks, only SSS NaNo forces it
  ''' True.
  ''' </summary>
  Public Property boolTimeAttendanceEnabled() As Boolean
    Get
      Return m_boolTimeAttendanceEnabled
    End Get
    Set(ByVal Value As Boolean)
      m_boolTimeAttendanceEnabled = Value
    End Set
  End Property

  Public Property boolOnlyConfigVersionRenleRen() As Boolean
    Get
      Return m_boolOnlyConfigVersionRenleRen
    End Get
    Set(ByVal Value As Boolean)
      m_boolOnlyConfigVersionRenleRen = Value
    End Set
  End Property

  Public Property boolOnlyConfigVersionNaNo() As Boolean
    Get
      Return m_boolOnlyConfigVersionNaNo
    End Get
    Set(ByVal Value As Boolean)
      m_boolOnlyConfigVersionNaNo = Value
    End Set
  End Property

  Public Property boolSSSVersionRenleRen() As Boolean
    Get
      Return m_boolSSSVersionRenleRen
    End Get
    Set(ByVal Value As Boolean)
      m_boolSSSVersionRenleRen = Value
    End Set
  End Property

  Public Property boolSSSVersionNaNo() As Boolean
    Get
      Return m_boolSSSVersionNaNo
    End Get
    Set(ByVal Value As Boolean)
      m_boolSSSVersionNaNo = Value
    End Set
  End Property

  ''' <summary>
  ''' Every override block sets this to 1, whatever the Key2 values decoded.
  ''' </summary>
  Public Property CustomerNumber() As Integer
    Get
      Return m_CustomerNumber
    End Get
    Set(ByVal Value As Integer)
      m_CustomerNumber = Value
    End Set
  End Property

#End Region

#End Region

End Class
