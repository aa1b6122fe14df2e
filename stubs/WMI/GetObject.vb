' Stand-in for WMI, which Mono lacks (GetObject("winmgmts:...") fails with error 429).
' Compiled into tools, where this GetObject takes precedence over Microsoft.VisualBasic's.
' ExecQuery answers Win32_Processor from the processor listing that Linux publishes
' (/proc/cpuinfo): one object per physical processor (one in all when the listing names no
' physical id), its ProcessorId built as on Windows from the CPUID feature bits (EDX) and
' signature (EAX) that the listing names; on Arm, the main ID register that the listing spells.
Imports System.IO

Public Module WmiStandIn
    Public Function GetObject(ByVal PathName As String) As Object
        If PathName.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then Return New WmiServices()
        Return Interaction.GetObject(PathName)
    End Function

    Public Class Win32_Processor
        Public Property ProcessorId As String
    End Class

    Public Class WmiServices
        ' CPUID leaf 1 EDX bits, by the flag names of /proc/cpuinfo.
        Private Shared ReadOnly EdxFlags As String() = {"fpu", "vme", "de", "pse", "tsc", "msr", "pae", "mce", "cx8", "apic", "", "sep", "mtrr", "pge", "mca", "cmov", "pat", "pse36", "pn", "clflush", "", "dts", "acpi", "mmx", "fxsr", "sse", "sse2", "ss", "ht", "tm", "ia64", "pbe"}

        Public Function ExecQuery(ByVal query As String) As List(Of Win32_Processor)
            Dim result As New List(Of Win32_Processor)
            Dim seen As New List(Of String)
            Dim fields As New Dictionary(Of String, String)
            For Each line As String In File.ReadAllLines("/proc/cpuinfo").Concat({""})
                Dim pos As Integer = line.IndexOf(":"c)
                If pos > 0 Then
                    fields(line.Substring(0, pos).Trim()) = line.Substring(pos + 1).Trim()
                ElseIf fields.Count > 0 Then
                    Dim physical As String = If(fields.ContainsKey("physical id"), fields("physical id"), "")
                    If Not seen.Contains(physical) Then
                        seen.Add(physical)
                        result.Add(New Win32_Processor With {.ProcessorId = ProcessorId(fields)})
                    End If
                    fields = New Dictionary(Of String, String)
                End If
            Next
            Return result
        End Function

        Private Shared Function ProcessorId(ByVal fields As Dictionary(Of String, String)) As String
            If fields.ContainsKey("CPU implementer") Then
                ' MIDR: implementer [31:24], variant [23:20], architecture [19:16], part [15:4], revision [3:0].
                Dim midr As Long = (Convert.ToInt64(fields("CPU implementer"), 16) << 24) Or (Convert.ToInt64(fields("CPU variant"), 16) << 20) Or
                    (CLng(fields("CPU architecture")) << 16) Or (Convert.ToInt64(fields("CPU part"), 16) << 4) Or CLng(fields("CPU revision"))
                Return midr.ToString("X16")
            End If
            Dim family As Integer = CInt(fields("cpu family"))
            Dim model As Integer = CInt(fields("model"))
            Dim eax As Integer = CInt(fields("stepping")) Or ((model And &HF) << 4) Or ((model >> 4) << 16)
            If family > 15 Then
                eax = eax Or (15 << 8) Or ((family - 15) << 20)
            Else
                eax = eax Or (family << 8)
            End If
            Dim flags As String() = fields("flags").Split(" "c)
            Dim edx As UInteger = 0
            For bit As Integer = 0 To 31
                If EdxFlags(bit) <> "" AndAlso flags.Contains(EdxFlags(bit)) Then edx = edx Or (1UI << bit)
            Next
            Return edx.ToString("X8") & eax.ToString("X8")
        End Function
    End Class
End Module
