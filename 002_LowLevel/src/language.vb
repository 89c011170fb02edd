''' <summary>
''' Turns numeric message ids into text in a chosen language. LanguageManager reads either one INI
''' file per language through the Windows GetPrivateProfileString call, or a single XML file held in
''' a Lingue_Table whose columns are language codes; the XML is loaded on the first lookup and kept
''' in memory. Languages keeps one shared LanguageManager, creates an English one on
''' RTS_Language.xml when none has been set, and turns empty results into "!!!". Lingue_DB edits
''' such XML files and appends Italian entries under the next free numeric id.
''' </summary>
Public Class LanguageManager
	Private eLanguageMode As enumLanguageMode
	Private eLanguage As enumLanguage
	Private Const MaxLenTrString As Integer = 500
	Private dtLang As New Lingue_Table
	Private rowLang() As DataRow
#Region "Functions/Subs"
	Public Sub New(ByVal eMode As enumLanguageMode, ByVal eLang As enumLanguage, ByVal sPathFile As String)
		eLanguageMode = eMode
		eLanguage = eLang
		m_PathResourceFile = sPathFile
	End Sub
	Public Function GetString(ByVal strId As String) As String
		Try
			strId = Replace(strId, "@", "")
			If Not IsNumeric(strId) Then Return ""
			If eLanguageMode <> enumLanguageMode.XMLfile Then
				Return IniRead("TRANSLATIONS", "@" & strId & "@")
			Else
				Return XMLread(strId)
			End If
		Catch ex As Exception
			Return ""
		End Try
	End Function
	''' <summary>
	''' The language picks the file under m_PathResourceFile, which is used here as a folder:
	''' italian gives lang_IT.INI, french gives lang_FR.INI, and any other language gives
	''' lang_EN.INI. The API returns the number of characters it copied into the 500-character
	''' buffer. A 12-character text gives iLen 12 and Substring(0, 12), while a missing key with the
	''' empty default gives 0 and an empty string.
	''' </summary>
	Private Function IniRead(ByVal Section As String, ByVal Key As String, Optional ByVal lpDefault As String = "", Optional ByVal bRaiseError As Boolean = False) As String
		Dim sBuffer As String = New String(" ", MaxLenTrString)
		Const strException As String = ""
		Dim PathIniFile As String = ""
		Select Case eLanguage
			Case enumLanguage.italian
				PathIniFile = m_PathResourceFile & "\lang_IT.INI"
			Case enumLanguage.french
				PathIniFile = m_PathResourceFile & "\lang_FR.INI"
			Case Else
				PathIniFile = m_PathResourceFile & "\lang_EN.INI"
		End Select
		Dim iLen As Integer = GetPrivateProfileString(Section, Key, lpDefault, sBuffer, sBuffer.Length, PathIniFile)
		If iLen = 0 Then Return strException
		Return sBuffer.Substring(0, iLen)
	End Function
	''' <summary>
	''' Here m_PathResourceFile is the XML file itself. It is read only while the table is empty, so
	''' later changes to the file are not seen by this instance. The first row whose id matches
	''' supplies the column chosen by SelectColumn; a missing id or a failed read leaves the empty
	''' string.
	''' </summary>
	Private Function XMLread(ByVal Key As String) As String
		XMLread = ""
		Try
			If dtLang.Rows.Count = 0 Then
				dtLang.ReadXml(m_PathResourceFile)
			End If
			rowLang = dtLang.Select("id='" & Key & "'")
			If rowLang.Length > 0 Then
				XMLread = rowLang(0)(SelectColumn(eLanguage))
			End If
		Catch ex As Exception
		End Try
	End Function
       ''' <summary>
       ''' Same lookup as XMLread, but for the language passed in rather than the instance language.
       ''' It reads the XML whatever LanguageMode is set to.
       ''' </summary>
       Function ForcedGetMessage(ByVal Key As String, ByVal e As enumLanguage) As String
           ForcedGetMessage = ""
           Try
               If dtLang.Rows.Count = 0 Then
                   dtLang.ReadXml(m_PathResourceFile)
               End If
               rowLang = dtLang.Select("id='" & Key & "'")
               If rowLang.Length > 0 Then
                   ForcedGetMessage = rowLang(0)(SelectColumn(e))
               End If
           Catch ex As Exception
           End Try
       End Function
       ''' <summary>
       ''' Maps each language to its Lingue_Table column; any value not listed falls back to "en".
       ''' </summary>
       Private Function SelectColumn(ByVal e As enumLanguage) As String
           Select Case e
               Case enumLanguage.italian
                   Return "it"
               Case enumLanguage.english
                   Return "en"
               Case enumLanguage.french
                   Return "fr"
               Case enumLanguage.spanish
                   Return "es"
               Case enumLanguage.german
                   Return "de"
               Case enumLanguage.greek
                   Return "gk"
               Case Else
                   Return "en"
           End Select
       End Function
       ''' <summary>
       ''' Reads the en column without loading the file, so it finds text only after GetString or
       ''' ForcedGetMessage has filled dtLang.
       ''' </summary>
       Public Function XMLDefaultMessage(ByVal Key As String) As String
           XMLDefaultMessage = ""
           Try
               rowLang = dtLang.Select("id='" & Key & "'")
               If rowLang.Length > 0 Then
                   XMLDefaultMessage = rowLang(0)("en")
               End If
           Catch ex As Exception
           End Try
       End Function


	Private Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

	Private Declare Auto Function WritePrivateProfileString Lib "kernel32.dll" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

