' Stand-in for WMI (a Windows service) where the program reaches it through Visual Basic's
' GetObject, which with a moniker always fails under Mono. In namespace CybeRia, this GetObject is
' found before Microsoft.VisualBasic.Interaction's by the program's unqualified calls. A
' "winmgmts:" moniker gives a service whose ExecQuery answers "Select * from Win32_Processor" with
' this machine's processors, their ProcessorId made from /proc/cpuinfo.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace CybeRia

    Public Module Wmi

        Public Function GetObject(PathName As String) As Object
            Return New WmiService()
        End Function

    End Module

    ''' <summary>
    ''' The WMI service; its members are reached late-bound.
    ''' </summary>
    Friend Class WmiService

        ''' <summary>
        ''' The instances of the class named in "Select * from [class]"; only Win32_Processor is
        ''' known here.
        ''' </summary>
        Public Function ExecQuery(strQuery As String) As Object
            Dim query = Regex.Match(strQuery, "^\s*select\s+\*\s+from\s+(\w+)\s*$", RegexOptions.IgnoreCase)
            If query.Success AndAlso query.Groups(1).Value.Equals("Win32_Processor", StringComparison.OrdinalIgnoreCase) Then
                Return Win32Processor.ThisMachine()
            End If
            Throw New ArgumentException("Invalid query: " & strQuery)
        End Function

    End Class

    ''' <summary>
    ''' A Win32_Processor instance: one for each physical processor.
    ''' </summary>
    Friend Class Win32Processor

        ' The feature flags that /proc/cpuinfo lists for the bits of CPUID leaf 1's EDX, bit 0 first.
        Private Shared ReadOnly EdxFlags As String() = {"fpu", "vme", "de", "pse", "tsc", "msr", "pae", "mce",
            "cx8", "apic", "", "sep", "mtrr", "pge", "mca", "cmov", "pat", "pse36", "pn", "clflush", "", "dts",
            "acpi", "mmx", "fxsr", "sse", "sse2", "ss", "ht", "tm", "ia64", "pbe"}

        Private Sub New(processorId As String)
            Me.ProcessorId = processorId
        End Sub

        ''' <summary>
        ''' As Windows gives it: on x86 the EDX and EAX of CPUID leaf 1 (feature flags, then family,
        ''' model and stepping) in 16 hex digits; on ARM the main ID register's fields. Empty when
        ''' /proc/cpuinfo has neither.
        ''' </summary>
        Public ReadOnly Property ProcessorId As String

        Friend Shared Function ThisMachine() As List(Of Win32Processor)
            ' /proc/cpuinfo has a block of "key : value" lines for each logical processor.
            Dim blocks As New List(Of Dictionary(Of String, String)) From {New Dictionary(Of String, String)}
            For Each line In File.ReadAllLines("/proc/cpuinfo")
                Dim colon = line.IndexOf(":"c)
                If line.Trim() = "" Then
                    blocks.Add(New Dictionary(Of String, String))
                ElseIf colon > 0 Then
                    blocks.Last()(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
                End If
            Next
            Dim processors As New List(Of Win32Processor)
            Dim physicalIds As New HashSet(Of String)
            For Each block In blocks.Where(Function(b) b.Count > 0)
                Dim physicalId As String = Nothing
                block.TryGetValue("physical id", physicalId)
                If physicalIds.Add(If(physicalId, "")) Then processors.Add(New Win32Processor(IdOf(block)))
            Next
            Return processors
        End Function

        Private Shared Function IdOf(block As Dictionary(Of String, String)) As String
            If block.ContainsKey("cpu family") Then
                Dim family = CInt(block("cpu family"))
                Dim model = CInt(block("model"))
                Dim baseFamily = Math.Min(family, 15)
                Dim eax = CInt(block("stepping")) Or (model And 15) << 4 Or baseFamily << 8 Or (model >> 4) << 16 Or (family - baseFamily) << 20
                Dim flags = If(block.ContainsKey("flags"), block("flags"), "").Split(" "c)
                Dim edx As UInteger = 0
                For bit = 0 To 31
                    If EdxFlags(bit) <> "" AndAlso flags.Contains(EdxFlags(bit)) Then edx = edx Or (1UI << bit)
                Next
                Return edx.ToString("X8") & eax.ToString("X8")
            ElseIf block.ContainsKey("CPU implementer") Then
                Dim midr = Convert.ToUInt32(block("CPU implementer"), 16) << 24 Or Convert.ToUInt32(block("CPU variant"), 16) << 20 Or
                    &HFUI << 16 Or Convert.ToUInt32(block("CPU part"), 16) << 4 Or CUInt(block("CPU revision"))
                Return midr.ToString("X16")
            End If
            Return ""
        End Function

    End Class

End Namespace
