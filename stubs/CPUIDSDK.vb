' Stand-in for the CPUID SDK, a commercial hardware-probing library that no registry serves.
' It describes one processor and its memory from the Name=Value text file that the environment
' variable CPUIDSDK_DATA names (see stubs/cpuid.txt); it probes no hardware.

''' <summary>
''' Instruction sets that IsProcessorInstructionSetAvailable reports; the data file names them in
''' its InstructionSets line.
''' </summary>
Public Enum CPUID_INSTR_SET
    MMX
    MMX_PLUS
    _3DNOW
    _3DNOW_PLUS
    SSE
    SSE2
    SSE3
    SSSE3
    SSE4_1
    SSE4_2
    SSE4A
    X86_64
End Enum

Public Class CPUIDSDK

    ' The value that a missing number gets, and that IS_F_DEFINED tells apart.
    Private Const F_UNDEFINED As Single = -1

    Private ReadOnly values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ' One entry per SPDModule line: Slot|Manufacturer|Type|Size|MaxFrequency|PartNumber|Specification.
    Private ReadOnly modules As New List(Of String())

    ' The real SDK creates its native object here; the stand-in has none to create.
    Public Sub CreateInstance()
    End Sub

    ''' <summary>
    ''' Reads the data file; False when CPUIDSDK_DATA names no readable file.
    ''' </summary>
    Public Function Init(ByVal config As Object) As Boolean
        Dim lines() As String
        Try
            lines = File.ReadAllLines(Environment.GetEnvironmentVariable("CPUIDSDK_DATA"))
        Catch ex As Exception
            Return False
        End Try
        For Each line As String In lines
            Dim pos As Integer = line.IndexOf("="c)
            If pos > 0 Then
                Dim name As String = line.Substring(0, pos).Trim()
                Dim value As String = line.Substring(pos + 1).Trim()
                If name = "SPDModule" Then
                    modules.Add(value.Split("|"c))
                Else
                    values(name) = value
                End If
            End If
        Next
        Return True
    End Function

    Private Function Text(ByVal name As String) As String
        Dim value As String = Nothing
        values.TryGetValue(name, value)
        Return If(value, "")
    End Function

    Private Function Number(ByVal name As String) As Single
        Dim value As Single
        If Single.TryParse(Text(name), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
        Return F_UNDEFINED
    End Function

    Public Function GetProcessorName(ByVal processorIndex As Integer) As String
        Return Text("ProcessorName")
    End Function

    Public Function GetProcessorCodeName(ByVal processorIndex As Integer) As String
        Return Text("ProcessorCodeName")
    End Function

    Public Function GetProcessorSpecification(ByVal processorIndex As Integer) As String
        Return Text("ProcessorSpecification")
    End Function

    Public Function GetProcessorPackage(ByVal processorIndex As Integer) As String
        Return Text("ProcessorPackage")
    End Function

    Public Function GetProcessorStepping(ByVal processorIndex As Integer) As String
        Return Text("ProcessorStepping")
    End Function

    Public Function IsProcessorInstructionSetAvailable(ByVal processorIndex As Integer, ByVal instructionSet As CPUID_INSTR_SET) As Boolean
        Return Text("InstructionSets").Split(" "c).Contains(instructionSet.ToString())
    End Function

    Public Function GetProcessorCoreClockFrequency(ByVal processorIndex As Integer, ByVal coreIndex As Integer) As Single
        Return Number("CoreClockFrequency")
    End Function

    Public Function GetProcessorCoreClockMultiplier(ByVal processorIndex As Integer, ByVal coreIndex As Integer) As Single
        Return Number("CoreClockMultiplier")
    End Function

    Public Function IS_F_DEFINED(ByVal value As Single) As Boolean
        Return value <> F_UNDEFINED
    End Function

    Public Function GetNorthBridgeVendor() As String
        Return Text("NorthBridgeVendor")
    End Function

    Public Function GetNorthBridgeModel() As String
        Return Text("NorthBridgeModel")
    End Function

    Public Function GetNorthBridgeRevision() As String
        Return Text("NorthBridgeRevision")
    End Function

    Public Function GetMemorySize() As String
        Return Text("MemorySize")
    End Function

    Public Function GetNumberOfSPDModules() As Integer
        Return modules.Count
    End Function

    ''' <summary>
    ''' Gives the slot count, the number of modules, a mask with bit Slot set for each module, and
    ''' the memory width.
    ''' </summary>
    Public Sub GetMemorySlotsConfig(ByRef slotsNumber As Integer, ByRef modulesNumber As Integer, ByRef slotMap As Integer, ByRef width As Integer)
        slotsNumber = CInt(Val(Text("MemorySlots")))
        modulesNumber = modules.Count
        slotMap = 0
        For Each module_ As String() In modules
            slotMap = slotMap Or (1 << CInt(module_(0)))
        Next
        width = CInt(Val(Text("MemoryWidth")))
    End Sub

    Public Function GetSPDModuleManufacturer(ByVal moduleIndex As Integer) As String
        Return modules(moduleIndex)(1)
    End Function

    Public Function GetSPDModuleType(ByVal moduleIndex As Integer) As Integer
        Return CInt(modules(moduleIndex)(2))
    End Function

    Public Function GetSPDModuleSize(ByVal moduleIndex As Integer) As String
        Return modules(moduleIndex)(3)
    End Function

    Public Function GetSPDModuleMaxFrequency(ByVal moduleIndex As Integer) As String
        Return modules(moduleIndex)(4)
    End Function

    Public Function GetSPDModulePartNumber(ByVal moduleIndex As Integer) As String
        Return modules(moduleIndex)(5)
    End Function

    Public Function GetSPDModuleSpecification(ByVal moduleIndex As Integer) As String
        Return modules(moduleIndex)(6)
    End Function

End Class