#End Region
#Region "Properties"
	Private m_PathResourceFile As String
	Public Property PathResourceFile() As String
		Get
			Return m_PathResourceFile
		End Get
		Set(ByVal Value As String)
			m_PathResourceFile = Value
		End Set
	End Property
	Public Property language() As enumLanguage
		Get
			Return Me.eLanguage
		End Get
		Set(ByVal Value As enumLanguage)
			Me.eLanguage = Value
		End Set
	End Property
	Public Property LanguageMode() As enumLanguageMode
		Get
			Return Me.eLanguageMode
		End Get
		Set(ByVal Value As enumLanguageMode)
			eLanguageMode = Value
		End Set
	End Property
#End Region
End Class

''' <summary>
''' Lman is shared by the whole process. Each Settings call replaces it with a new XMLfile-mode
''' manager, which drops the table the old one had cached.
''' </summary>
Public Class Languages
	Public Shared Lman As LanguageManager
	Shared Sub Settings(ByVal language As enumLanguage, ByVal fullFileName As String)
		Lman = Nothing
		Lman = New LanguageManager(enumLanguageMode.XMLfile, language, fullFileName)
	End Sub
	Shared Sub Settings(ByVal language As enumLanguage)
		Lman = Nothing
		' Looks for RTS_Language.xml in the folder returned by PathAssembly.
		Lman = New LanguageManager(enumLanguageMode.XMLfile, language, PathAssembly() + "\RTS_Language.xml")
	End Sub
	''' <summary>
	''' When Settings has never run, an English manager is created on first use. Empty results
	''' become "!!!" so that missing texts stay visible on screen.
	''' </summary>
	Shared Function GetMessage(ByVal id As String) As String
		If Lman Is Nothing Then
			Settings(enumLanguage.english)
		End If
		GetMessage = Lman.GetString(id)
		If GetMessage = "" Then GetMessage = "!!!"
	End Function
	''' <summary>
	''' A Nothing manager is replaced by the shared one, which this call first resets to English,
	''' replacing whatever manager was shared before.
	''' </summary>
	Shared Function GetMessage(ByVal MyLman As LanguageManager, ByVal id As String) As String
		If MyLman Is Nothing Then
			Settings(enumLanguage.english)
			MyLman = Lman
		End If
		GetMessage = MyLman.GetString(id)
		If GetMessage = "" Then GetMessage = "!!!"
	End Function
	''' <summary>
	''' Unlike GetMessage, a Nothing manager returns "!!!" and leaves the shared Lman untouched.
	''' </summary>
	Shared Function GetMessageWeb(ByVal MyLman As LanguageManager, ByVal id As String) As String
		If MyLman Is Nothing Then Return "!!!"
		GetMessageWeb = MyLman.GetString(id)
		If GetMessageWeb = "" Then GetMessageWeb = "!!!"
	End Function
End Class

Public Class Lingue_DB
	Public Sub LoadFromXML(ByVal dt As Lingue_Table, ByVal XMLfileName As String)
		dt.Clear()
		If My.Computer.FileSystem.FileExists(XMLfileName) Then
			dt.ReadXml(XMLfileName)
		End If
	End Sub
	Public Sub SaveXML(ByVal dt As Lingue_Table, ByVal XMLfileName As String)
		dt.WriteXml(XMLfileName)
	End Sub
	''' <summary>
	''' The new entry gets the highest id plus one (ids 1, 7 and 3 give 8), with only its it column
	''' filled. The file is then saved and the new id is returned as text. A missing or empty file
	''' gives id "1".
	''' </summary>
	Public Function AddItalianResource(ByVal XMLfileName As String, ByVal ITresource As String) As String
		Dim dt As New Lingue_Table
		LoadFromXML(dt, XMLfileName)
		Dim maxID As Integer = getMaxID(dt)
		Dim Nuovo As String = (maxID + 1).ToString.Trim
		Dim NewRow As Lingue_Row = dt.NewRow
		NewRow.id = Nuovo
		NewRow.it = ITresource
		dt.AddLingue(NewRow)
		SaveXML(dt, XMLfileName)
		Return Nuovo
	End Function
	''' <summary>
	''' Each id is converted to Integer, so a non-numeric id throws; a table with no rows gives 0.
	''' </summary>
	Public Function getMaxID(ByVal dt As Lingue_Table) As Integer
		Dim max As Integer = 0
		Dim r As Lingue_Row
		For Each r In dt.Rows
			If CType(r.id, Integer) > max Then
				max = CType(r.id, Integer)
			End If
		Next
		getMaxID = max
	End Function
End Class

Public Class Lingue_Table
	Inherits MyTable(Of Lingue_Row)
	Private m_ErrorMessage As String
	Public Sub New()
		MyBase.New("Lingue")
	End Sub
	Public Sub New(ByVal tableName As String)
		MyBase.New(tableName)
	End Sub
	Protected Friend Overrides Sub DefineSchema()
		Me.Columns.Add("id", GetType(String))
		Me.Columns.Add("it", GetType(String))
		Me.Columns.Add("en", GetType(String))
		Me.Columns.Add("fr", GetType(String))
		Me.Columns.Add("es", GetType(String))
		Me.Columns.Add("de", GetType(String))
		Me.Columns.Add("gk", GetType(String))
		' A unique id column makes adding or reading a duplicate id throw, so a lookup by id
		' matches at most one row.
		Me.Columns("id").Unique = True
	End Sub
	''' <summary>
	''' The row is added before the check so that a failed check can remove it again and throw with
	''' ErrorMessage.
	''' </summary>
	Public Sub AddLingue(ByVal r As Lingue_Row)
		Me.Rows.Add(r)
		If Not CheckIntegrity(r) Then
			Rows.Remove(r)
			Throw New Exception(ErrorMessage)
		End If
	End Sub
	Public Function CheckIntegrity(ByVal r As Lingue_Row) As Boolean
		m_ErrorMessage = ""
		CheckIntegrity = True
	End Function
	Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
		Return New Lingue_Row(builder)
	End Function
	Public ReadOnly Property ErrorMessage() As String
		Get
			Return m_ErrorMessage
		End Get
	End Property
End Class

Public Class Lingue_Row
	Inherits DataRow
	Public Sub New(ByVal rb As DataRowBuilder)
		MyBase.New(rb)
	End Sub
	Public Property id() As String
		Get
			Return CType(Me.Item("id"), String)
		End Get
		Set(ByVal Value As String)
			Me.Item("id") = Value
		End Set
	End Property
	Public Property it() As String
		Get
			Return CType(Me.Item("it"), String)
		End Get
		Set(ByVal Value As String)
			Me.Item("it") = Value
		End Set
	End Property
	Public Property en() As String
		Get
			Return CType(Me.Item("en"), String)
		End Get
		Set(ByVal Value As String)
			Me.Item("en") = Value
		End Set
	End Property
	Public Property fr() As String
		Get
			Return CType(Me.Item("fr"), String)
		End Get
		Set(ByVal Value As String)
			Me.Item("fr") = Value
		End Set
	End Property
	Public Property es() As String
		Get
			Return CType(Me.Item("es"), String)
		End Get
		Set(ByVal Value As String)
			Me.Item("es") = Value
		End Set
	End Property
	Public Property de() As String
		Get
			Return CType(Me.Item("de"), String)
		End Get
		Set(ByVal Value As String)
			Me.Item("de") = Value
		End Set
	End Property
	Public Property gk() As String
		Get
			Return CType(Me.Item("gk"), String)
		End Get
		Set(ByVal Value As String)
			Me.Item("gk") = Value
		End Set
	End Property
End Class
