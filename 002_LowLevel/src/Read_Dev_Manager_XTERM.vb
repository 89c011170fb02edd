''' <summary>
''' Parses ten-field records. Field 0 goes to TagCodeOtto and field 1 to TagCode, followed by day,
''' month, year, hour, minute, second, read type and task. Coordinates are always blank and GPS_Date
''' is gpsNoDate. Read type I, O or anything else maps to ingresso, uscita or continua, and
''' CalcolaDati derives the dates.
''' </summary>
Public Class Read_Dev_Manager_XTERM
    Inherits Read_Dev_Manager

    Public Overrides Sub LoadReadings(ByRef strReadings As String, ByRef dt As Read_Dev_Table, Optional yearCorrection As Boolean = False)

        AutomaticYearCorrection = yearCorrection

        dt.Clear()
        Dim sRows As String() = strReadings.Split(New Char() {";"c})
        For Each sRow As String In sRows
            If sRow.Trim = "" Then Continue For
            Dim sFields As String() = sRow.Split(New Char() {","c})
            ' Shorter records and tag code FFFFFFFFFF are skipped.
            If sFields.Length >= 10 Then
                If sFields(1) = "FFFFFFFFFF" Then Continue For
                Dim dr As Read_Dev_Row = dt.NewRow
                dr.TagCodeOtto = sFields(0)
                dr.TagCode = sFields(1)
                dr.Day = sFields(2)
                dr.Month = sFields(3)
                dr.Year = sFields(4)
                dr.Hour = sFields(5)
                dr.Minute = sFields(6)
                dr.Second = sFields(7)
                dr.ReadType = sFields(8)
                dr.Task = sFields(9)
                ' non capita, ma per sicurezza
                dr.Latitude = ""
                dr.Longitude = ""
                dr.GPS_Date = gpsNoDate()
                ' fine non capita
                Select Case sFields(8)
                    Case "I"
                        dr.ReadType_Enum = Read_Dev_Row.enumReadType.ingresso
                    Case "O"
                        dr.ReadType_Enum = Read_Dev_Row.enumReadType.uscita
                    Case Else
                        dr.ReadType_Enum = Read_Dev_Row.enumReadType.continua
                End Select
                dt.AddRead_Dev(dr)
            End If
        Next

        CalcolaDati(dt)

    End Sub

End Class
