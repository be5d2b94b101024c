' Stand-in for System.Management: Windows' WMI, a host that is not rebuilt here, and that Mono
' does not implement. Its repository is the XML file that the environment variable WMI_REPOSITORY
' names (see stubs/wmi.xml): Class elements by Name, each holding Instance elements with one child
' per property. A property's text is its value; one with Item children is an array of their texts;
' an empty one is Nothing.

Namespace System.Management

    Friend Module Repository

        Function Load() As XmlDocument
            Dim doc As New XmlDocument()
            doc.Load(Environment.GetEnvironmentVariable("WMI_REPOSITORY"))
            Return doc
        End Function

        Sub Save(ByVal doc As XmlDocument)
            doc.Save(Environment.GetEnvironmentVariable("WMI_REPOSITORY"))
        End Sub

        ''' <summary>
        ''' The Class element of that name; throws, as WMI does, for a class that the repository lacks.
        ''' </summary>
        Function FindClass(ByVal doc As XmlDocument, ByVal className As String) As XmlElement
            For Each cls As XmlElement In doc.DocumentElement.SelectNodes("Class")
                If String.Equals(cls.GetAttribute("Name"), className, StringComparison.OrdinalIgnoreCase) Then Return cls
            Next
            Throw New Exception("Invalid class " & className)
        End Function

    End Module

    Public Class PropertyData

        Private ReadOnly element As XmlElement

        Friend Sub New(ByVal element As XmlElement)
            Me.element = element
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return element.Name
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Dim items As XmlNodeList = element.SelectNodes("Item")
                If items.Count > 0 Then Return items.Cast(Of XmlNode)().Select(Function(item) item.InnerText).ToArray()
                If element.InnerText = "" Then Return Nothing
                Return element.InnerText
            End Get
        End Property

    End Class

    Public Class PropertyDataCollection
        Implements IEnumerable

        Private ReadOnly owner As XmlElement

        Friend Sub New(ByVal owner As XmlElement)
            Me.owner = owner
        End Sub

        ''' <summary>
        ''' The property's element, by name case-insensitively; Nothing when there is none.
        ''' </summary>
        Friend Function Find(ByVal propertyName As String) As XmlElement
            Return owner.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(child) String.Equals(child.Name, propertyName, StringComparison.OrdinalIgnoreCase))
        End Function

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyData
            Get
                Dim element As XmlElement = Find(propertyName)
                If element Is Nothing Then Throw New Exception("Not found " & propertyName)
                Return New PropertyData(element)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return owner.ChildNodes.OfType(Of XmlElement)().Select(Function(child) New PropertyData(child)).GetEnumerator()
        End Function

    End Class

    Public Class ManagementBaseObject

        Friend ReadOnly Element As XmlElement

        Friend Sub New(ByVal element As XmlElement)
            Me.Element = element
        End Sub

        Public ReadOnly Property Properties As PropertyDataCollection
            Get
                Return New PropertyDataCollection(Element)
            End Get
        End Property

        Default Public Property Item(ByVal propertyName As String) As Object
            Get
                Return Properties(propertyName).Value
            End Get
            Set(ByVal value As Object)
                Dim child As XmlElement = Properties.Find(propertyName)
                If child Is Nothing Then child = Element.AppendChild(Element.OwnerDocument.CreateElement(propertyName))
                child.InnerText = Convert.ToString(value)
            End Set
        End Property

    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject

        Friend Sub New(ByVal element As XmlElement)
            MyBase.New(element)
        End Sub

        ''' <summary>
        ''' StopService and StartService set the instance's Started and save the repository.
        ''' </summary>
        Public Function InvokeMethod(ByVal methodName As String, ByVal args As Object()) As Object
            Select Case methodName
                Case "StopService"
                    Me("Started") = False
                Case "StartService"
                    Me("Started") = True
                Case Else
                    Throw New Exception("Method not found " & methodName)
            End Select
            Repository.Save(Element.OwnerDocument)
            Return 0
        End Function

    End Class

    Public Class ManagementClass

        Private ReadOnly className As String

        Public Sub New(ByVal path As String)
            className = path
        End Sub

        Public Function GetMethodParameters(ByVal methodName As String) As ManagementBaseObject
            Return New ManagementBaseObject(New XmlDocument().CreateElement("Instance"))
        End Function

        ''' <summary>
        ''' Create adds an instance with the given parameters and a new JobId, saves the repository,
        ''' and returns ReturnValue 0 and the JobId.
        ''' </summary>
        Public Function InvokeMethod(ByVal methodName As String, ByVal inParameters As ManagementBaseObject, ByVal options As Object) As ManagementBaseObject
            If methodName <> "Create" Then Throw New Exception("Method not found " & methodName)
            Dim doc As XmlDocument = Repository.Load()
            Dim cls As XmlElement = Repository.FindClass(doc, className)
            Dim jobId As Integer = cls.SelectNodes("Instance/JobId").Cast(Of XmlNode)().Select(Function(id) CInt(id.InnerText)).DefaultIfEmpty(0).Max() + 1
            Dim instance As New ManagementBaseObject(cls.AppendChild(doc.ImportNode(inParameters.Element, True)))
            instance("JobId") = jobId
            Repository.Save(doc)
            Dim outParameters As New ManagementBaseObject(New XmlDocument().CreateElement("Out"))
            outParameters("ReturnValue") = 0
            outParameters("JobId") = jobId
            Return outParameters
        End Function

    End Class

    Public Class ManagementPath
        Public Property Server As String = ""
    End Class

    Public Class ConnectionOptions
        Public Property Username As String
        Public Property Password As String
    End Class

    Public Class ManagementScope

        Public ReadOnly Property Path As New ManagementPath()
        Public ReadOnly Property Options As New ConnectionOptions()

        ''' <summary>
        ''' The repository is this machine's alone: any other server is unreachable.
        ''' </summary>
        Public Sub Connect()
            If Not {"", ".", "localhost", Environment.MachineName.ToLower()}.Contains(Path.Server.ToLower()) Then
                Throw New Exception("The RPC server is unavailable: " & Path.Server)
            End If
        End Sub

    End Class

    Public Class ManagementObjectSearcher

        Private ReadOnly query As String

        Public Property Scope As ManagementScope

        Public Sub New(ByVal queryString As String)
            query = queryString
        End Sub

        ''' <summary>
        ''' Runs "SELECT * FROM Class", optionally with "WHERE A='x' or B='y'": an instance matches
        ''' when any of the named properties has that text. \\ and \' in a value stand for \ and '.
        ''' </summary>
        Public Function [Get]() As List(Of ManagementObject)
            Dim parts As Match = Regex.Match(query, "^SELECT \* FROM (\w+)(?: WHERE (.*))?$", RegexOptions.IgnoreCase)
            If Not parts.Success Then Throw New Exception("Invalid query " & query)
            Dim cls As XmlElement = Repository.FindClass(Repository.Load(), parts.Groups(1).Value)
            Dim conditions As List(Of Match) = Regex.Matches(parts.Groups(2).Value, "(\w+)\s*=\s*'((?:[^'\\]|\\.)*)'").Cast(Of Match)().ToList()
            Dim result As New List(Of ManagementObject)
            For Each instance As XmlElement In cls.SelectNodes("Instance")
                Dim candidate As New ManagementObject(instance)
                If conditions.Count = 0 OrElse conditions.Any(Function(condition) Matches(candidate, condition)) Then result.Add(candidate)
            Next
            Return result
        End Function

        Private Shared Function Matches(ByVal candidate As ManagementObject, ByVal condition As Match) As Boolean
            Dim element As XmlElement = candidate.Properties.Find(condition.Groups(1).Value)
            Dim value As String = Regex.Replace(condition.Groups(2).Value, "\\(.)", "$1")
            Return element IsNot Nothing AndAlso String.Equals(element.InnerText, value, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Sub Dispose()
        End Sub

    End Class

End Namespace
