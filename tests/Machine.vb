<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the machine that the program reads (registry, CPUID SDK data), and the
''' message boxes that it shows.
''' </summary>
Friend Module Machine

    ' Mono's registry is pointed at a temporary folder before the process first reads it.
    Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", TempFolder())
    End Sub

    ''' <summary>
    ''' Gives back an empty DISPLAY key to write monitors into.
    ''' </summary>
    Function DisplayKey() As RegistryKey
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM", False)
        Return Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Enum\DISPLAY")
    End Function

    Function TempFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Writes a CPUID SDK data file of these lines and points CPUIDSDK_DATA at it.
    ''' </summary>
    Sub CpuidData(ParamArray lines() As String)
        Dim file As String = Path.Combine(TempFolder(), "cpuid.txt")
        IO.File.WriteAllLines(file, lines)
        Environment.SetEnvironmentVariable("CPUIDSDK_DATA", file)
    End Sub

    ''' <summary>
    ''' Writes a WMI repository of these classes, each a Class element, and points WMI_REPOSITORY at it.
    ''' </summary>
    Sub WmiRepository(ParamArray classes() As String)
        Dim file As String = Path.Combine(TempFolder(), "wmi.xml")
        IO.File.WriteAllText(file, "<Repository>" & String.Concat(classes) & "</Repository>")
        Environment.SetEnvironmentVariable("WMI_REPOSITORY", file)
    End Sub

    ''' <summary>
    ''' Runs action, closing every message box that it shows, and gives back their texts in order.
    ''' </summary>
    Function Boxes(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim closed As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If box.Modal AndAlso closed.Add(box) Then
                                           texts.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                                           box.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return texts
    End Function

    ''' <summary>
    ''' Clicks "Maak XML" on a new Form1 and gives back the boxes that it showed; the document is
    ''' read with Written.
    ''' </summary>
    Function ClickMaakXml() As List(Of String)
        IO.File.Delete("c:\test.xml")
        Using form As New Form1()
            form.Show()
            Return Boxes(Sub() form.Button1.PerformClick())
        End Using
    End Function

    Function Written() As XmlDocument
        Dim doc As New XmlDocument()
        doc.LoadXml(IO.File.ReadAllText("c:\test.xml"))
        Return doc
    End Function

End Module
