' Holds three parallel string tables that pair each listed WMI class with an XML collection name
' and an XML item name; they hold no logic and stay aligned only by index.
Imports System.Management
Imports System.Windows.Forms

Public Class cWMI

    ''' <summary>
    ''' Fourteen WMI class names, where position decides which XML names apply, so any entry added
    ''' or moved must be added or moved at the same index in all three arrays.
    ''' </summary>
    Public strWMIValues() As String = {"Win32_DiskDrive", "Win32_LogicalDisk", _
                                "Win32_OnBoardDevice", "Win32_PageFile", _
                                "Win32_ScheduledJob", "Win32_UninterruptiblePowerSupply", _
                                "Win32_VideoController", "Win32_Processor", _
                                "Win32_TapeDrive", "Win32_CDROMDrive", "Win32_BIOS", _
                                "Win32_ComputerSystem", "Win32_Desktop", "Win32_PhysicalMemory"}
    ''' <summary>
    ''' Collection element name at the same index, e.g. index 7 pairs Win32_Processor with
    ''' Processors.
    ''' </summary>
    Public strXMLnames() As String = {"DiskDrives", "LogicalDisks", _
                            "OnboardDevices", "PageFiles", _
                            "ScheduledJobs", "UninterruptiblePowerSupplies", _
                            "VideoControllers", "Processors", "TapeDrives", _
                            "CDROMDrives", "BIOS", "ComputerSystems", _
                            "Desktops", "PhysicalMemories"}

    ''' <summary>
    ''' Item element name at the same index, so index 7 gives Processor; BIOS uses one name at both
    ''' levels.
    ''' </summary>
    Public strXMLsubnames() As String = {"DiskDrive", "LogicalDisk", _
                           "OnboardDevice", "PageFile", _
                           "ScheduledJob", "UninterruptiblePowerSupply", _
                           "VideoController", "Processor", "TapeDrive", _
                           "CDROMDrive", "BIOS", "ComputerSystem", _
                           "Desktop", "PhysicalMemory"}
End Class
