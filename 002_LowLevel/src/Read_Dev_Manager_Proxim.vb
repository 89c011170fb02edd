''' <summary>
''' Parses semicolon-separated records of comma-separated fields. Field 0 is ignored, field 1 is the
''' tag code, and fields 2 to 7 are day, month, year, hour, minute and second. Every row is a
''' continua read with task 00, empty coordinates and gpsNoDate.
''' </summary>
Public Class Read_Dev_Manager_Proxim
    Inherits Read_Dev_Manager

    Public Overrides Sub LoadReadings(ByRef strReadings As String, ByRef dt As Read_Dev_Table, Optional yearCorrection As Boolean = False)

        ' Must be set before CalcolaDati, which reads it through CalcolaRow.
        AutomaticYearCorrection = yearCorrection

        dt.Clear()
        Dim sRows As String() = strReadings.Split(New Char() {";"c})
        For Each sRow As String In sRows
            If sRow.Trim = "" Then Continue For
            Dim sFields As String() = sRow.Split(New Char() {","c})
            If sFields.Length >= 8 Then
                ' Records with fewer than eight fields or tag code FFFFFFFFFF are dropped without
                ' error.
                If sFields(1) = "FFFFFFFFFF" Then Continue For
                Dim dr As Read_Dev_Row = dt.NewRow
                dr.TagCode = sFields(1)
                dr.Day = sFields(2)
                dr.Month = sFields(3)
                dr.Year = sFields(4)
                dr.Hour = sFields(5)
                dr.Minute = sFields(6)
                dr.Second = sFields(7)
                dr.ReadType = "CC"
                dr.Task = "00"
                dr.Latitude = ""
                dr.Longitude = ""
                dr.GPS_Date = gpsNoDate()
                dr.ReadType_Enum = Read_Dev_Row.enumReadType.continua
                dt.AddRead_Dev(dr)
            End If
        Next

        CalcolaDati(dt)

    End Sub

End Class
