''' <summary>
''' Tests the module's file, XML, scheduled-task and service helpers directly, inside Boxes so every
''' message box is closed and its text kept. An empty list therefore means the helper reported
''' nothing. The WMI helpers work against a repository file that WmiRepository writes and
''' System.Management reads and saves back.
''' </summary>
Public Class Module1Tests

    <Fact>
    Sub WrittenFilesAreReadBack()
        Dim folder As String = TempFolder()
        ' A fresh temporary folder means neither file exists before the writes.
        Dim textFile As String = Path.Combine(folder, "notes.txt"), binaryFile As String = Path.Combine(folder, "edid.bin")
        Assert.Empty(Boxes(Sub()
                               Assert.True(writeFile(textFile, "Maak XML" & vbCrLf))
                               Assert.True(writeFile(binaryFile, New Byte() {0, 255, 10}))
                               Assert.Equal("Maak XML" & vbCrLf, readFile(textFile))
                               Assert.Equal(New Byte() {0, 255, 10}, readBinaryFile(binaryFile))
                               Assert.Equal("Maak XML" & vbCrLf, readTextFile(textFile, FileMode.Open, FileAccess.Read, FileShare.Read))
                           End Sub))
    End Sub

    <Fact>
    Sub ExistingFilesStayAndMissingFilesReadEmpty()
        Dim folder As String = TempFolder()
        Dim textFile As String = Path.Combine(folder, "notes.txt"), binaryFile As String = Path.Combine(folder, "edid.bin")
        ' Both files exist beforehand, so each writeFile is expected to return False and leave
        ' "first" in place, the binary write included.
        File.WriteAllText(textFile, "first")
        File.WriteAllText(binaryFile, "first")
        Dim messages As List(Of String) = Boxes(Sub()
                                                    Assert.False(writeFile(textFile, "second"))
                                                    Assert.False(writeFile(binaryFile, New Byte() {1}))
                                                    ' A missing text file reads as "" and a missing
                                                    ' binary file as Nothing, each with a box.
                                                    Assert.Equal("", readFile(Path.Combine(folder, "missing.txt")))
                                                    Assert.Null(readBinaryFile(Path.Combine(folder, "missing.bin")))
                                                End Sub)
        Assert.Equal({"first", "first"}, {File.ReadAllText(textFile), File.ReadAllText(binaryFile)})
        ' Boxes appear in call order: two for existing files, then one per failed read. The text
        ' read's box names getTextFileContent rather than readFile.
        Assert.Equal(4, messages.Count)
        Assert.EndsWith("bestand bestaat al", messages(0))
        Assert.EndsWith("bestand bestaat al", messages(1))
        Assert.StartsWith("[getTextFileContent] fout bij lezen", messages(2))
        Assert.StartsWith("[readBinaryFile] fout in functie", messages(3))
    End Sub

    <Fact>
    Sub XmlBuiltIsReadBack()
        Dim doc As New XmlDocument()
        Dim root As XmlNode = doc.AppendChild(doc.CreateElement("ComputerInfo"))
        Dim disk As XmlNode = Nothing
        Assert.Empty(Boxes(Sub()
                               disk = appendNode(doc, root, "DiskDrive")
                               appendTextNode(doc, disk, "Model", "WDC WD5000AAKS")
                               ' The later asserts expect getNodeText to give this call's value
                               ' for "MODEL", and getNode and getAttribute to match names whatever
                               ' their case.
                               appendTextNode(doc, disk, "model", "", "ST3500418AS")
                               appendAttribute(doc, disk, "Index", "0")
                           End Sub))
        Assert.Same(disk, getNode(root, "DISKDRIVE"))
        Assert.Equal("ST3500418AS", getNodeText(disk, "MODEL"))
        Assert.Equal("0", getAttribute(disk, "index"))
    End Sub

    <Fact>
    Sub AnInvalidNameGivesTheDummyNode()
        Dim doc As New XmlDocument()
        Dim root As XmlNode = doc.AppendChild(doc.CreateElement("ComputerInfo"))
        Dim node As XmlNode = Nothing
        ' The space makes "Disk Drive" an invalid XML name, so creating the element fails; a node
        ' named dummy is expected in its place as root's first child.
        Dim messages As List(Of String) = Boxes(Sub() node = appendNode(doc, root, "Disk Drive"))
        Assert.Equal("dummy", node.Name)
        Assert.Same(node, root.FirstChild)
        Assert.StartsWith("[appendNode] fout tijdens aanmaken node 'Disk Drive'", Assert.Single(messages))
    End Sub

    <Fact>
    Sub CreatedTaskIsFoundByQueryTask()
        WmiRepository("<Class Name=""Win32_ScheduledJob""/>")
        Assert.Empty(Boxes(Sub()
                               ' Create adds the instance with the next JobId, 1 in an empty
                               ' class, and saves the repository file.
                               Assert.True(CreateTask("c:\tools\inventory.exe /silent", "********020000.000000+060", 1))
                               ' The task is found by the executable name that appears within its
                               ' command line.
                               Assert.True(QueryTask("inventory.exe"))
                               Assert.False(QueryTask("backup.exe"))
                           End Sub))
    End Sub

    <Fact>
    Sub CreateTaskFailsWithoutScheduledJobs()
        ' With no classes, FindClass throws for Win32_ScheduledJob; CreateTask is expected to show
        ' one box and return False.
        WmiRepository()
        Dim created As Boolean = True
        Dim messages As List(Of String) = Boxes(Sub() created = CreateTask("c:\tools\inventory.exe", "********020000.000000+060", 1))
        Assert.False(created)
        Assert.StartsWith("[CreateTask] fout in functie", Assert.Single(messages))
    End Sub

    <Fact>
    Sub ServiceIsStoppedAndStartedByItsDisplayName()
        ' Name and DisplayName differ, so the helpers must look the service up by DisplayName.
        WmiRepository("<Class Name=""Win32_Service""><Instance><Name>Spooler</Name><DisplayName>Print Spooler</DisplayName><Started>True</Started></Instance></Class>")
        Assert.Empty(Boxes(Sub()
                               ' "." and "localhost" both pass ManagementScope.Connect; each
                               ' InvokeMethod saves the file that Started reads.
                               Assert.True(stopService(".", "Print Spooler", "", ""))
                               Assert.Equal("False", Started())
                               Assert.True(startService("localhost", "Print Spooler", "", ""))
                               Assert.Equal("True", Started())
                           End Sub))
    End Sub

    <Fact>
    Sub UnknownServiceAndUnreachableComputerGiveFalse()
        WmiRepository("<Class Name=""Win32_Service""/>")
        Dim results As New List(Of Boolean)
        Dim messages As List(Of String) = Boxes(Sub()
                                                    results.Add(stopService(".", "Spooler", "", ""))
                                                    ' "fileserver01" is not this machine, so Connect
                                                    ' throws. Of the two failures only one box is
                                                    ' expected, ending with the not-found text.
                                                    results.Add(startService("fileserver01", "Spooler", "admin", "secret"))
                                                End Sub)
        Assert.Equal({False, False}, results)
        Assert.EndsWith("service 'Spooler' niet gevonden, controleer of de servicenaam klopt", Assert.Single(messages))
    End Sub

    ' The Started text of the first service in the WMI repository file.
    Private Function Started() As String
        Dim repository As New XmlDocument()
        ' Reloaded on each call so it sees what InvokeMethod last saved; //Started takes the first
        ' in document order.
        repository.Load(Environment.GetEnvironmentVariable("WMI_REPOSITORY"))
        Return repository.SelectSingleNode("//Started").InnerText
    End Function

End Class
