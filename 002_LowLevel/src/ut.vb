Imports System.Data

Public Class ut

#Region "crypto"
    ''' <summary>
    ''' Maps each of the first numOfByte characters back through eight lookup tables, each paired
    ''' with a code range, and the lookup position also depends on offset, period and the character
    ''' index. The same input character therefore decodes differently at different positions, and
    ''' numOfByte above the string length makes Substring throw.
    ''' </summary>
    Public Shared Function decripto(ByVal criptedString As String, ByVal offset As Integer, ByVal period As Integer, ByVal numOfByte As Integer) As String
        Dim ris As String = ""
        'l'array contieme gli intervalli dove traslo
        Dim intervalli As Integer() = {32, 31, 30, 29, 28, 27, 26, 25, 24, 23, 22, 21}
        Dim intervalli2 As Integer() = {19, 18, 17, 16, 15, 14, 20, 12, 11, 10, 9, 8, 7, 6, 5, 4, 3, 2, 1}
        Dim intervalli3 As Integer() = {49, 50, 51}
        Dim intervalli4 As Integer() = {52, 53, 54, 55, 56, 57, 48, 97, 66, 99, 68, 101, 70, 103, 72, 105, 74, 107, 76, 109, 78, 111, 80,
                                113, 82, 115, 84}
        Dim intervalli5 As Integer() = {117, 86, 119, 88, 121, 90, 39, 65, 98, 67, 100, 69, 102, 71, 104, 73, 106, 75, 108, 77, 110, 79, _
                                        112, 81, 114, 83}
        Dim intervalli6 As Integer() = {96, 95, 94, 93, 92, 91}
        Dim intervalli7 As Integer() = {116, 85, 118, 87, 120, 89, 122, 58, 63, 59, 62, 60, 61, 33, 34, 35, 40, 42, 41, 43, 44, 45, 46, 47, 37, 38}
        Dim intervalli8 As Integer() = {255, 254, 253, 252, 251, 250, 249, 248, 247, 246, 245, 244, 243, 242, 241, 240, 239, 238, 237, 236,
                                       235, 234, 233, 232, 231, 230, 229, 228, 227, 226, 225, 224, 223, 222, 221, 220, 219, 218, 217, 216, 215,
                                       214, 213, 212, 211, 210, 209, 208, 207, 206, 205, 204, 203, 202, 201, 200, 199, 198, 197, 196, 195, 194,
                                       193, 192, 191, 190, 189, 188, 187, 186, 185, 184, 183, 182, 181, 180, 179, 178, 177, 176, 175, 174, 173,
                                       172, 171, 170, 169, 168, 167, 166, 165, 164, 163, 162, 161, 160, 159, 158, 157, 156, 155, 154, 153, 152,
                                       151, 150, 149, 148, 147, 146, 145, 144, 143, 142, 141, 140, 139, 138, 137, 136, 135, 134, 133, 132, 131,
                                       130, 129, 128, 127, 126, 125, 124, 123}
        ' Inclusive bound pairs, one per table: table jx covers codes limiti(2*jx) to
        ' limiti(2*jx+1), and its lookup index is taken modulo that pair's width.
        Dim limiti() As Integer = {1, 13, 14, 33, 33, 36, 37, 64, 65, 91, 91, 97, 97, 123, 123, 256}
        Dim contenitore As New System.Collections.Hashtable
        contenitore(0) = intervalli
        contenitore(1) = intervalli2
        contenitore(2) = intervalli3
        contenitore(3) = intervalli4
        contenitore(4) = intervalli5
        contenitore(5) = intervalli6
        contenitore(6) = intervalli7
        contenitore(7) = intervalli8
        Dim token As Boolean
        For ix As Integer = 0 To numOfByte - 1
            token = False
            ' Dollar, at sign, NUL and carriage return are copied unchanged and never looked up.
            If Asc(criptedString.Substring(ix, 1)) = Asc("$") Or Asc(criptedString.Substring(ix, 1)) = Asc("@") Or Asc(criptedString.Substring(ix, 1)) = 0 Or Asc(criptedString.Substring(ix, 1)) = 13 Then
                ris += criptedString.Substring(ix, 1)
            Else
                Dim jx As Integer = 0
                ' Tables are tried from 0 to 7 and the first match wins, while a character found
                ' in none is dropped, so the result can be shorter than numOfByte.
                While Not token AndAlso jx <= 7

                    For indSx As Integer = limiti(2 * jx) To limiti(2 * jx + 1)
                        ' For example, offset 5, period 3, ix 2 and table 1 (range 14 to 33, width
                        ' 19) with indSx 14 give the index (5 + 6 + 0) Mod 19 = 11.
                        If CType(contenitore(jx), Integer())((offset + ix * period + indSx - limiti(2 * jx)) Mod (limiti(2 * jx + 1) - limiti(2 * jx))) = Asc(criptedString.Substring(ix, 1)) Then
                            ris += Chr(indSx)
                            token = True
                            Exit For
                        End If
                    Next
                    jx = jx + 1
                End While
            End If
        Next
        Return ris
    End Function

