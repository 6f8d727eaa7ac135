' Stand-in for the WMI queries of System.Management (ManagementObjectSearcher.Get throws
' NotImplementedException under Mono). Compiled into the part that calls it (CGPro, for
' CGSecurity.Activation), where it takes the place of the framework's types without changing
' the calls. It answers the device classes that the program asks for from this machine:
' Win32_Processor.ProcessorId from /proc/cpuinfo (CPUID leaf 1: feature flags then signature,
' as Windows shows it) and Win32_LogicalDisk "C:" (the root file system) with a
' VolumeSerialNumber from the machine id.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Global.System.Management

    Friend Class ManagementObject
        Private ReadOnly moProperties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal ParamArray aNamesAndValues As Object())
            For i As Integer = 0 To aNamesAndValues.Length - 1 Step 2
                moProperties(CStr(aNamesAndValues(i))) = aNamesAndValues(i + 1)
            Next
        End Sub

        ''' <summary>
        ''' A property's value; like WMI, an unknown name throws.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                If Not moProperties.ContainsKey(propertyName) Then Throw New ManagementException("Not found: " & propertyName)
                Return moProperties(propertyName)
            End Get
        End Property
    End Class

    Friend Class ManagementObjectCollection
        Implements IEnumerable

        Private ReadOnly moObjects As List(Of ManagementObject)

        Friend Sub New(ByVal oObjects As List(Of ManagementObject))
            moObjects = oObjects
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return moObjects.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moObjects.GetEnumerator()
        End Function
    End Class

    Friend Class ManagementException
        Inherits SystemException

        Public Sub New(ByVal sMessage As String)
            MyBase.New(sMessage)
        End Sub
    End Class

    ''' <summary>
    ''' Runs "SELECT ... FROM class [WHERE property = 'value']" against this machine.
    ''' </summary>
    Friend Class ManagementObjectSearcher
        Private ReadOnly msQuery As String

        Public Sub New(ByVal queryString As String)
            msQuery = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim oMatch As Match = Regex.Match(msQuery, "^\s*SELECT\s+.+?\s+FROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*=\s*'([^']*)')?\s*$", RegexOptions.IgnoreCase)
            If Not oMatch.Success Then Throw New ManagementException("Invalid query: " & msQuery)

            Dim oObjects As New List(Of ManagementObject)
            Select Case oMatch.Groups(1).Value.ToLower
                Case "win32_processor"
                    oObjects.Add(New ManagementObject("DeviceID", "CPU0", "ProcessorId", ProcessorId()))
                Case "win32_logicaldisk"
                    oObjects.Add(New ManagementObject("DeviceID", "C:", "VolumeSerialNumber", VolumeSerialNumber()))
                Case Else
                    Throw New ManagementException("Invalid class: " & oMatch.Groups(1).Value)
            End Select

            If oMatch.Groups(2).Success Then
                oObjects = oObjects.FindAll(Function(o) String.Equals(CStr(o(oMatch.Groups(2).Value)), oMatch.Groups(3).Value, StringComparison.OrdinalIgnoreCase))
            End If
            Return New ManagementObjectCollection(oObjects)
        End Function

        ''' <summary>
        ''' CPUID leaf 1 rebuilt from the first processor in /proc/cpuinfo: EDX (the feature flags,
        ''' bit by bit) then EAX (the signature from family, model and stepping), in hexadecimal.
        ''' </summary>
        Private Shared Function ProcessorId() As String
            Dim aEdxFlags As String() = {"fpu", "vme", "de", "pse", "tsc", "msr", "pae", "mce", "cx8", "apic", "", "sep", "mtrr", "pge", "mca", "cmov", _
                                         "pat", "pse36", "pn", "clflush", "", "dts", "acpi", "mmx", "fxsr", "sse", "sse2", "ss", "ht", "tm", "ia64", "pbe"}
            Dim oFields As New Dictionary(Of String, String)
            For Each sLine As String In File.ReadAllLines("/proc/cpuinfo")
                If sLine.Trim = "" Then Exit For
                Dim iColon As Integer = sLine.IndexOf(":"c)
                If iColon > 0 Then oFields(sLine.Substring(0, iColon).Trim) = sLine.Substring(iColon + 1).Trim
            Next

            Dim iFamily As Integer = Integer.Parse(oFields("cpu family"))
            Dim iModel As Integer = Integer.Parse(oFields("model"))
            Dim iStepping As Integer = 0
            If oFields.ContainsKey("stepping") Then Integer.TryParse(oFields("stepping"), iStepping)
            Dim iEax As UInteger = CUInt(iStepping And &HF) Or CUInt((iModel And &HF) << 4) Or CUInt(Math.Min(iFamily, 15) << 8) Or CUInt((iModel >> 4) << 16)
            If iFamily > 15 Then iEax = iEax Or CUInt((iFamily - 15) << 20)

            Dim iEdx As UInteger = 0
            Dim aFlags As String() = oFields("flags").Split(" "c)
            For iBit As Integer = 0 To aEdxFlags.Length - 1
                If aEdxFlags(iBit) <> "" AndAlso Array.IndexOf(aFlags, aEdxFlags(iBit)) >= 0 Then iEdx = iEdx Or (1UI << iBit)
            Next
            Return iEdx.ToString("X8") & iEax.ToString("X8")
        End Function

        ''' <summary>
        ''' A volume serial number is eight hexadecimal digits; this machine's id gives them.
        ''' </summary>
        Private Shared Function VolumeSerialNumber() As String
            For Each sFile As String In New String() {"/etc/machine-id", "/var/lib/dbus/machine-id"}
                If File.Exists(sFile) Then
                    Dim sId As String = File.ReadAllText(sFile).Trim
                    If sId.Length >= 8 Then Return sId.Substring(0, 8).ToUpper
                End If
            Next
            Throw New ManagementException("No machine id on this machine")
        End Function
    End Class

End Namespace
