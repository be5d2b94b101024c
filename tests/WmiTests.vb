''' <summary>
''' Tests the WMI part of "Maak XML" against repository files. The class names and element names
''' come from cWMI's parallel arrays, strWMIValues, strXMLnames and strXMLsubnames.
''' cSerial.GetHDData is checked directly against Win32_DiskDrive instances.
''' </summary>
Public Class WmiTests

    ' One instance a class, with a scalar, an array and a null property.
    Private Function Classes(ByVal names As IEnumerable(Of String)) As String()
        ' Capabilities holds Item children and Signature is empty; the expected output writes both
        ' as empty elements.
        Return names.Select(Function(name) "<Class Name=""" & name & """><Instance><Name>" & name & "</Name>" &
                                           "<Capabilities><Item>3</Item><Item>4</Item></Capabilities><Signature/></Instance></Class>").ToArray()
    End Function

    <Fact>
    Sub MaakXmlWritesEachWmiClassUnderItsOwnNames()
        Dim wmi As New cWMI()
        WmiRepository(Classes(wmi.strWMIValues))
        ClickMaakXml()
        Dim doc As XmlDocument = Written()
        ' The root's children must follow strWMIValues in order, one per class at position i.
        For i As Integer = 0 To wmi.strWMIValues.Length - 1
            Assert.Equal("<" & wmi.strXMLnames(i) & "><" & wmi.strXMLsubnames(i) & "><Name>" & wmi.strWMIValues(i) & "</Name><Capabilities /><Signature /></" &
                         wmi.strXMLsubnames(i) & "></" & wmi.strXMLnames(i) & ">", doc.DocumentElement.ChildNodes(i).OuterXml)
        Next
    End Sub

    <Fact>
    Sub AMissingClassShowsItsMessageAndTheNextClassKeepsItsNames()
        ' Skip(1) drops the first class, Win32_DiskDrive. Its element is still written, empty, as
        ' the first child, and the next class keeps its names.
        WmiRepository(Classes(New cWMI().strWMIValues.Skip(1)))
        Dim boxes As List(Of String) = ClickMaakXml()
        Assert.StartsWith("[WMI_Requests] Fout tijdens ophalen van Win32_DiskDrive", boxes(0))
        Dim doc As XmlDocument = Written()
        Assert.Equal("<DiskDrives />", doc.DocumentElement.ChildNodes(0).OuterXml)
        Assert.Equal("Win32_LogicalDisk", doc.SelectSingleNode("/ComputerInfo/LogicalDisks/LogicalDisk/Name").InnerText)
    End Sub

    <Fact>
    Sub GetHDDataFindsADiskByItsNumber()
        ' Index 1 comes before Index 0, so GetHDData must match on Index rather than position;
        ' index 2 matches no disk and gives False.
        WmiRepository("<Class Name=""Win32_DiskDrive"">" &
                      "<Instance><Index>1</Index><Model>ST3500418AS</Model><SerialNumber>9VM1ABCD</SerialNumber><FirmwareRevision>CC38</FirmwareRevision></Instance>" &
                      "<Instance><Index>0</Index><Model>WDC WD5000AAKS</Model><SerialNumber>WD-WCAWF123</SerialNumber><FirmwareRevision>05.01D05</FirmwareRevision></Instance></Class>")
        Dim serial As String = Nothing, model As String = Nothing, firmware As String = Nothing
        Assert.True(New cSerial().GetHDData(0, serial, model, firmware))
        Assert.Equal({"WD-WCAWF123", "WDC WD5000AAKS", "05.01D05"}, {serial, model, firmware})
        Assert.False(New cSerial().GetHDData(2, serial, model, firmware))
    End Sub

End Class
