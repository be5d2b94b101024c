' Builds an XML inventory of the local computer when Button1 is clicked, then saves it to a fixed
' file path. A ComputerInfo root collects sections in a set order. First comes one section per WMI
' class listed by cWMI, then monitor names and serials parsed from registry EDID data, then
' logical drives with disk data from cSerial, and last the CPU, mainboard and memory-module data
' from a CPUIDSDK object. Each section runs in its own Try block, so a failing section shows a
' message box and the remaining sections are still gathered. The document lives only in memory
' until the single Save at the end.
Imports System.Xml
Imports Microsoft.Win32

Public Class Form1

    ''' <summary>
    ''' Designer constructor; InitializeComponent has to run before the form is used, so that its
    ''' controls exist when Button1's Click handler fires.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Deze aanroep is vereist voor het Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Builds the whole document in one pass, in the order WMI, monitors, logical drives,
    ''' CPU/memory. The outer Try only reports errors that escape the per-section blocks, such as a
    ''' failure in Save itself.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            ' Create a new XmlDocument object.
            Dim doc As XmlDocument = New XmlDocument()
            ' Create an xml declaration. 
            Dim xmldecl As XmlDeclaration
            ' Version 1.0 with no encoding and no standalone attribute. It is appended before the
            ' root element so that it is the document's first node, where an XML declaration must
            ' be.
            xmldecl = doc.CreateXmlDeclaration("1.0", Nothing, Nothing)
            'Add the new node to the document.
            doc.AppendChild(xmldecl)
            'Add the root element.
            Dim root As XmlElement = doc.CreateElement("ComputerInfo")
            ' Every section built below is appended under this root, directly or (for MainBoard
            ' and MemoryModules) through the CPUs element.
            doc.AppendChild(root)
            'Get WMI info and add
            '---------------------------------------------------------------------------------------------------------------------------
            Dim count As Integer = 0
            ' cWMI supplies three arrays that are read in step by the same index count:
            ' strWMIValues gives the name put after SELECT * FROM, strXMLnames the section element
            ' name, and strXMLsubnames the element name used for each returned instance.
            Dim wmi As New cWMI()
            For Each itm As String In wmi.strWMIValues
                ' This inner Try makes one failing query cost only its own section; the loop
                ' continues with the next entry.
                Try
                    ' Selects every instance of the named class with all its properties; the query
                    ' only runs when Get is enumerated below.
                    Dim searcher As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher("SELECT * FROM " & itm)
                    ' The section element is created and appended before the query is enumerated.
                    ' If Get fails, the section is left in the document, empty or holding the
                    ' instances read so far.
                    Dim wmi_info As XmlNode = doc.CreateElement(wmi.strXMLnames(count))
                    root.AppendChild(wmi_info)
                    Dim instance As System.Management.ManagementObject
                    For Each instance In searcher.Get()
                        ' One child per returned instance, named by the parallel strXMLsubnames
                        ' entry, so a class with three instances yields three such children under
                        ' one section.
                        Dim wmi_subinfo As XmlNode = doc.CreateElement(wmi.strXMLsubnames(count))
                        Dim prop As System.Management.PropertyData
                        For Each prop In instance.Properties
                            ' The WMI property name becomes the element name. Every property gets
                            ' an element, so a property whose value is Nothing or an array still
                            ' appears, as an empty element.
                            Dim val As XmlNode = doc.CreateElement(prop.Name)
                            If prop.Value IsNot Nothing Then
                                If Not IsArray(prop.Value) Then
                                    ' Scalar values are turned into text with Convert.ToString, so
                                    ' numbers and dates follow the formatting rules of the current
                                    ' culture.
                                    val.InnerText = Convert.ToString(prop.Value)
                                End If
                            End If
                            wmi_subinfo.AppendChild(val)
                        Next prop

                        ' The instance element is attached only after all its properties are
                        ' added; if a property fails, the instance is lost and the catch below
                        ' ends this class.
                        wmi_info.AppendChild(wmi_subinfo)
                    Next instance
                Catch ex As Exception
                    ' Names the failing entry from strWMIValues so the message shows which query
                    ' failed.
                    MsgBox("[WMI_Requests] Fout tijdens ophalen van " & itm & vbCrLf & "Foutmelding: " & ex.Message)
                End Try
                ' count advances for every class, failed or not, so the three arrays stay in step.
                count = count + 1
            Next itm
            'Monitor info bepalen
            '---------------------------------------------------------------------------------------------------
            Try
                Dim subKeyDisplay As String()
                Dim subKeyInstances As String()
                Dim subKeyInstance As String
                Dim subKeyControl As RegistryKey
                Dim monitorInfo As String
                Dim monitorSerial As String

                ' Visits every subkey of Enum\DISPLAY. If that key is missing, OpenSubKey returns
                ' Nothing and the call throws, which the catch below reports, and the Monitors
                ' part is skipped entirely.
                subKeyDisplay = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\DISPLAY\").GetSubKeyNames()
                For Each subKeyInstance In subKeyDisplay
                    ' Only the first child (index 0) of each display subkey is examined further;
                    ' any other children are ignored.
                    subKeyInstances = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\DISPLAY\" + subKeyInstance).GetSubKeyNames()
                    subKeyControl = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\DISPLAY\" & subKeyInstance & "\" & subKeyInstances(0) & "\Control")
                    ' The Control subkey only serves as a gate; the EDID bytes themselves are read
                    ' from the sibling Device Parameters key.
                    If Not subKeyControl Is Nothing Then ' IF subkey with EDID is found then get EDID from the registry
                        subKeyControl = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\DISPLAY\" & subKeyInstance & "\" & subKeyInstances(0) & "\Device Parameters")
                        Dim o As Object
                        ' GetValue returns Nothing when the EDID value is absent, and IsArray is
                        ' False then, so the monitor is skipped without an error.
                        o = subKeyControl.GetValue("EDID")
                        If IsArray(o) Then
                            Dim i As Integer

                            ' Both strings are reset per monitor, so text from one display never
                            ' carries over to the next.
                            monitorSerial = ""
                            monitorInfo = ""
                            ' Scans every start position up to four before the end for three zero
                            ' bytes. The fourth byte is then the block's tag. For a match at
                            ' position i, the inner loops read o(i+4) through o(i+17). Each byte's
                            ' ToString is its decimal value, which is why the comparisons are
                            ' against strings such as "0" and "255".
                            For i = 0 To UBound(o) - 4
                                If o(i).ToString = "0" And o(i + 1).ToString = "0" And o(i + 2).ToString = "0" Then 'eerste byte is d.m.v 0 0 0 aangegeven dat dit een byte blok is
                                    ' Tag 255 is the monitor serial number block. Bytes i+5 to
                                    ' i+17 hold its text.
                                    If o(i + 3).ToString = "255" Then ' 09 serienummer
                                        Dim byteIndex As Integer
                                        For byteIndex = 1 To 14
                                            ' As in the name loop, zero bytes and the line feed
                                            ' (10) that ends the serial are dropped.
                                            If o(i + 3 + byteIndex) > 0 And Not o(i + 3 + byteIndex) = 10 Then
                                                ' Chr turns each byte into the character with that
                                                ' code, so the serial is rebuilt one character at a
                                                ' time.
                                                monitorSerial = monitorSerial & Chr(o(i + 3 + byteIndex))
                                            End If
                                        Next byteIndex
                                    ElseIf o(i + 3).ToString = "252" Then 'fc-> Display name
                                        Dim byteIndex As Integer
                                        For byteIndex = 1 To 14
                                            ' Zero bytes and the line feed (10) that ends the
                                            ' name are dropped. The space padding after it is
                                            ' trimmed when the model is written.
                                            If o(i + 3 + byteIndex) > 0 And Not o(i + 3 + byteIndex) = 10 Then
                                                ' Characters append in byte order; if more than one
                                                ' 252-tagged block is found, their text runs
                                                ' together in one string.
                                                monitorInfo = monitorInfo & Chr(o(i + 3 + byteIndex))
                                            End If
                                        Next byteIndex
                                    End If

                                End If
                            Next i 'next byte

                            'Add to xml
                            Dim monitorsInfo As XmlNode = doc.CreateElement("Monitors")
                            ' A new Monitors element is added for each display with EDID data, so
                            ' two monitors give two Monitors sections that each hold one Monitor.
                            root.AppendChild(monitorsInfo)

                            Dim monitorInfo_xml As XmlNode = doc.CreateElement("Monitor")
                            Dim model As XmlNode = doc.CreateElement("Model")
                            ' TrimEnd drops the trailing space padding that the byte filter above
                            ' keeps.
                            model.InnerText = monitorInfo.TrimEnd()
                            Dim serial As XmlNode = doc.CreateElement("SerialNumber")
                            serial.InnerText = monitorSerial.TrimEnd()
                            monitorInfo_xml.AppendChild(model)
                            monitorInfo_xml.AppendChild(serial)

                            monitorsInfo.AppendChild(monitorInfo_xml)

                        End If

                    End If

                Next subKeyInstance

            Catch ex As Exception
                ' An exception ends the whole monitor scan, but Monitors sections already appended
                ' stay in the document.
                MsgBox("[Monitor Info] Foutmelding: " & ex.Message)
            End Try
            'logicial drives bepalen
            '-------------------------------------------------------------------------------------------------------------------------
            Try
                Dim driveslist() As String
                Dim drivenumbers As Integer
                Dim HardDiskNumber As Integer
                Dim drivesInfo As XmlNode = doc.CreateElement("LogicalDrives")
                Dim driveInfo As XmlNode
                Dim driveLetter As XmlNode
                root.AppendChild(drivesInfo)
                ' Each entry is a root string such as "C:\"; Chars(0) gives the letter and
                ' Substring(0, 2) gives "C:".
                driveslist = IO.Directory.GetLogicalDrives
                For drivenumbers = 0 To IO.Directory.GetLogicalDrives.Length - 1
                    ' Drive letters A and B are skipped. HardDiskNumber is the number of the
                    ' physical disk that holds the letter's partition; a letter on no disk
                    ' partition (CD, network drive) gets -1, which no disk has.
                    If driveslist(drivenumbers).Chars(0) >= "C" Then
                        ' Reset for every letter so that a disk number found for the previous
                        ' drive is not reused when this letter has no partition link.
                        HardDiskNumber = -1
                        ' The whole Win32_LogicalDiskToPartition association is queried again for
                        ' each drive letter. Each link pairs a partition (Antecedent) with a
                        ' logical disk (Dependent).
                        For Each link As System.Management.ManagementObject In New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_LogicalDiskToPartition").Get()
                            ' The Dependent path ends in the quoted device ID, so for "D:\" the
                            ' test is whether it ends with "D:" in double quotes. This also keeps
                            ' "D:" from matching a longer name.
                            If link("Dependent").ToString.EndsWith("""" & driveslist(drivenumbers).Substring(0, 2) & """") Then
                                ' The Antecedent text holds a partition ID such as Disk #1,
                                ' Partition #0. Splitting on "Disk #" and taking the part before
                                ' the first comma yields "1", which CInt turns into 1.
                                HardDiskNumber = CInt(Split(Split(link("Antecedent"), "Disk #")(1), ",")(0))
                            End If
                        Next
                        ' A new cSerial is created for each drive and asked for the disk number
                        ' found above, which is -1 when no link matched.
                        Dim objSerial As New cSerial
                        Dim FirmwareRev As String
                        Dim SerialNumber As String
                        Dim ModelNumber As String
                        driveInfo = doc.CreateElement("LogicalDrive")
                        drivesInfo.AppendChild(driveInfo)
                        driveLetter = doc.CreateElement("DriveLetter")
                        ' Only the letter is stored, without the colon or backslash.
                        driveLetter.InnerText = driveslist(drivenumbers).Chars(0)
                        driveInfo.AppendChild(driveLetter)

                        ' When this returns False, the LogicalDrive element keeps just its
                        ' DriveLetter child. Only after True are the three strings passed in used
                        ' as the disk's serial, model and firmware.
                        If objSerial.GetHDData(HardDiskNumber, SerialNumber, ModelNumber, FirmwareRev) Then

                            Dim serial As XmlNode = doc.CreateElement("SerialNumber")
                            serial.InnerText = SerialNumber
                            driveInfo.AppendChild(serial)

                            Dim model As XmlNode = doc.CreateElement("ModelNumber")
                            model.InnerText = ModelNumber
                            driveInfo.AppendChild(model)

                            Dim revision As XmlNode = doc.CreateElement("FirmwareRevision")
                            revision.InnerText = FirmwareRev
                            driveInfo.AppendChild(revision)

                        End If
                    End If
                Next
            Catch ex As Exception
                ' One failing drive stops the loop, and drives not yet reached get no element; the
                ' ones already written stay.
                MsgBox("[Smart Info] Foutmelding: " & ex.Message)
            End Try

            'Memory info bepalen
            '------------------------------------------------------------------------------------------
            Try
                ' CreateInstance and a successful Init must come before any query on this object;
                ' every Get call below relies on them.
                Dim oCPUID As New CPUIDSDK()
                Dim nProcessor As Integer
                Dim cInstrSet As String
                Dim nMemoryModuleType As Integer
                Dim fSize As Single
                Dim fFreq As Single
                Dim nCoreFreq As Integer
                Dim nCoreSpeed As Integer
                Dim nWidth As Integer
                Dim nSlotsNumber As Integer
                Dim nModulesNumber As Integer
                Dim nSlotSelected As Integer
                Dim nSlot As Integer
                Dim nModule As Integer
                Dim nSPDnumber As Integer
                Dim nSlotSelectedSPD As Integer

                'Uitvoeren van de Cpuid-sdk
                oCPUID.CreateInstance()
                ' When Init returns False, no CPUs, MainBoard or MemoryModules elements are
                ' written at all.
                If oCPUID.Init(Nothing) Then

                    'nProcessor kun je op omhoog dus bij bv 2 processoren kun je
                    'deze gewoon checken door het ophogen van de integer
                    Dim CPUInfos As XmlNode
                    Dim CPUInfo As XmlNode
                    Dim Model As XmlNode
                    Dim CodeName As XmlNode
                    Dim InstructionSet As XmlNode
                    Dim Specification As XmlNode
                    Dim Package As XmlNode
                    Dim Revision As XmlNode
                    Dim CoreClockFrequency As XmlNode
                    Dim ProcessorCoreClock As XmlNode
                    cInstrSet = ""
                    fFreq = 0
                    nCoreFreq = 0
                    ' Every processor query below uses index 0, so exactly one CPU element is
                    ' produced.
                    nProcessor = 0

                    CPUInfos = doc.CreateElement("CPUs")
                    root.AppendChild(CPUInfos)
                    ' CPUInfo is filled first and attached to CPUs only after the clock elements
                    ' are added.
                    CPUInfo = doc.CreateElement("CPU")

                    'model
                    Model = doc.CreateElement("Model")
                    Model.InnerText = oCPUID.GetProcessorName(nProcessor)
                    CPUInfo.AppendChild(Model)
                    'codename
                    CodeName = doc.CreateElement("CodeName")
                    CodeName.InnerText = oCPUID.GetProcessorCodeName(nProcessor)
                    CPUInfo.AppendChild(CodeName)
                    'Specification
                    Specification = doc.CreateElement("Specs")
                    Specification.InnerText = oCPUID.GetProcessorSpecification(nProcessor)
                    CPUInfo.AppendChild(Specification)
                    'package
                    Package = doc.CreateElement("Package")
                    Package.InnerText = oCPUID.GetProcessorPackage(nProcessor)
                    CPUInfo.AppendChild(Package)
                    'revision
                    Revision = doc.CreateElement("Revision")
                    Revision.InnerText = oCPUID.GetProcessorStepping(nProcessor)
                    CPUInfo.AppendChild(Revision)

                    'Instructionset
                    cInstrSet = ""
                    ' The flags are concatenated in a fixed order with their own separators. For
                    ' example, with MMX, SSE and SSE2 available, the result is "MMX , SSE, SSE2";
                    ' MMX_PLUS adds " (+)" straight after "MMX ".
                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET.MMX) Then
                        cInstrSet = cInstrSet & "MMX "
                    End If
                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET.MMX_PLUS) Then
                        cInstrSet = cInstrSet & " (+)"
                    End If
                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET._3DNOW) Then
                        cInstrSet = cInstrSet & ", 3DNow!"
                    End If
                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET._3DNOW_PLUS) Then
                        cInstrSet = cInstrSet & " (+)"
                    End If
                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET.SSE) Then
                        cInstrSet = cInstrSet & ", SSE"
                    End If
                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET.SSE2) Then
                        cInstrSet = cInstrSet & ", SSE2"
                    End If
                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET.SSE3) Then
                        cInstrSet = cInstrSet & ", SSE3"
                    End If

                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET.SSSE3) Then
                        cInstrSet = cInstrSet & ", SSSE3"
                    End If
                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET.SSE4_1) Then
                        cInstrSet = cInstrSet & ", SSE4.1"
                    End If
                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET.SSE4_2) Then
                        cInstrSet = cInstrSet & ", SSE4.2"
                    End If

                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET.SSE4A) Then
                        cInstrSet = cInstrSet & ", SSE4A"
                    End If

                    If oCPUID.IsProcessorInstructionSetAvailable(nProcessor, CPUID_INSTR_SET.X86_64) Then
                        cInstrSet = cInstrSet & ", x86-64"
                    End If

                    InstructionSet = doc.CreateElement("InstructionSet")
                    InstructionSet.InnerText = cInstrSet
                    CPUInfo.AppendChild(InstructionSet)
                    'Clockspeed
                    fFreq = oCPUID.GetProcessorCoreClockFrequency(nProcessor, nCoreFreq)

                    ' Each clock element is written only when IS_F_DEFINED accepts the returned
                    ' value; otherwise the element is left out rather than written empty.
                    If oCPUID.IS_F_DEFINED(fFreq) Then
                        ' cInstrSet is reused as scratch text here. A frequency of 2394.57 rounds
                        ' to 2394.6 and is written as "2394.6 MHz", with the decimal separator of
                        ' the current culture.
                        cInstrSet = CStr(Math.Round(fFreq, 1))
                        CoreClockFrequency = doc.CreateElement("CoreClockFrequency")
                        CoreClockFrequency.InnerText = cInstrSet & " MHz"
                        CPUInfo.AppendChild(CoreClockFrequency)
                    End If

                    ' The multiplier is written unrounded with an "x " prefix, so 12 becomes "x
                    ' 12".
                    fFreq = oCPUID.GetProcessorCoreClockMultiplier(nProcessor, nCoreFreq)
                    If oCPUID.IS_F_DEFINED(fFreq) Then
                        cInstrSet = CStr(fFreq)
                        ProcessorCoreClock = doc.CreateElement("ProcessorCoreClock")
                        ProcessorCoreClock.InnerText = "x " & cInstrSet
                        CPUInfo.AppendChild(ProcessorCoreClock)
                    End If

                    CPUInfos.AppendChild(CPUInfo)

                    'northbridge

                    Dim Northbridge As XmlNode = doc.CreateElement("MainBoard")
                    ' MainBoard is appended under CPUs, not under the root, and holds the north
                    ' bridge vendor, model and revision plus the memory size.
                    Dim Vendor As XmlNode = doc.CreateElement("Vendor")
                    Vendor.InnerText = oCPUID.GetNorthBridgeVendor
                    Northbridge.AppendChild(Vendor)
                    Dim NBModel As XmlNode = doc.CreateElement("Model")
                    NBModel.InnerText = oCPUID.GetNorthBridgeModel
                    Northbridge.AppendChild(NBModel)
                    Dim NBrevision As XmlNode = doc.CreateElement("Revision")
                    NBrevision.InnerText = oCPUID.GetNorthBridgeRevision
                    Northbridge.AppendChild(NBrevision)

                    Dim Memorysize As XmlNode = doc.CreateElement("MemorySize")
                    Memorysize.InnerText = oCPUID.GetMemorySize
                    Northbridge.AppendChild(Memorysize)
                    CPUInfos.AppendChild(Northbridge)
                    'moduleinfo
                    '------------------------------------------------------

                    Dim Memorymodules As XmlNode = doc.CreateElement("MemoryModules")
                    Dim Memorymodule As XmlNode
                    Dim modMemoryModuleType As XmlNode
                    Dim modModuleSize As XmlNode
                    Dim modMaxFrequency As XmlNode
                    Dim modPartNumber As XmlNode
                    Dim modSpecification As XmlNode
                    Dim modVendor As XmlNode
                    Dim modSPDindex As XmlNode
                    Dim modSlotNumber As XmlNode

                    Dim NumberOfSPDModules As XmlNode
                    nMemoryModuleType = 0
                    ' This count sets how many MemoryModule elements the loop further down writes,
                    ' one per SPD index from 0 to the count minus one.
                    nSPDnumber = oCPUID.GetNumberOfSPDModules
                    NumberOfSPDModules = doc.CreateElement("NumberOfSPDModules")
                    NumberOfSPDModules.InnerText = nSPDnumber.ToString
                    Memorymodules.AppendChild(NumberOfSPDModules)

                    ' Fills the four variables passed in. Only nSlotsNumber, nModulesNumber and
                    ' the bit mask nSlotSelected are written out or used below.
                    oCPUID.GetMemorySlotsConfig(nSlotsNumber, nModulesNumber, nSlotSelected, nWidth)

                    nSlot = 0
                    Dim szSlots(0 To 7) As String

                    ' Packs the labels of the set bits into szSlots from index 0 in ascending bit
                    ' order. With nSlotSelected = 5 (bits 0 and 2), szSlots(0) = "Slot 0",
                    ' szSlots(1) = "Slot 2" and nSlot ends at 2.
                    If nSlotSelected <> 0 Then
                        If (nSlotSelected And (1)) <> 0 Then
                            szSlots(nSlot) = "Slot 0"
                            nSlot += 1
                        End If
                        If (nSlotSelected And (2)) <> 0 Then
                            szSlots(nSlot) = "Slot 1"
                            nSlot += 1
                        End If
                        If (nSlotSelected And (4)) <> 0 Then
                            szSlots(nSlot) = "Slot 2"
                            nSlot += 1
                        End If
                        If (nSlotSelected And (8)) <> 0 Then
                            szSlots(nSlot) = "Slot 3"
                            nSlot += 1
                        End If
                        If (nSlotSelected And (16)) <> 0 Then
                            szSlots(nSlot) = "Slot 4"
                            nSlot += 1
                        End If
                        If (nSlotSelected And (32)) <> 0 Then
                            szSlots(nSlot) = "Slot 5"
                            nSlot += 1
                        End If
                        If (nSlotSelected And (64)) <> 0 Then
                            szSlots(nSlot) = "Slot 6"
                            nSlot += 1
                        End If
                        If (nSlotSelected And (128)) <> 0 Then
                            szSlots(nSlot) = "Slot 7"
                            nSlot += 1
                        End If

                    End If

                    Dim NumberOfMemorySlots As XmlNode = doc.CreateElement("NumberOfMemorySlots")
                    NumberOfMemorySlots.InnerText = nSlotsNumber.ToString
                    Memorymodules.AppendChild(NumberOfMemorySlots)

                    Dim UsedModuleSlots As XmlNode = doc.CreateElement("UsedModuleSlots")
                    UsedModuleSlots.InnerText = nModulesNumber.ToString
                    Memorymodules.AppendChild(UsedModuleSlots)

                    For nModule = 0 To nSPDnumber - 1

                        Memorymodule = doc.CreateElement("MemoryModule")
                        modSPDindex = doc.CreateElement("SPDindex")
                        modSPDindex.InnerText = CStr(nModule)
                        Memorymodule.AppendChild(modSPDindex)

                        ' SPD index k is paired with the k-th set slot bit. In the example above,
                        ' module 1 is labelled "Slot 2". Entries never filled are Nothing, and
                        ' those modules get no SlotNumber element.
                        If (szSlots(nModule) IsNot Nothing) Then
                            modSlotNumber = doc.CreateElement("SlotNumber")
                            modSlotNumber.InnerText = szSlots(nModule)
                            Memorymodule.AppendChild(modSlotNumber)
                        End If

                        modVendor = doc.CreateElement("Vendor")
                        modVendor.InnerText = oCPUID.GetSPDModuleManufacturer(nModule)
                        Memorymodule.AppendChild(modVendor)

                        modMemoryModuleType = doc.CreateElement("ModuleType")
                        ' Codes 1 to 9 map to fixed names. Any other value, including 0, is
                        ' written as "Unknow type: " followed by the number.
                        nMemoryModuleType = oCPUID.GetSPDModuleType(nModule)
                        cInstrSet = ""
                        If nMemoryModuleType = 1 Then
                            cInstrSet = "SPM RAM"
                        ElseIf nMemoryModuleType = 2 Then
                            cInstrSet = "RDRAM"
                        ElseIf nMemoryModuleType = 3 Then
                            cInstrSet = "EDO RAM"
                        ElseIf nMemoryModuleType = 4 Then
                            cInstrSet = "FPM RAM"
                        ElseIf nMemoryModuleType = 5 Then
                            cInstrSet = "SDRAM"
                        ElseIf nMemoryModuleType = 6 Then
                            cInstrSet = "DDR SDRAM"
                        ElseIf nMemoryModuleType = 7 Then
                            cInstrSet = "DDR2 SDRAM"
                        ElseIf nMemoryModuleType = 8 Then
                            cInstrSet = "DDR2 SDRAM FB"
                        ElseIf nMemoryModuleType = 9 Then
                            cInstrSet = "DDR3 SDRAM"
                        Else
                            cInstrSet = "Unknow type: " & nMemoryModuleType.ToString
                        End If
                        modMemoryModuleType.InnerText = cInstrSet
                        Memorymodule.AppendChild(modMemoryModuleType)

                        modModuleSize = doc.CreateElement("ModuleSize")
                        modModuleSize.InnerText = oCPUID.GetSPDModuleSize(nModule)
                        Memorymodule.AppendChild(modModuleSize)

                        modMaxFrequency = doc.CreateElement("MaxFrequency")
                        modMaxFrequency.InnerText = oCPUID.GetSPDModuleMaxFrequency(nModule)
                        Memorymodule.AppendChild(modMaxFrequency)

                        modPartNumber = doc.CreateElement("PartNumber")
                        modPartNumber.InnerText = oCPUID.GetSPDModulePartNumber(nModule)
                        Memorymodule.AppendChild(modPartNumber)

                        modSpecification = doc.CreateElement("Specification")
                        modSpecification.InnerText = oCPUID.GetSPDModuleSpecification(nModule)
                        Memorymodule.AppendChild(modSpecification)

                        Memorymodules.AppendChild(Memorymodule)

                    Next
                    ' MemoryModules goes under CPUs together with the count, slot and per-module
                    ' elements built above.
                    CPUInfos.AppendChild(Memorymodules)

                Else

                    ' The message only reports that Init failed; the sections gathered earlier are
                    ' still saved.
                    MsgBox("CPUID SDK niet geladen")

                End If

            Catch ex As Exception
                MsgBox("[Memory Info] Foutmelding: " & ex.Message)
            End Try

            ' Reached whenever the per-section blocks absorb their own errors. Save writes the
            ' whole document to the fixed path and replaces any file already there.
            doc.Save("c:\test.xml")
        Catch ex As Exception
            MsgBox("[Button1_Click] fout in functie: " & ex.Message)
        End Try
        ' Shown after either outcome of the outer Try, even when the save failed.
        MsgBox("Done")

    End Sub

End Class
