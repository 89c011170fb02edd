' Typed DataTables describe a list of files with their versions and a set of update settings.
' Update_Manager works out which files an installation must download. Each table overrides
' NewRowFromBuilder so that NewRow yields its typed row, and the typed row's properties read and
' write columns by name. Update_Manager fills File_Table lists from a folder scan or an XML file,
' and CompareList merges a client list and a server list into the files to fetch. The ExeToCheck
' names gathered by AllExeToChecktToList feed CheckProcess and CalculateZipToDownload. The
' settings table is loaded from XML and saved back to XML the same way.
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core


#Region "DataBase dei file"
Public Class File_Table
    Inherits MyTable(Of File_Row)

    ''' <summary>
    ''' The parameterless constructor names the table File, which is also the element name
    ''' DataTable.ReadXml and WriteXml use for its rows.
    ''' </summary>
    Public Sub New()
        MyBase.New("File")
    End Sub
    Public Sub New(ByVal tableName As String)
        MyBase.New(tableName)
    End Sub

    ''' <summary>
    ''' The column names added here are the ones that LoadFromGenericDataTable, CopyRow and the
    ''' File_Row properties read by name. Renaming one here means renaming it in all of them.
    ''' </summary>
    Protected Friend Overrides Sub DefineSchema()
        Columns.Add("isProgram", GetType(Boolean))
        Columns.Add("FileName", GetType(String))
        Columns.Add("FileVersion", GetType(String))
        Columns.Add("SubFolder", GetType(String))
        Columns.Add("ExeToCheck", GetType(String))
        Columns.Add("UsedInRTS", GetType(Boolean))
        Columns.Add("UsedInRTS_Analyzer", GetType(Boolean))
    End Sub

    ''' <summary>
    ''' Clears the table, then copies each row of an untyped DataTable column by column. The source
    ''' must have all seven columns with non-null values, because each value is assigned through a
    ''' typed property.
    ''' </summary>
    Public Sub LoadFromGenericDataTable(ByVal dt As DataTable)

        Me.Clear()
        Dim r1 As File_Row

        For Each r As DataRow In dt.Rows
            r1 = NewRow()

            r1.isProgram = r("isProgram")
            r1.FileName = r("FileName")
            r1.FileVersion = r("FileVersion")
            r1.SubFolder = r("SubFolder")
            r1.ExeToCheck = r("ExeToCheck")
            r1.UsedInRTS = r("UsedInRTS")
            r1.UsedInRTS_Analyzer = r("UsedInRTS_Analyzer")

            Me.AddFile(r1)
        Next

    End Sub

    Public Sub AddFile(ByVal r As File_Row)
        Rows.Add(r)
    End Sub

    Public Function CheckIntegrity(ByVal r As File_Row) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Overriding this makes NewRow return File_Row instances, which the typed properties and the
    ''' File_Row loops in Update_Manager depend on.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As System.Data.DataRowBuilder) _
        As System.Data.DataRow
        Return New File_Row(builder)
    End Function

    ''' <summary>
    ''' Merges the ExeToCheck names of every row into one list without repeats, in first-seen order.
    ''' Only program rows contribute. Example: rows holding 'RTS.exe,rts_analyzer.exe' and 'rts.exe'
    ''' give rts.exe, rts_analyzer.exe.
    ''' </summary>
    Public Function AllExeToChecktToList() As List(Of String)
        Dim retList As New List(Of String)
        For Each fr As File_Row In Rows
            For Each item As String In fr.ExeToChecktToList
                If Not retList.Contains(item) Then
                    retList.Add(item)
                End If
            Next
        Next
        Return retList
    End Function

End Class

Public Class File_Row
    Inherits DataRow

    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub

    Public Property isProgram() As Boolean
        Get
            Return CBool(Me("isProgram"))
        End Get
        Set(ByVal Value As Boolean)
            Me("isProgram") = Value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return CStr(Me("FileName"))
        End Get
        Set(ByVal Value As String)
            Me("FileName") = Value
        End Set
    End Property
    Public Property FileVersion() As String
        Get
            Return CStr(Me("FileVersion"))
        End Get
        Set(ByVal Value As String)
            Me("FileVersion") = Value
        End Set
    End Property
    Public Property SubFolder() As String
        Get
            Return CStr(Me("SubFolder"))
        End Get
        Set(ByVal Value As String)
            Me("SubFolder") = Value
        End Set
    End Property
    Public Property UsedInRTS() As Boolean
        Get
            Return CBool(Me("UsedInRTS"))
        End Get
        Set(ByVal Value As Boolean)
            Me("UsedInRTS") = Value
        End Set
    End Property
    Public Property UsedInRTS_Analyzer() As Boolean
        Get
            Return CBool(Me("UsedInRTS_Analyzer"))
        End Get
        Set(ByVal Value As Boolean)
            Me("UsedInRTS_Analyzer") = Value
        End Set
    End Property
    Public Property ExeToCheck() As String
        Get
            Return CStr(Me("ExeToCheck"))
        End Get
        Set(ByVal Value As String)
            Me("ExeToCheck") = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the comma-separated ExeToCheck names in lower case without repeats. A non-program
    ''' row or a blank field gives an empty list. The pieces are split on commas only and not
    ''' trimmed. Example: 'RTS.exe,rts.exe' gives a single entry, rts.exe.
    ''' </summary>
    Public Function ExeToChecktToList() As List(Of String)
        Dim retList As New List(Of String)

        If isProgram AndAlso ExeToCheck.Trim <> "" Then
            Dim ar() As String = ExeToCheck.Split(",")

            For Each itm As String In ar
                If Not retList.Contains(itm.ToLower) Then
                    retList.Add(itm.ToLower)
                End If
            Next
        End If

        Return retList
    End Function

