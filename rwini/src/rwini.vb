Imports System.IO

''' <summary>
''' Reads values from INI files: [Section] lines open a section, Key=Value lines follow.
''' Section and key names match without regard to case; ";" starts a comment line.
''' </summary>
Public Module rwini
    Public Enum ParserResult
        OK
        FileNotFound
        SectionNotFound
        KeyNotFound
    End Enum

    ''' <summary>
    ''' Stops at the first matching key inside a matching section. A key missing from one section
    ''' keeps the scan going, so a later header with the same name can still supply it. On any
    ''' result other than OK, value is left as the caller passed it. For example, lines "[Db]" and
    ''' "host = x" with section "db" and key "HOST" give "x" and OK.
    ''' </summary>
    Public Function ReadProperty(ByVal file As String, ByVal section As String, ByVal key As String, ByRef value As String) As ParserResult
        If Not IO.File.Exists(file) Then Return ParserResult.FileNotFound
        Dim inSection As Boolean = False
        Dim sectionFound As Boolean = False
        For Each rawLine As String In IO.File.ReadAllLines(file)
            Dim line As String = rawLine.Trim()
            ' Each header line sets inSection again, so a header that does not match ends the
            ' previous section. Key lines that come before the first header are never read.
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                inSection = String.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                sectionFound = sectionFound Or inSection
            ElseIf inSection AndAlso Not line.StartsWith(";") AndAlso line.Contains("=") Then
                ' The line is split at the first "=", so "k=a=b" yields the value "a=b".
                Dim pos As Integer = line.IndexOf("=")
                If String.Equals(line.Substring(0, pos).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    value = line.Substring(pos + 1).Trim()
                    Return ParserResult.OK
                End If
            End If
        Next
        ' KeyNotFound requires that at least one header matched the section name. Otherwise the
        ' result is SectionNotFound, even when the key appears in another section.
        If sectionFound Then Return ParserResult.KeyNotFound
        Return ParserResult.SectionNotFound
    End Function
End Module
