Public Class Read_Dev_Manager_Renleren
    Inherits Read_Dev_Manager

    Public Overrides Sub LoadReadings(ByRef strReadings As String, ByRef dt As Read_Dev_Table, Optional yearCorrection As Boolean = False)

        AutomaticYearCorrection = yearCorrection

        dt.Clear()
        Dim sRows As String() = strReadings.Split(New Char() {";"c})
        For Each sRow As String In sRows
            If sRow.Trim = "" Then Continue For
            Dim sFields As String() = sRow.Split(New Char() {","c})
            ' Records with fewer than nine fields or tag code FFFFFFFFFF are skipped.
            If sFields.Length >= 9 Then
                If sFields(0) = "FFFFFFFFFF" Then Continue For
                Dim dr As Read_Dev_Row = dt.NewRow
                dr.TagCode = sFields(0)
                dr.Day = sFields(1)
                dr.Month = sFields(2)
                dr.Year = sFields(3)
                dr.Hour = sFields(4)
                dr.Minute = sFields(5)
                dr.Second = sFields(6)
                dr.ReadType = sFields(7)
                dr.Task = sFields(8)
                Select Case sFields(7)
                    Case "I"
                        dr.ReadType_Enum = Read_Dev_Row.enumReadType.ingresso
                    Case "O"
                        dr.ReadType_Enum = Read_Dev_Row.enumReadType.uscita
                    Case Else
                        dr.ReadType_Enum = Read_Dev_Row.enumReadType.continua
                End Select
                ' GPS fields are used only when all three are present. A missing or unparsable GPS
                ' date falls back to gpsNoDate.
                If sFields.Length >= 12 Then
                    dr.Latitude = sFields(9)
                    dr.Longitude = sFields(10)
                    If sFields(11) = "" Then
                        dr.GPS_Date = gpsNoDate()
                    Else
                        Try
                            dr.GPS_Date = CDate(sFields(11))
                        Catch ex As Exception
                            dr.GPS_Date = gpsNoDate()
                        End Try
                    End If
                Else
                    dr.GPS_Date = gpsNoDate()
                End If
                dt.AddRead_Dev(dr)
            End If
        Next

        CalcolaDati(dt)

    End Sub

End Class