End Class
#End Region

#Region "DataBase Update Config"
Public Class Update_Config_Table
    Inherits MyTable(Of Update_Config_Row)

    Public Sub New()
        MyBase.New("Update_Config")
    End Sub
    Public Sub New(ByVal tableName As String)
        MyBase.New(tableName)
    End Sub

    Protected Friend Overrides Sub DefineSchema()
        Columns.Add("DownloadFolder", GetType(String))
        Columns.Add("RTSInstallationPath", GetType(String))
        Columns.Add("DownloadFileTableXMLName", GetType(String))
        Columns.Add("Language", GetType(Integer))
    End Sub

    Public Sub AddUpdate_Config(ByVal r As Update_Config_Row)
        Rows.Add(r)
    End Sub

    Public Function CheckIntegrity(ByVal r As Update_Config_Row) As Boolean
        Return True
    End Function
    Protected Overrides Function NewRowFromBuilder(ByVal builder As System.Data.DataRowBuilder) _
        As System.Data.DataRow
        Return New Update_Config_Row(builder)
    End Function

End Class

Public Class Update_Config_Row
    Inherits DataRow

    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub


    Public Property DownloadFolder() As String
        Get
            Return CStr(Me("DownloadFolder"))
        End Get
        Set(ByVal Value As String)
            Me("DownloadFolder") = Value
        End Set
    End Property
    Public Property RTSInstallationPath() As String
        Get
            Return CStr(Me("RTSInstallationPath"))
        End Get
        Set(ByVal Value As String)
            Me("RTSInstallationPath") = Value
        End Set
    End Property
    Public Property DownloadFileTableXMLName() As String
        Get
            Return CStr(Me("DownloadFileTableXMLName"))
        End Get
        Set(ByVal Value As String)
            Me("DownloadFileTableXMLName") = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as an Integer column and exposed as enumLanguage, converting in both directions.
    ''' </summary>
    Public Property Language() As enumLanguage
        Get
            Return CInt(Me("Language"))
        End Get
        Set(ByVal Value As enumLanguage)
            Me("Language") = CInt(Value)
        End Set
    End Property

End Class
#End Region

''' <summary>
''' Keeps no state of its own; each method works only on the tables, lists and paths it is given.
''' </summary>
Public Class Update_Manager
    ''' <summary>
    ''' Fills dtResult in three passes. The first adds client files whose server copy is newer. The
    ''' second adds server programs missing on the client but tied to a client exe. The third adds
    ''' every non-program server row. Rows are copied, so dtResult stays separate from both input
    ''' tables.
    ''' </summary>
    Public Sub CompareList(ByVal dtClientList As File_Table, ByVal dtServerList As File_Table, _
    ByRef dtResult As File_Table)

        ' Clearing first means dtResult holds only this comparison's rows, whatever it held
        ' before.
        dtResult.Clear()
        For Each f_Client As File_Row In dtClientList.Rows
            Dim ar As File_Row() = dtServerList.Select("filename=" & Apici(f_Client.FileName))

            If ar.Length > 0 Then
                ' Only the first server row with a matching name is compared. Nothing is added
                ' when the server version is equal or older. Two version texts compare as versions,
                ' anything else (an empty version, "1, 3, 0, 0") as text.
                Dim serverVersion As Version = Nothing, clientVersion As Version = Nothing
                Dim newer As Boolean = ar(0).FileVersion.Trim > f_Client.FileVersion.Trim
                If Version.TryParse(ar(0).FileVersion.Trim, serverVersion) AndAlso Version.TryParse(f_Client.FileVersion.Trim, clientVersion) Then newer = serverVersion > clientVersion
                If newer Then
                    Dim r As File_Row = dtResult.NewRow
                    CopyRow(ar(0), r)

                    ' Rows from the first pass are marked as programs, whatever the server row
                    ' says.
                    r.isProgram = True

                    dtResult.AddFile(r)
                End If
            End If
        Next


        Dim aggiungere As Boolean
        For Each f_Server As File_Row In dtServerList.Rows
            If f_Server.isProgram = True Then
                If dtClientList.Select("filename=" & Apici(f_Server.FileName)).Length = 0 Then
                    ' aggiungere is declared outside the loop, so it must be reset for each server
                    ' row before the checks.
                    aggiungere = False
                    ' A blank ExeToCheck adds the program unconditionally. Otherwise it is added
                    ' only when at least one listed exe is already in the client list. Example:
                    ' ExeToCheck 'rts.exe,rts_analyzer.exe' with a client list holding rts.exe
                    ' adds the row.
                    If f_Server.ExeToCheck.Trim = "" Then
                        aggiungere = True
                    Else
                        For Each f As String In f_Server.ExeToChecktToList
                            If dtClientList.Select("filename=" & Apici(f)).Length > 0 Then
                                aggiungere = True
                                Exit For
                            End If
                        Next
                    End If

                    If aggiungere Then
                        Dim r As File_Row = dtResult.NewRow
                        CopyRow(f_Server, r)
                        dtResult.AddFile(r)
                    End If

                End If
            End If
        Next

        ' Non-program server rows are added on every comparison, whether or not the client already
        ' has them.
        For Each f_Server As File_Row In dtServerList.Rows

            If f_Server.isProgram = False Then
                Dim r As File_Row = dtResult.NewRow
                CopyRow(f_Server, r)
                dtResult.AddFile(r)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies all seven columns one by one, because a DataRow belongs to one table and cannot be
    ''' added to another. The target must therefore come from the destination table's NewRow.
    ''' </summary>
    Private Sub CopyRow(ByRef rSource As File_Row, ByVal rTarget As File_Row)
        rTarget.isProgram = rSource.isProgram
        rTarget.FileName = rSource.FileName
        rTarget.FileVersion = rSource.FileVersion
        rTarget.ExeToCheck = rSource.ExeToCheck
        rTarget.SubFolder = rSource.SubFolder
        rTarget.UsedInRTS = rSource.UsedInRTS
        rTarget.UsedInRTS_Analyzer = rSource.UsedInRTS_Analyzer

    End Sub

    ''' <summary>
    ''' Names are compared case-insensitively against Process.ProcessName, which carries no file
    ''' extension. Each matching process adds its name once, so two running instances give two
    ''' entries. An empty check list gives an empty result.
    ''' </summary>
    Public Function CheckProcess(ByVal checkList As List(Of String)) As List(Of String)

        Dim ret As New List(Of String)

        For Each p As Process In System.Diagnostics.Process.GetProcesses
            For Each s As String In checkList
                If p.ProcessName.ToLower = s.ToLower Then
                    ret.Add(p.ProcessName)
                    Exit For
                End If
            Next
        Next p

        Return ret
    End Function

    ''' <summary>
    ''' Scans only the top level of the folder for dll, exe and ocx files. Each file is recorded as
    ''' a program with its resource file version and an empty subfolder.
    ''' </summary>
    Public Sub LoadFileTableFromComputer(ByVal dt As File_Table, ByVal path As String)
        Dim r As File_Row
        dt.Clear()

        Dim ar() As String = {"*.dll", "*.exe", "*.ocx"}
        For Each s As String In My.Computer.FileSystem.GetFiles(path, FileIO.SearchOption.SearchTopLevelOnly, ar)
            Dim fInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(s)
            r = dt.NewRow
            r.isProgram = True
            r.FileName = fInfo.Name
            ' ExeToCheck, UsedInRTS and UsedInRTS_Analyzer are not set here. Until they are
            ' filled, their typed getters throw on DBNull.
            ' A file with no version resource gets an empty version, as ToglieNull would give.
            r.FileVersion = If(FileVersionInfo.GetVersionInfo(s).FileVersion, "")
            r.SubFolder = ""

            dt.AddFile(r)
        Next


        ToglieNull(dt)
    End Sub

    ''' <summary>
    ''' Picks one of three zip names by precedence: rts_monitor.exe wins over rts.exe or
    ''' rts_analyzer.exe, and a table with none of them gets the configuration package. The literal
    ''' names are lower case because the merged list is lowercased.
    ''' </summary>
    Public Function CalculateZipToDownload(ByVal dtFile As File_Table) As String
        Dim ar As List(Of String) = dtFile.AllExeToChecktToList
        If ar.Contains("rts_monitor.exe") Then
            Return "Pellara_RTS_Update_10-50-X.zip"
        ElseIf ar.Contains("rts.exe") Or ar.Contains("rts_analyzer.exe") Then
            Return "Pellara_RTS_Update_10-50-X_SI.zip"
        Else
            Return "Pellara_RTS_Update_CONF.zip"
        End If
    End Function

    Public Sub LoadFileTableFromFileXML(ByVal dt As File_Table, ByVal fullXMLFileName As String)
        dt.Clear()

        ' A missing file leaves the table empty rather than failing, and ToglieNull still runs
        ' afterwards.
        If My.Computer.FileSystem.FileExists(fullXMLFileName) Then
            dt.ReadXml(fullXMLFileName)
        End If
        ToglieNull(dt)
    End Sub
    Public Sub SaveFileTableOnFileXML(ByVal dt As File_Table, ByVal fullXMLFileName As String)
        ' WriteXml is called without a schema, so reading the file back depends on the columns the
        ' table already has when ReadXml runs.
        dt.WriteXml(fullXMLFileName)
    End Sub
    Public Sub LoadUpdate_ConfigXML(ByVal dt As Update_Config_Table, ByVal fullXMLFileName As String)
        dt.Clear()
        If My.Computer.FileSystem.FileExists(fullXMLFileName) Then
            dt.ReadXml(fullXMLFileName)
        End If
        ToglieNull(dt)
    End Sub
    Public Sub SaveUpdate_ConfigXML(ByVal dt As Update_Config_Table, ByVal fullXMLFileName As String)
        dt.WriteXml(fullXMLFileName)
    End Sub


End Class
