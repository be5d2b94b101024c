Imports System.Management

Public Class cSerial

    ''' <summary>
    ''' Gives the serial number, model and firmware revision of physical disk number diskNumber,
    ''' read through WMI's Win32_DiskDrive; False when no disk has that number.
    ''' </summary>
    Public Function GetHDData(ByVal diskNumber As Integer, ByRef serialNumber As String, ByRef modelNumber As String, ByRef firmwareRevision As String) As Boolean
        Dim searcher As New ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive")
        For Each disk As ManagementObject In searcher.Get()
            If CInt(disk.Properties("Index").Value) = diskNumber Then
                serialNumber = disk.Properties("SerialNumber").Value
                modelNumber = disk.Properties("Model").Value
                firmwareRevision = disk.Properties("FirmwareRevision").Value
                Return True
            End If
        Next
        Return False
    End Function

End Class
