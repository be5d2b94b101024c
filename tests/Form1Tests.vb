''' <summary>
''' Tests Form1 end to end. Each test first writes the machine data the program reads: DISPLAY
''' registry keys for monitors and a CPUID SDK data file. It then clicks "Maak XML" through
''' ClickMaakXml and checks the elements of the document read back with Written. The first test
''' instead runs the assembly's entry point and closes the window from a timer. All tests share
''' environment variables and c:\test.xml, which is why Machine turns off test parallelization.
''' </summary>
Public Class Form1Tests

    <Fact>
    Sub StartOpensTheWindowWithMaakXml()
        ' Stays Nothing if the timer never finds the window, so the assert then fails instead of
        ' passing.
        Dim caption As String = Nothing
        ' Ticks run on the message loop that the entry point starts; without them the Invoke below
        ' would block until someone closed the window by hand.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   ' Stopped first so a later tick does not look for a window that
                                   ' is already closing; Single throws unless exactly one Form1 is
                                   ' open.
                                   timer.Stop()
                                   Dim window As Form1 = Application.OpenForms.OfType(Of Form1)().Single()
                                   caption = window.Button1.Text
                                   ' Closing the main form ends the message loop, which lets the
                                   ' entry point call return.
                                   window.Close()
                               End Sub
        timer.Start()
        GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, Nothing)
        Assert.Equal("Maak XML", caption)
    End Sub

    <Fact>
    Sub MaakXmlWritesMonitorsAndCpus()
        ' The EDID texts end in a line feed and spaces, yet the expected Model and SerialNumber
        ' lack them, so the program trims them from each block's text.
        AddMonitor(DisplayKey(), "DELA06A", True, Edid("DELL U2410" & vbLf & "  ", "F525M0AS12C" & vbLf & " "))
        ' With this data, "MMX SSE SSE2 X86_64" is expected as "MMX , SSE, SSE2, x86-64". The
        ' single module in slot 2 with type 7 gives UsedModuleSlots 1, "Slot 2" and "DDR2 SDRAM".
        CpuidData("ProcessorName=Intel Core 2 Duo E8400", "ProcessorCodeName=Wolfdale", "ProcessorSpecification=E8400 @ 3.00GHz",
                  "ProcessorPackage=LGA775", "ProcessorStepping=E0", "InstructionSets=MMX SSE SSE2 X86_64",
                  "CoreClockFrequency=3000", "CoreClockMultiplier=9", "NorthBridgeVendor=Intel", "NorthBridgeModel=P45",
                  "NorthBridgeRevision=A1", "MemorySize=4096", "MemorySlots=4", "MemoryWidth=64",
                  "SPDModule=2|Kingston|7|2048|400|KHX6400D2/2G|PC2-6400")

        Dim boxes As List(Of String) = ClickMaakXml()

        ' Boxes keeps the texts in the order shown, so the last one must be the closing "Done".
        Assert.Equal("Done", boxes.Last())
        Dim doc As XmlDocument = Written()
        Assert.Equal("<Monitors><Monitor><Model>DELL U2410</Model><SerialNumber>F525M0AS12C</SerialNumber></Monitor></Monitors>",
                     doc.SelectSingleNode("/ComputerInfo/Monitors").OuterXml)
        ' The frequency 3000 is written as "3000 MHz" and the multiplier 9 as "x 9"; MainBoard and
        ' MemoryModules sit inside CPUs, after CPU.
        Assert.Equal("<CPUs><CPU><Model>Intel Core 2 Duo E8400</Model><CodeName>Wolfdale</CodeName><Specs>E8400 @ 3.00GHz</Specs>" &
                     "<Package>LGA775</Package><Revision>E0</Revision><InstructionSet>MMX , SSE, SSE2, x86-64</InstructionSet>" &
                     "<CoreClockFrequency>3000 MHz</CoreClockFrequency><ProcessorCoreClock>x 9</ProcessorCoreClock></CPU>" &
                     "<MainBoard><Vendor>Intel</Vendor><Model>P45</Model><Revision>A1</Revision><MemorySize>4096</MemorySize></MainBoard>" &
                     "<MemoryModules><NumberOfSPDModules>1</NumberOfSPDModules><NumberOfMemorySlots>4</NumberOfMemorySlots>" &
                     "<UsedModuleSlots>1</UsedModuleSlots><MemoryModule><SPDindex>0</SPDindex><SlotNumber>Slot 2</SlotNumber>" &
                     "<Vendor>Kingston</Vendor><ModuleType>DDR2 SDRAM</ModuleType><ModuleSize>2048</ModuleSize><MaxFrequency>400</MaxFrequency>" &
                     "<PartNumber>KHX6400D2/2G</PartNumber><Specification>PC2-6400</Specification></MemoryModule></MemoryModules></CPUs>",
                     doc.SelectSingleNode("/ComputerInfo/CPUs").OuterXml)
    End Sub

    ' Every instruction set, and no clock values: both clock elements are left out.
    <Fact>
    Sub InstructionSetTextAndUndefinedClocks()
        ' With no clock lines, CPUIDSDK.Number returns its undefined value for both, and
        ' IS_F_DEFINED is false for it.
        CpuidData("InstructionSets=MMX MMX_PLUS _3DNOW _3DNOW_PLUS SSE SSE2 SSE3 SSSE3 SSE4_1 SSE4_2 SSE4A X86_64")
        ClickMaakXml()
        Dim cpu As XmlNode = Written().SelectSingleNode("//CPU")
        ' A set together with its _PLUS partner gives one name with " (+)", keeping the two spaces
        ' after MMX; underscores in SSE4_1 and SSE4_2 become dots.
        Assert.Equal("MMX  (+), 3DNow! (+), SSE, SSE2, SSE3, SSSE3, SSE4.1, SSE4.2, SSE4A, x86-64", cpu("InstructionSet").InnerText)
        Assert.Null(cpu("CoreClockFrequency"))
        Assert.Null(cpu("ProcessorCoreClock"))
    End Sub

    <Fact>
    Sub ModuleTypeNamesAndPackedSlotNames()
        ' Types 1 to 8 in slots 0 to 7: every bit of the mask gives its slot name, in order.
        CpuidData(Enumerable.Range(0, 8).Select(Function(n) "SPDModule=" & n & "|V|" & (n + 1) & "|1|1|P|S").ToArray())
        ' The eight slots set bits 0 to 7 of the slot mask, 255 in all; the expected SlotNumber
        ' names follow the bits upward.
        ClickMaakXml()
        Assert.Equal({"SPM RAM", "RDRAM", "EDO RAM", "FPM RAM", "SDRAM", "DDR SDRAM", "DDR2 SDRAM", "DDR2 SDRAM FB"}, ModuleValues("ModuleType"))
        Assert.Equal(Enumerable.Range(0, 8).Select(Function(n) "Slot " & n), ModuleValues("SlotNumber"))

        ' Type 9 and codes outside 1 to 9; slots 1, 3 and 3 pack two names, so the third module has none.
        CpuidData("SPDModule=1|V|9|1|1|P|S", "SPDModule=3|V|12|1|1|P|S", "SPDModule=3|V|0|1|1|P|S")
        ' Slots 1, 3 and 3 give the mask 2 Or 8 Or 8 = 10, which has two set bits, hence two names
        ' for three modules.
        ClickMaakXml()
        ' Codes outside 1 to 9 keep their number after the program's own "Unknow type: " text.
        Assert.Equal({"DDR3 SDRAM", "Unknow type: 12", "Unknow type: 0"}, ModuleValues("ModuleType"))
        Assert.Equal({"Slot 1", "Slot 3"}, ModuleValues("SlotNumber"))
    End Sub

    <Fact>
    Sub DisplayKeyWithoutControlGivesNoMonitor()
        ' Without a Control subkey, the test expects no Monitors element at all, not an empty one.
        AddMonitor(DisplayKey(), "DELA06A", False, Edid("DELL U2410", "F525M0AS12"))
        ClickMaakXml()
        Assert.Null(Written().SelectSingleNode("//Monitors"))
    End Sub

    <Fact>
    Sub CpuidInitFailingSaysNotLoadedAndLeavesOutCpus()
        ' The folder exists but the file does not, so CPUIDSDK.Init fails its read and returns
        ' False.
        Environment.SetEnvironmentVariable("CPUIDSDK_DATA", Path.Combine(TempFolder(), "missing.txt"))
        ' Contains on the list needs a box whose text equals this exactly.
        Assert.Contains("CPUID SDK niet geladen", ClickMaakXml())
        Assert.Null(Written().SelectSingleNode("//CPUs"))
    End Sub

    ''' <summary>
    ''' The name goes into the XPath unescaped; // searches the whole document.
    ''' </summary>
    Private Function ModuleValues(ByVal name As String) As String()
        Return Written().SelectNodes("//MemoryModule/" & name).Cast(Of XmlNode)().Select(Function(node) node.InnerText).ToArray()
    End Function

    Private Sub AddMonitor(ByVal display As RegistryKey, ByVal name As String, ByVal withControl As Boolean, ByVal edid() As Byte)
        ' The instance key name is fixed, so a second call with the same monitor name reuses the
        ' same key.
        Dim instance As RegistryKey = display.CreateSubKey(name & "\5&1a2b3c&0&UID256")
        If withControl Then instance.CreateSubKey("Control")
        instance.CreateSubKey("Device Parameters").SetValue("EDID", edid)
    End Sub

    ' A 128-byte EDID without zero bytes but in its descriptor blocks: the name block at 72 and the
    ' serial number block at 90, each with up to 13 bytes of text.
    Private Function Edid(ByVal model As String, ByVal serial As String) As Byte()
        Dim bytes As Byte() = Enumerable.Repeat(CByte(1), 128).ToArray()
        For Each block In {New With {.Start = 72, .Tag = 252, .Text = model}, New With {.Start = 90, .Tag = 255, .Text = serial}}
            ' Clearing 18 bytes makes each block zero apart from its tag and text; the text starts
            ' 5 bytes in, leaving 13. For example, "DELL U2410" plus a line feed and two spaces
            ' fills exactly those 13 bytes.
            Array.Clear(bytes, block.Start, 18)
            bytes(block.Start + 3) = block.Tag
            ' Bytes after a shorter text stay zero up to the block's end.
            Text.Encoding.ASCII.GetBytes(block.Text, 0, block.Text.Length, bytes, block.Start + 5)
        Next
        Return bytes
    End Function

End Class