#End Region

#Region "gestione date"

    ''' <summary>
    ''' Reads s as hexadecimal seconds after the reference in riferimento, so "3C" is 60 seconds
    ''' after it, and any parse failure returns Nothing, which for Date is Date.MinValue.
    ''' </summary>
    Public Shared Function HexToDate(ByVal s As String) As Date
        Try
            Dim riferimento As Date = New Date(1970, 1, 1, 0, 0, 0)
            Return riferimento.AddSeconds(CLng("&H" + s))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inverse of HexToDate: 60 seconds after the reference gives "3C", uppercase and unpadded, and
    ''' the Date's Kind is ignored, so no time-zone shift is applied.
    ''' </summary>
    Public Shared Function DateToHex(ByVal d As Date) As String
        Try
            Dim riferimento As Date = New Date(1970, 1, 1, 0, 0, 0, 0)
            Dim diff As Int64 = d.Subtract(riferimento).TotalSeconds
            Return String.Format("{0:X}", diff)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Every part except the year is zero-padded to two digits and the hour is 0 to 23, so month 4,
    ''' day 7 and 9:05:03 become "-04-07 09:05:03" after the year.
    ''' </summary>
    Public Shared Function DateToMysqlFormat(ByVal dd As Date) As String
        Dim ris As String = ""
        ris += CType(dd.Year, String).Trim + "-"
        ris += CType(dd.Month, String).Trim.PadLeft(2, "0") + "-"
        ris += CType(dd.Day, String).Trim.PadLeft(2, "0") + " "
        ris += CType(dd.Hour, String).Trim.PadLeft(2, "0") + ":"
        ris += CType(dd.Minute, String).Trim.PadLeft(2, "0") + ":"
        ris += CType(dd.Second, String).Trim.PadLeft(2, "0")
        Return ris
    End Function

#End Region

#Region "assembly work"

    ''' <summary>
    ''' "x\bin" in any case becomes "x\" + DataDirectoryName, and a path containing "\bin\Release"
    ''' in exact case has that part replaced, so the data folder sits inside bin. Anything else
    ''' throws, and a path shorter than four characters throws from Substring first.
    ''' </summary>
    Public Shared Function SetPathFromBinToDataFolder(ByVal pathBin As String, ByVal DataDirectoryName As String) As String
        If pathBin.Substring(pathBin.Length - 4, 4).ToLower = "\bin" Then
            Return pathBin.Substring(0, pathBin.Length - 4) + "\" + DataDirectoryName
        ElseIf pathBin.Contains("\bin\Release") Then
            Return pathBin.Replace("\bin\Release", "\bin\" + DataDirectoryName)
        Else
            Throw New Exception("Transformation Path bin to Path data error. Expected \bin as last four characters")
        End If

    End Function

    ''' <summary>
    ''' Each DBNull cell becomes "" in String columns, Date.MinValue in Date columns and 0
    ''' otherwise, and writing the cells marks unchanged rows as Modified.
    ''' </summary>
    Public Shared Sub ToglieNull(ByVal dt As DataTable)
        For Each dr As DataRow In dt.Rows
            For jx As Integer = 0 To dt.Columns.Count - 1
                If dr(jx) Is DBNull.Value Then
                    If dt.Columns(jx).DataType Is GetType(String) Then
                        dr(jx) = ""
                    ElseIf dt.Columns(jx).DataType Is GetType(Date) Then
                        dr(jx) = Date.MinValue
                    Else
                        dr(jx) = 0
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' GetExecutingAssembly is the assembly holding this class, so the result is this library's
    ''' folder, which is not necessarily the host program's.
    ''' </summary>
    Public Shared Function PathAssembly() As String
        Return IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
    End Function

    ''' <summary>
    ''' Reads the WMI Signature property of the non-USB disk drives and pads it with leading zeros
    ''' to at least ten characters, giving "0000000000" when no signature is found.
    ''' </summary>
    Public Shared Function MyComputerLocalID() As String
        Dim ris As String = ""
        Dim scope As New System.Management.ManagementScope("\\" & Environment.MachineName & "\root\cimv2")
        Dim mo As System.Management.ManagementObject
        Dim moPropertyData As System.Management.PropertyData
        Dim wmiQuery3 As New System.Management.SelectQuery("SELECT * FROM WIN32_DiskDrive where InterfaceType <> 'USB'")
        Dim wmiSearcher3 As New System.Management.ManagementObjectSearcher(scope, wmiQuery3)

        For Each mo In wmiSearcher3.Get
            For Each moPropertyData In mo.Properties
                If (Not (moPropertyData.Value Is Nothing)) Then
                    If (moPropertyData.Name.ToLower = "Signature".ToLower()) Then
                        ' Exit For leaves only the property loop, so the last disk that has a
                        ' signature decides the result.
                        ris = moPropertyData.Value.ToString()
                        Exit For
                    End If
                End If
            Next
        Next
        If ris.Length < 10 Then
            ris = ris.PadLeft(10, "0")
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Emits a random digit from "0" to "8" (Next excludes 57) before each transformed character,
    ''' so "AB" becomes something like "3@7C" and the output differs on every call.
    ''' </summary>
    Public Shared Function MyCripto(ByVal s As String) As String
        Dim ris As String = ""
        Dim rnd As New Random
        For ix As Integer = 0 To s.Length - 1
            ris += Chr(rnd.Next(48, 57))
            ris += transformPerCrypto(s.Substring(ix, 1), 0)
        Next
        Return ris
    End Function
    ''' <summary>
    ''' Keeps the odd positions, where MyCripto placed the transformed characters, so 2n input
    ''' characters yield n.
    ''' </summary>
    Public Shared Function MyDecripto(ByVal s As String) As String
        Dim ris As String = ""
        For ix As Integer = 0 To s.Length - 1
            If ix Mod 2 = 1 Then
                ris += transformPerCrypto(s.Substring(ix, 1), 1)
            End If
        Next
        Return ris
    End Function

    ''' <summary>
    ''' Even codes go up one and odd codes down one, so codes 34 to 125 swap in pairs such as 64 and
    ''' 65, and applying the swap twice restores them. Codes outside 33 to 125 are returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function transformPerCrypto(ByVal c As String, ByVal senso As Integer) As String
        Dim ascT As Integer = Asc(c)
        If ascT < Asc("!") Then Return c
        If ascT > Asc("}") Then Return c
        If ascT Mod 2 = 0 Then
            Return Chr(ascT + 1)
        Else
            Return Chr(ascT - 1)
        End If
    End Function

