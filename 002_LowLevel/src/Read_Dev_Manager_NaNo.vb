''' <summary>
''' Adds nothing to Read_Dev_Manager_Renleren, so its readings are parsed with that loader.
''' </summary>
Public Class Read_Dev_Manager_NaNo
    Inherits Read_Dev_Manager_Renleren
End Class
