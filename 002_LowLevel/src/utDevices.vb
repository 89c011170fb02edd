Imports Microsoft.VisualBasic

Public Class utDevices
#Region "lavora sui devices definiti come classe"

#Region "standard firmware"

    ''' <summary>
    ''' When CInt rejects strYear, falls back to the current Year Mod 1000, minus one when
    ''' MonthReading is after the current month, because that reading belongs to the previous year.
    ''' </summary>
    Public Shared Function XtermDecideYear(ByVal strYear As String, ByVal MonthReading As Integer) As Integer
        Try
            Return CInt(strYear)
        Catch ex As Exception
            Dim adesso As Date = Now
            If MonthReading > adesso.Month Then
                Return (adesso.Year Mod 1000) - 1
            Else
                Return (adesso.Year Mod 1000)
            End If
        End Try
    End Function

#End Region

#End Region
End Class