#End Region

#Region "zip methods"
    ''' <summary>
    ''' Entries whose resolved path falls outside ExtractDir are skipped, and a failure reading the
    ''' next entry ends extraction, keeping the files already written.
    ''' </summary>
    Public Shared Sub ExtractArchive(ByVal zipFilename As String, ByVal ExtractDir As String)
        ' extract files from zip to specific directory
        Dim count As Integer = 1
        Dim streamWrite As IO.FileStream = Nothing
        Dim zipInStream As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(New IO.FileStream(zipFilename, IO.FileMode.Open, IO.FileAccess.Read))
        Try
        Dim zipEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry = zipInStream.GetNextEntry
        IO.Directory.CreateDirectory(ExtractDir)
        ' The trailing separator stops a sibling folder such as "out2" from passing the prefix
        ' test for base "out".
        Dim baseFull As String = WithTrailingSeparator(IO.Path.GetFullPath(ExtractDir))
        Do While Not (zipEntry Is Nothing)

            Dim entryPath As String = IO.Path.GetFullPath(ExtractDir + "\" + zipEntry.Name)
            If Not WithTrailingSeparator(entryPath).StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
                ' entry resolves outside the extract directory: skip it
            ElseIf zipEntry.IsDirectory Then
                IO.Directory.CreateDirectory(entryPath)
            Else
                If Not IO.Directory.Exists(IO.Path.GetDirectoryName(entryPath)) Then
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(entryPath))
                End If

                ' OpenOrCreate does not truncate, so without this delete a longer old file would
                ' keep its tail.
                IO.File.Delete(entryPath)
                streamWrite = New IO.FileStream(entryPath, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
                Dim tmpBytes(4096) As Byte
                Dim size As Integer = zipInStream.Read(tmpBytes, 0, 4096)
                Do While size > 0
                    streamWrite.Write(tmpBytes, 0, size)
                    size = zipInStream.Read(tmpBytes, 0, 4096)
                Loop
                streamWrite.Close()

            End If

            Try
                zipEntry = zipInStream.GetNextEntry
            Catch ex As Exception
                zipEntry = Nothing
            End Try
        Loop

        Finally
        If Not zipInStream Is Nothing Then
            zipInStream.Close()
        End If
        ' streamWrite holds the last output file, so a failure during a write still closes it
        ' here.
        If Not streamWrite Is Nothing Then
            streamWrite.Close()
        End If
        End Try

    End Sub

    ''' <summary>
    ''' Ends p with exactly one primary separator, so "a\b", "a\b\" and "a\b/" all become "a\b\".
    ''' </summary>
    Private Shared Function WithTrailingSeparator(ByVal p As String) As String
        Return p.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) + IO.Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Appends to an existing archive or creates a new one in one update batch. A set folderOffset
    ''' becomes the process-wide current directory until the Finally restores it, so relative paths
    ''' in listFile resolve against it.
    ''' </summary>
    Public Shared Sub Zippa(ByVal listFile As List(Of String), ByVal zipFileName As String, ByVal folderOffset As String)
        ' create zip from file list
        Dim backupFolder As String = IO.Directory.GetCurrentDirectory
        If folderOffset <> "" Then
            IO.Directory.SetCurrentDirectory(folderOffset)
        End If
        Dim zipFileReturn As ICSharpCode.SharpZipLib.Zip.ZipFile
        If IO.File.Exists(zipFileName) Then
            zipFileReturn = New ICSharpCode.SharpZipLib.Zip.ZipFile(zipFileName)
        Else
            zipFileReturn = ICSharpCode.SharpZipLib.Zip.ZipFile.Create(zipFileName)
        End If
        Try
        zipFileReturn.BeginUpdate()

        Dim target As String
        For Each f As String In listFile
            target = f
            If folderOffset <> "" Then
                ' With folderOffset "d", "d\logs\a.txt" is stored as "logs\a.txt", but the match
                ' is case-sensitive, so "D\logs\a.txt" keeps its full name.
                target = f.Replace(folderOffset + "\", "")
            End If
            zipFileReturn.Add(f, target)
        Next
        zipFileReturn.CommitUpdate()
        Finally
        zipFileReturn.Close()
        IO.Directory.SetCurrentDirectory(backupFolder)
        End Try
    End Sub

    ''' <summary>
    ''' GetFiles returns full paths of every file in all subfolders, so folderOffset decides how
    ''' much of each path survives in the entry name.
    ''' </summary>
    Public Shared Sub ZippaDirectory(ByVal folderToZip As String, ByVal zipFileName As String, ByVal folderOffset As String)
        ' create zip from folder (with all subfolder)
        Dim s As New List(Of String)
        For Each ss As String In My.Computer.FileSystem.GetFiles(folderToZip, FileIO.SearchOption.SearchAllSubDirectories)
            s.Add(ss)
        Next
        Zippa(s, zipFileName, folderOffset)
    End Sub

    ''' <summary>
    ''' With an empty folderOffset the entry name is fileToZip exactly as given.
    ''' </summary>
    Public Shared Sub ZippaFile(ByVal fileToZip As String, ByVal zipFileName As String, ByVal folderOffset As String)
        ' create zip from file 
        Dim s As New List(Of String)
        s.Add(fileToZip)
        Zippa(s, zipFileName, folderOffset)
    End Sub

#End Region

    ''' <summary>
    ''' Puts s in the single cell of a one-row table with column webServParameter, which
    ''' FromDataSetToString reads back.
    ''' </summary>
    Public Shared Function FromStringToDataset(ByVal s As String) As DataSet
        ' transform a string into dataset for some api call
        Dim ris As New DataSet
        Dim dt As New DataTable
        dt.Columns.Add("webServParameter", GetType(String))
        Dim dr As DataRow = dt.NewRow
        dr("webServParameter") = s
        dt.Rows.Add(dr)
        ris.Tables.Add(dt)
        Return ris
    End Function

    ''' <summary>
    ''' Throws when there is no table or row, and a DBNull cell fails the implicit String
    ''' conversion.
    ''' </summary>
    Public Shared Function FromDataSetToString(ByVal ds As DataSet) As String
        Return ds.Tables(0).Rows(0)(0)
    End Function

    ''' <summary>
    ''' GetInvalidFileNameChars includes both slashes and the colon on Windows, so full paths fail,
    ''' while an empty string passes.
    ''' </summary>
    Public Shared Function IsGoodFileName(ByVal s As String) As Boolean
        For ix As Integer = 0 To System.IO.Path.GetInvalidFileNameChars.Length - 1
            If s.Contains(System.IO.Path.GetInvalidFileNameChars(ix)) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' For example, it's becomes 'it''s', in which the doubled quote stands for one quote.
    ''' </summary>
    Public Shared Function Apici(ByVal s As String) As String
        ' return sqltext with ' around
        Return "'" + s.Replace("'", "''") + "'"
    End Function
    ''' <summary>
    ''' Neither replacement creates the other's character, so a\b'c always becomes 'a\\b''c'.
    ''' </summary>
    Public Shared Function ApiciMySql(ByVal s As String) As String
        ' return sqltext with '' around and \ as \\ 
        Return "'" + s.Replace("'", "''").Replace("\", "\\") + "'"
    End Function

End Class
