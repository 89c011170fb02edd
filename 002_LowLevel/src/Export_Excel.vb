''' <summary>
''' Writes a DataTable to a file as an HTML page with a single bordered table that Excel can open.
''' Make_HTML_Start supplies the head, the Excel number-format styles and the opening body tags.
''' Export_Datatable appends the header and data rows, and Make_HTML_End closes the tags
''' Make_HTML_Start opened.
''' </summary>
Public Class Export_Excel
    Public Sub Export_Datatable(dt As DataTable, fileName As String, makeHeader As Boolean)

        Dim s As String
        Dim r As DataRow
        Dim i As Integer

        s = Make_HTML_Start()
        s &= vbCrLf & "<Table border=1>"

        If makeHeader Then
            s &= vbCrLf & "<tr>"
            For i = 0 To dt.Columns.Count - 1
                ' A column is skipped only when its isexportable extended property converts to
                ' "0". A missing property gives an empty string, so that column is exported. The
                ' data rows use the same test, which keeps each cell under its header.
                If CStr(dt.Columns(i).ExtendedProperties("isexportable")) <> "0" Then
                    s &= vbCrLf & "<td class=""header"">"
                    s &= System.Net.WebUtility.HtmlEncode(dt.Columns(i).Caption)
                    s &= "</td>"
                End If
            Next
            s &= vbCrLf & "</tr>"
        End If

        For Each r In dt.Rows
            s &= vbCrLf & "<tr>"
            For i = 0 To dt.Columns.Count - 1
                If CStr(dt.Columns(i).ExtendedProperties("isexportable")) <> "0" Then
                    s &= vbCrLf & "<td class=""text"">"
                    ' DBNull becomes an empty cell. Other values go through CStr and are
                    ' HTML-encoded, so a < or & in the data cannot break the markup.
                    s &= System.Net.WebUtility.HtmlEncode(If(IsDBNull(r(i)), "", CStr(r(i))))
                    s &= "</td>"
                End If
            Next
            s &= vbCrLf & "</tr>"
        Next

        s &= vbCrLf & "</Table>"
        s &= Make_HTML_End()

        ' Append is False, so an existing file at fileName is replaced.
        My.Computer.FileSystem.WriteAllText(fileName, s, False, System.Text.Encoding.Default)

    End Sub

    Private Function Make_HTML_Start() As String

        Dim retStr As String = ""

        '--------
        retStr = "<html>"
        retStr &= vbCrLf & "<head>"
        retStr &= vbCrLf & "<meta http-equiv=""Content-Type"" content=""text/html; charset=windows-1252"">"
        retStr &= vbCrLf & "<title>Export</title>"
        retStr &= vbCrLf & "<style type=""text/css"">"
        retStr &= vbCrLf & ".num {"
        retStr &= vbCrLf & "  mso-number-format:General;"
        retStr &= vbCrLf & "}"
        retStr &= vbCrLf & ".text{"
        ' The \@ format makes Excel treat the cell as text, so values such as codes with leading
        ' zeros are not turned into numbers.
        retStr &= vbCrLf & "  mso-number-format:""\@"";"
        retStr &= vbCrLf & "}"
        retStr &= vbCrLf & ".header{"
        retStr &= vbCrLf & "  mso-number-format:""\@"";"
        retStr &= vbCrLf & "  background: lightblue;"
        retStr &= vbCrLf & "}"
        retStr &= vbCrLf & "</style>"
        retStr &= vbCrLf & "</head>"
        retStr &= vbCrLf & "<body topmargin=""1"" leftmargin=""1"" rightmargin=""1"" bottommargin=""1"" marginwidth=""1"" marginheight=""1"">"
        retStr &= vbCrLf & "<center>"
        '--------

        Return retStr

    End Function

    Private Function Make_HTML_End() As String

        Dim retStr As String = ""

        '--------
        retStr &= vbCrLf & "</center>"
        retStr &= vbCrLf & "</body>"
        retStr &= vbCrLf & "</html>"
        '--------
        Return retStr

    End Function
End Class
