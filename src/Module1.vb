' Shared helpers for reading and writing files, building and querying XML documents, creating and
' finding Windows scheduled jobs through WMI, and starting or stopping Windows services on a local
' or remote machine through WMI. The module holds no state, so the functions can be called in any
' order. Most of them catch their own exceptions, show the message in a message box, and then
' return a fallback value (an empty string, Nothing or False) in place of throwing. The XML
' helpers take the owning XmlDocument because a node must be created by the same document it is
' later appended to.
Imports System.IO
Imports System.Xml
Imports System.Management

Module Module1

    ''' <summary>
    ''' Reads the whole file as text through File.OpenText, which detects the encoding from a
    ''' byte-order mark and otherwise reads UTF-8. A missing file, a read error and an empty file
    ''' all return "", so callers cannot tell these cases apart from the result alone.
    ''' </summary>
    Public Function readFile(ByVal filepath As String) As String

        Dim returnstring As String = ""
        Dim reader As System.IO.StreamReader = Nothing

        Try

            If File.Exists(filepath) Then
                reader = File.OpenText(filepath)
                returnstring = reader.ReadToEnd()
                reader.Close()
                reader = Nothing
            Else
                MsgBox("[getTextFileContent] fout bij lezen '" & filepath & "': bestand bestaat niet of is niet toegankelijk")
                returnstring = ""
            End If

        Catch ex As Exception
            ' The reader is closed here only if the exception came after OpenText succeeded, which
            ' keeps the file from staying locked.
            If reader IsNot Nothing Then reader.Close()
            MsgBox("[getTextFileContent] fout bij lezen '" & filepath & "': " & ex.Message)
            returnstring = ""
        End Try

        Return returnstring
    End Function

    Public Function writeFile(ByVal filepath As String, ByVal content() As Byte) As Boolean

        Dim result As Boolean = True
        Dim writer As FileStream = Nothing

        Try
            ' An existing file is never overwritten. The message is shown, and the function returns
            ' False.
            If Not File.Exists(filepath) Then
                ' If content is Nothing, content.Length throws after File.Create has already made
                ' the file, so an empty file remains and the function returns False.
                writer = File.Create(filepath)
                writer.Write(content, 0, content.Length)
                writer.Close()
                writer = Nothing
            Else
                MsgBox("[writeBinaryFileContent] fout bij maken '" & filepath & "': bestand bestaat al")
                result = False
            End If
        Catch ex As Exception
            If writer IsNot Nothing Then writer.Close()
            MsgBox("[writeBinaryFileContent] fout bij schrijven '" & filepath & "': " & ex.Message)
            result = False
        End Try


        Return result
    End Function

    Public Function writeFile(ByVal filepath As String, ByVal content As String) As Boolean
        Dim result As Boolean = True
        Try
            ' As with the binary overload, an existing file is left untouched and False is
            ' returned.
            If Not File.Exists(filepath) Then
                ' CreateText writes UTF-8, and Close flushes and releases the file, so the text is
                ' on disk before True is returned.
                Dim writer As StreamWriter = File.CreateText(filepath)
                writer.AutoFlush = True
                writer.Write(content)
                writer.Close()
                writer = Nothing
            Else
                MsgBox("[writeTextFileContent] fout bij maken '" & filepath & "': bestand bestaat al")
                result = False
            End If
        Catch ex As Exception
            MsgBox("[writeTextFileContent] fout bij schrijven '" & filepath & "': " & ex.Message)
            result = False
        End Try

        Return result

    End Function

    Public Function readBinaryFile(ByVal filepath As String) As Byte()

        Dim bin() As Byte
        Dim fs As FileStream = Nothing
        Try
            ' This FileStream constructor opens with read-write access, so a read-only file or one
            ' held open for writing by another process fails and returns Nothing. An empty file
            ' gives New Byte(-1), which is a zero-length array.
            fs = New FileStream(filepath, FileMode.Open)
            Dim br As New BinaryReader(fs)
            ' The array is sized to the stream length, so a 10-byte file gives indices 0 to 9. A
            ' length above Int32.MaxValue overflows CInt, and the caught exception closes the file
            ' and makes the function return Nothing.
            bin = New Byte(CInt(br.BaseStream.Length) - 1) {}
            br.Read(bin, 0, CInt(br.BaseStream.Length))
            br.Close()
            fs.Close()
            br = Nothing
            fs = Nothing

            Return bin

        Catch ex As Exception
            If fs IsNot Nothing Then fs.Close()
            MsgBox("[readBinaryFile] fout in functie bij openen '" & filepath & "' (gevolgen worden gelogd door de aanroeper van deze functie): " & ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The mode, access and sharing values go unchanged to FileStream, so the caller decides things
    ''' such as opening a file that another process still holds open for writing.
    ''' </summary>
    Public Function readTextFile(ByVal filepath As String, ByVal fileMode As System.IO.FileMode, ByVal fileAccess As System.IO.FileAccess, ByVal fileSharing As System.IO.FileShare) As String
        Dim result As String
        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(filepath, fileMode, fileAccess, fileSharing)
            Dim buff As Byte() = New Byte(0) {}
            ' Reads one byte at a time. Zero bytes are dropped, and every other byte becomes a
            ' single character through Chr, which uses the system ANSI code page. For example, the
            ' bytes 65, 0, 66 give "AB". Multi-byte encodings are not combined into single
            ' characters.
            While fs.Read(buff, 0, buff.Length) > 0
                If buff(0) > 0 Then
                    result = result & Chr(buff(0))
                End If
            End While
            fs.Close()

            fs = Nothing

            ' A file that is empty or holds only zero bytes leaves result unassigned, so Nothing
            ' is returned, not "".
            Return result

        Catch ex As Exception
            If fs IsNot Nothing Then fs.Close()
            MsgBox("[readBinaryFile] fout in functie bij openen '" & filepath & "' (gevolgen worden gelogd door de aanroeper van deze functie): " & ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Attribute names are compared without regard to case, and the whole list is scanned, so when
    ''' several names match, the last one wins. A node whose Attributes is Nothing throws inside the
    ''' Try, and that exception is swallowed, so "" is returned.
    ''' </summary>
    Public Function getAttribute(ByVal xmlNode As XmlNode, ByVal attrName As String) As String

        Dim returnstring As String = ""
        Dim attrib As XmlAttribute

        Try

            If Not (xmlNode Is Nothing) Then
                For Each attrib In xmlNode.Attributes
                    If attrib.Name.ToLower = attrName.ToLower Then
                        returnstring = attrib.Value
                    End If
                Next
            End If

        Catch ex As Exception

        End Try

        Return returnstring
    End Function


    Function appendNode(ByRef xmlDoc As XmlDocument, ByVal appendToXmlNode As XmlNode, ByVal name As String) As XmlNode
        Dim errorprefix As String = "[appendNode] "
        ' The placeholder element named "dummy" is created before the real node so that, if name
        ' is not a valid element name, something can still be appended and returned. Callers then
        ' get a node named "dummy" in place of an error.
        Dim dummy As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "dummy", "")
        Dim node As XmlNode
        Try
            node = xmlDoc.CreateNode(XmlNodeType.Element, name, "")
        Catch ex As Exception
            MsgBox(errorprefix & "fout tijdens aanmaken node '" & name & "': " & ex.Message)
            node = dummy
        End Try
        ' This line is outside the Try, so a Nothing parent, or a parent that cannot hold child
        ' elements, throws to the caller.
        appendToXmlNode.AppendChild(node)

        Return node
    End Function

    ''' <summary>
    ''' Returns Nothing if CreateNode fails. If only AppendChild fails, it returns the created node
    ''' even though that node is not attached to the parent.
    ''' </summary>
    Function appendTextNode(ByRef xmlDoc As XmlDocument, ByRef appendToXmlNode As XmlNode, ByVal name As String, ByVal xmlnamespace As String, ByVal value As String) As XmlNode
        Dim node As XmlNode = Nothing
        Try
            node = xmlDoc.CreateNode(XmlNodeType.Element, name, xmlnamespace)
            node.InnerText = value
            appendToXmlNode.AppendChild(node)
        Catch exception As System.Exception
            Dim parentnodename As String = ""
            ' Reading the parent's name gets its own Try so that a Nothing parent still lets the
            ' message box show.
            Try
                parentnodename = appendToXmlNode.Name
            Catch ex As Exception
            End Try
            MsgBox("[appendTextNode] (parentnode='" & parentnodename & "', name='" & name & "', xmlnamespace='" & xmlnamespace & "' , value='" & value & "') fout: " & exception.Message)

        End Try
        Return node
    End Function

    ''' <summary>
    ''' This is the same as the namespaced overload but with an empty namespace, so the element is
    ''' created with no namespace.
    ''' </summary>
    Function appendTextNode(ByRef xmlDoc As XmlDocument, ByRef appendToXmlNode As XmlNode, ByVal name As String, ByVal value As String) As XmlNode
        Dim node As XmlNode = Nothing
        Try
            node = xmlDoc.CreateNode(XmlNodeType.Element, name, "")
            node.InnerText = value
            appendToXmlNode.AppendChild(node)
        Catch exception As System.Exception
            Dim parentnodename As String = ""
            Try
                parentnodename = appendToXmlNode.Name
            Catch ex As Exception
            End Try
            MsgBox("[appendTextNode] (parentnode='" & parentnodename & "', name='" & name & "', value='" & value & "') fout: " & exception.Message)
        End Try
        Return node

    End Function

    ''' <summary>
    ''' This function has no error handling, so an invalid name or a Nothing parent throws to the
    ''' caller. Appending an attribute whose name already exists on the node replaces the old
    ''' attribute.
    ''' </summary>
    Function appendAttribute(ByRef xmlDoc As XmlDocument, ByRef appendToXmlNode As XmlNode, ByVal name As String, ByVal value As String) As XmlAttribute
        Dim attribute As XmlAttribute
        attribute = xmlDoc.CreateAttribute(name)
        attribute.Value = value
        appendToXmlNode.Attributes.Append(attribute)

        Return attribute

    End Function

    ''' <summary>
    ''' strTime is passed unchanged as StartTime, and intDate as DaysOfWeek, so they must already be
    ''' in the format Win32_ScheduledJob expects. The job is always created to run repeatedly. The
    ''' function returns True only when the WMI Create method returns 0. Any other code returns
    ''' False without a message.
    ''' </summary>
    Public Function CreateTask(ByVal strTaskExe As String, ByVal strTime As String, ByVal intDate As Int32) As Boolean
        CreateTask = False
        Dim returnValue As Integer
        Try
            Dim Scheduler As New ManagementClass("Win32_ScheduledJob")
            Dim CreateParam As ManagementBaseObject = Nothing
            CreateParam = Scheduler.GetMethodParameters("create")
            CreateParam("Command") = strTaskExe
            CreateParam("RunRepeatedly") = True
            CreateParam("StartTime") = strTime
            CreateParam("DaysOfWeek") = intDate
            Dim outParams As ManagementBaseObject = Scheduler.InvokeMethod("Create", CreateParam, Nothing)
            returnValue = outParams("ReturnValue")
            If returnValue = 0 Then
                CreateTask = True
            End If
        Catch ex As Exception
            MsgBox("[CreateTask] fout in functie: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Matches when strNeededCommand occurs anywhere in a job's command line, using a
    ''' case-sensitive substring test through InStr. The loop stops at the first match. A job with
    ''' no command gives InStr a Nothing string, which yields 0 and does not match.
    ''' </summary>
    Public Function QueryTask(ByVal strNeededCommand As String) As Boolean
        QueryTask = False

        Try
            Dim searcher As New ManagementObjectSearcher("SELECT * FROM Win32_ScheduledJob")

            For Each sched As ManagementObject In searcher.Get


                Dim sCommand As String
                sCommand = sched.Properties.Item("Command").Value

                If InStr(sCommand, strNeededCommand) > 0 Then
                    QueryTask = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            MsgBox("[QueryTask] fout in functie: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Searches only the direct children of node, ignoring case, and the last matching child wins.
    ''' If nothing matches, the result is "". A Nothing node is reported in a message box and also
    ''' gives "".
    ''' </summary>
    Public Function getNodeText(ByRef node As XmlNode, ByVal name As String) As String
        Dim result As String = ""
        Try
            Dim cur As XmlNode
            For Each cur In node.ChildNodes
                If LCase(cur.Name) = LCase(name) Then
                    result = cur.InnerText
                End If
            Next
        Catch ex As Exception
            MsgBox("[getNodeText] fout: " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' This uses the same lookup as getNodeText but returns the child node itself, or Nothing when
    ''' no child matches.
    ''' </summary>
    Public Function getNode(ByRef node As XmlNode, ByVal name As String) As XmlNode
        Dim result As XmlNode = Nothing
        Try
            Dim cur As XmlNode
            For Each cur In node.ChildNodes
                If LCase(cur.Name) = LCase(name) Then
                    result = cur
                End If
            Next
        Catch ex As Exception
            MsgBox("[getNode] fout: " & ex.Message)
        End Try
        Return result
    End Function

    Public Function stopService(ByVal computername As String, ByVal servicename As String, ByVal username As String, ByVal password As String) As Boolean
        ' result tracks only whether the WMI connection succeeded. resultComplete is the value
        ' that is returned. A failed Connect returns False with no message.
        Dim prefix As String = "[restartService][" & computername & "][" & servicename & "] "

        Dim result As Boolean = True, resultComplete As Boolean = True

        Dim scope As New Management.ManagementScope
        scope.Path.Server = computername
        ' With an empty username, no credentials are set, so the connection uses the current
        ' process identity.
        If Not username = "" Then
            scope.Options.Username = username
            scope.Options.Password = password
        End If

        Try
            scope.Connect()
        Catch ex As Exception
            result = False
            resultComplete = False
        End Try

        If result Then

            Dim myArgs() As Object = Nothing
            ' Backslashes and single quotes are escaped so the name can sit inside the quoted WQL
            ' string literal. For example, a'b becomes a\'b.
            Dim escapedName As String = Replace(Replace(servicename, "\", "\\"), "'", "\'")
            ' The query matches either the internal name or the display name, so every service
            ' that matches either one is handled.
            Dim ManagementQuery As String = "SELECT * FROM Win32_Service WHERE name='" & escapedName & "' or DisplayName='" & escapedName & "'"
            Dim ManagementObjectSearcher As New Management.ManagementObjectSearcher(ManagementQuery)
            Dim foundService As Boolean = False
            ManagementObjectSearcher.Scope = scope

            Try
                For Each ManagementObject As Management.ManagementObject In ManagementObjectSearcher.Get()
                    Dim name As String = ManagementObject.Properties("name").Value
                    Dim displayName As String = ManagementObject.Properties("DisplayName").Value
                    Dim Started As Boolean = CType(ManagementObject.Properties("Started").Value, Boolean)

                    foundService = True

                    ' Only running services are stopped, so a service that is already stopped
                    ' still counts as found and success. An exception partway through the loop
                    ' skips any remaining matches.
                    If Started = True Then
                        ManagementObject.InvokeMethod("StopService", myArgs)
                    End If

                Next
            Catch ex As Exception
                resultComplete = False
                MsgBox(prefix & "fout tijdens (her)starten service: " & ex.Message)
            End Try
            If Not foundService Then
                MsgBox(prefix & "service '" & servicename & "' niet gevonden, controleer of de servicenaam klopt")
                resultComplete = False
            End If

            ManagementObjectSearcher.Dispose()
        End If


        Return resultComplete
    End Function

    ''' <summary>
    ''' This mirrors stopService, but it starts each matching service that is not already running.
    ''' It uses the same connection handling, escaping and found-check.
    ''' </summary>
    Public Function startService(ByVal computername As String, ByVal servicename As String, ByVal username As String, ByVal password As String) As Boolean
        Dim prefix As String = "[restartService][" & computername & "][" & servicename & "] "

        Dim result As Boolean = True, resultComplete As Boolean = True

        Dim scope As New Management.ManagementScope
        scope.Path.Server = computername
        If Not username = "" Then
            scope.Options.Username = username
            scope.Options.Password = password
        End If

        Try
            scope.Connect()
        Catch ex As Exception
            result = False
            resultComplete = False
        End Try

        If result Then

            Dim myArgs() As Object = Nothing
            Dim escapedName As String = Replace(Replace(servicename, "\", "\\"), "'", "\'")
            Dim ManagementQuery As String = "SELECT * FROM Win32_Service WHERE name='" & escapedName & "' or DisplayName='" & escapedName & "'"
            Dim ManagementObjectSearcher As New Management.ManagementObjectSearcher(ManagementQuery)
            Dim foundService As Boolean = False
            ManagementObjectSearcher.Scope = scope

            Try
                For Each ManagementObject As Management.ManagementObject In ManagementObjectSearcher.Get()
                    Dim name As String = ManagementObject.Properties("name").Value
                    Dim displayName As String = ManagementObject.Properties("DisplayName").Value
                    Dim Started As Boolean = CType(ManagementObject.Properties("Started").Value, Boolean)

                    foundService = True

                    ' The empty Then branch leaves running services alone, so calling this on a
                    ' running service returns True without doing anything.
                    If Started = True Then
                    Else
                        ManagementObject.InvokeMethod("StartService", myArgs)
                    End If

                Next
            Catch ex As Exception
                resultComplete = False
                MsgBox(prefix & "fout tijdens (her)starten service: " & ex.Message)
            End Try
            If Not foundService Then
                MsgBox(prefix & "service '" & servicename & "' niet gevonden, controleer of de servicenaam klopt")
                resultComplete = False
            End If

            ManagementObjectSearcher.Dispose()
        End If


        Return resultComplete
    End Function

End Module
