' Plain data holder pairing a value string, a second string for its hex form and an eVerso
' direction flag; the properties only read and write their backing fields, with no checks or
' conversion.
Imports clsNaNo.NaNoProtocol
Namespace Global.clsNaNo
Public Class clsSerialCOMStreamingSingleValue
    Private _Valore As String
    Private _ValoreHex As String
    Private _Verso As eVerso


    ''' <summary>
    ''' Rx is 0, so a new instance reports Rx until Verso is set.
    ''' </summary>
    Public Enum eVerso
        Rx = 0
        Tx = 1


    End Enum
    Public Property Valore As String
        Get
            Return _Valore
        End Get
        Set(ByVal value As String)
            _Valore = value
        End Set
    End Property
    Public Property ValoreHex As String
        Get
            Return _ValoreHex
        End Get
        Set(ByVal value As String)
            _ValoreHex = value
        End Set
    End Property

    Public Property Verso As eVerso
        Get
            Return _Verso
        End Get
        Set(ByVal value As eVerso)
            _Verso = value
        End Set
    End Property
End Class
End Namespace
