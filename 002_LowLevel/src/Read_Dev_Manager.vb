''' <summary>
''' Base for reading loaders. A subclass overrides LoadReadings to fill a Read_Dev_Table, then calls
''' CalcolaDati. CalcolaDati builds each row's ReadDate from its text fields, flags rows whose date
''' cannot be built as ReadError, numbers the rows and accepts changes. CheckData is true only when
''' no row has ReadError.
''' </summary>
Public Class Read_Dev_Manager

    Protected AutomaticYearCorrection As Boolean = False
    Private m_AutomaticallyYearModified As Boolean = False

    Public Function CheckData(ByRef dt As Read_Dev_Table) As Boolean
        Dim dr As Read_Dev_Row

        For Each dr In dt.Rows
            If dr.ReadError Then Return False
        Next dr
        Return True
    End Function

    Public Sub CalcolaDati(ByRef dt As Read_Dev_Table)
        Dim order As Integer = 0
        ' Reset once per table and never per row, so one corrected year marks the whole table.
        m_AutomaticallyYearModified = False
        For Each dr As Read_Dev_Row In dt.Rows
            CalcolaRow(dr)
            If m_AutomaticallyYearModified Then
                dt.AutomaticallyYearModified = True
            End If
            order += 1
            dr.Order = order
            If dr.ReadError Then
                ' Errored rows sort after every good row as long as fewer than 100000 rows are
                ' loaded.
                dr.Order += 100000
            End If
        Next

        dt.AcceptChanges()
    End Sub

    Protected Function gpsNoDate() As DateTime
        Return CDate("1899-12-30 00:00:00")
    End Function

    Public Overridable Sub LoadReadings(ByRef strReadings As String, ByRef dt As Read_Dev_Table, Optional yearCorrection As Boolean = False)

    End Sub

    Public Sub CalcolaRow(r As Read_Dev_Row)

        r.ReadError = False
        If AutomaticYearCorrection Then
            If Not IsNumeric(r.Year) Then
                m_AutomaticallyYearModified = True
            End If
            ' An unparsable month is passed to XtermDecideYear as 0.
            r.Year = CStr(utDevices.XtermDecideYear(r.Year, ConvertToInt(r.Month))).Trim
        End If
        r.ReadDate = CalcReadDate(r)
        If r.ReadDate = DateTime.MinValue Then r.ReadError = True

    End Sub

    Private Function ConvertToInt(s As String) As Integer
        Try
            Return CInt(s)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Function CalcReadDate(r As Read_Dev_Row) As DateTime
        Try
            ' The two-digit year is offset by 2000, so "24" becomes 2024. A non-numeric or
            ' out-of-range field throws, and the MinValue returned makes CalcolaRow set ReadError.
            Dim result As DateTime = New DateTime(CInt(r.Year) + 2000, CInt(r.Month), CInt(r.Day), CInt(r.Hour), CInt(r.Minute), CInt(r.Second))
            Return result
        Catch ex As Exception
            Return DateTime.MinValue
        End Try
    End Function

End Class
