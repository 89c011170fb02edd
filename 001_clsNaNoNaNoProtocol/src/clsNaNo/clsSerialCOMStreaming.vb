' Keeps each streamed text value with its direction and a hex rendering, adding and clearing under
' one shared lock.
Imports clsNaNo.NaNoProtocol
Namespace Global.clsNaNo
Public Class clsSerialCOMStreaming
    Inherits List(Of clsSerialCOMStreamingSingleValue)

    Private COMStreamingLock As Object = ""

    Public Sub New()
        MyBase.new()
    End Sub

    Public Sub AddValue(ByVal Valore As String, ByVal Verso As clsSerialCOMStreamingSingleValue.eVerso)
        SyncLock COMStreamingLock
            Dim objSingleValue As New clsSerialCOMStreamingSingleValue
            Dim i As Integer
            Dim str As String = ""
            Dim [cChar] As String = "", strHex As String = ""

            objSingleValue.Valore = Valore

            ' Each character becomes a space plus two uppercase hex digits, with a line break
            ' after every CR LF pair. For example, "A" & vbCr & vbLf gives " 41 0D 0A" then CR LF.
            For i = 1 To Valore.Length
                [cChar] = Mid(Valore, i, 1)
                strHex = Microsoft.VisualBasic.Right("00" & Hex(Asc([cChar])), 2)
                str = str & " " & strHex
                If (i > 1) Then
                    If (Mid(Valore, i - 1, 1) = vbCr) And (Mid(Valore, i, 1) = vbLf) Then
                        str = str & vbCr & vbLf
                    End If
                End If
            Next i

            objSingleValue.ValoreHex = str
            objSingleValue.Verso = Verso

            Me.Add(objSingleValue)
        End SyncLock
    End Sub

    Public Sub clearAll()
        SyncLock COMStreamingLock
            Me.Clear()
        End SyncLock
    End Sub

End Class
End Namespace
