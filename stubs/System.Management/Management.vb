' Stand-in for the framework's System.Management (WMI): only what ut.MyComputerLocalID calls, answering its Win32_DiskDrive query from this machine's disks.
Public Class ManagementScope
    ''' <summary>
    ''' Only this machine's disks are read, whatever machine the path names.
    ''' </summary>
    Public Sub New(ByVal path As String)
    End Sub
End Class

Public Class SelectQuery
    Public Sub New(ByVal queryString As String)
        Me.QueryString = queryString
    End Sub
    Public ReadOnly Property QueryString As String
End Class

Public Class ManagementObjectSearcher
    Private ReadOnly m_Query As SelectQuery
    Public Sub New(ByVal scope As ManagementScope, ByVal query As SelectQuery)
        m_Query = query
    End Sub
    ''' <summary>
    ''' Answers "SELECT * FROM Win32_DiskDrive [WHERE InterfaceType &lt;&gt; 'x']": one object a disk of
    ''' /sys/block, in name order, leaving out virtual devices (loop, zram...) and optical drives.
    ''' A disk below a USB controller has InterfaceType "USB", any other "SCSI". Signature is the MBR
    ''' disk signature (4 bytes at offset 440), Nothing where the disk cannot be read.
    ''' </summary>
    Public Function [Get]() As List(Of ManagementObject)
        Dim m As Match = Regex.Match(m_Query.QueryString, "^\s*SELECT\s+\*\s+FROM\s+Win32_DiskDrive(?:\s+WHERE\s+InterfaceType\s*<>\s*'([^']*)')?\s*$", RegexOptions.IgnoreCase)
        If Not m.Success Then Throw New NotSupportedException(m_Query.QueryString)
        Dim disks As New List(Of ManagementObject)
        Dim entries() As String = Directory.GetFileSystemEntries("/sys/block")
        Array.Sort(entries, StringComparer.Ordinal)
        For Each entry As String In entries
            Dim device As String = LinkTarget(entry)
            Dim name As String = Path.GetFileName(entry)
            If device Is Nothing OrElse device.Contains("/virtual/") OrElse name.StartsWith("sr") Then Continue For
            Dim interfaceType As String = If(device.Contains("/usb"), "USB", "SCSI")
            If m.Groups(1).Success AndAlso String.Equals(interfaceType, m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then Continue For
            disks.Add(New ManagementObject(New PropertyData("DeviceID", "/dev/" & name), New PropertyData("InterfaceType", interfaceType), New PropertyData("Signature", MbrSignature("/dev/" & name))))
        Next
        Return disks
    End Function

    Private Shared Function MbrSignature(ByVal device As String) As Object
        Try
            Using disk As New FileStream(device, FileMode.Open, FileAccess.Read)
                Dim mbr() As Byte = New BinaryReader(disk).ReadBytes(444)
                If mbr.Length < 444 Then Return Nothing
                Return BitConverter.ToUInt32(mbr, 440)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function LinkTarget(ByVal link As String) As String
        Dim buffer(4095) As Byte
        Dim n As Integer = CInt(readlink(link, buffer, New IntPtr(buffer.Length)))
        If n <= 0 Then Return Nothing
        Return Text.Encoding.UTF8.GetString(buffer, 0, n)
    End Function

    Private Declare Function readlink Lib "libc" (ByVal path As String, ByVal buffer() As Byte, ByVal size As IntPtr) As IntPtr
End Class

Public Class ManagementObject
    Public Sub New(ByVal ParamArray properties() As PropertyData)
        Me.Properties = New List(Of PropertyData)(properties)
    End Sub
    Public ReadOnly Property Properties As List(Of PropertyData)
End Class

Public Class PropertyData
    Public Sub New(ByVal name As String, ByVal value As Object)
        Me.Name = name
        Me.Value = value
    End Sub
    Public ReadOnly Property Name As String
    Public ReadOnly Property Value As Object
End Class
