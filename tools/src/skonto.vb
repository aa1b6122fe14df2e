''' <summary>
''' Turns the Benutzer.skonto text into entries: "Tage:Prozent" pairs separated by ";", so
''' "10:3;30:2" gives (10, 3.0) and (30, 2.0). Blank text gives no entries.
''' </summary>
Public Module skonto
    Public Structure sSkonto
        Public Tage As Integer
        Public Prozent As Double
    End Structure

    Public Function getSkonto(ByVal text As String) As sSkonto()
        Dim result As New List(Of sSkonto)
        If text Is Nothing Then Return result.ToArray()
        For Each entry As String In text.Split(";"c)
            If entry.Trim() = "" Then Continue For
            Dim parts() As String = entry.Split(":"c)
            Dim s As New sSkonto
            s.Tage = tools.saveCastToInteger(parts(0).Trim())
            If parts.Length > 1 Then s.Prozent = tools.saveCastToDouble(parts(1).Trim())
            result.Add(s)
        Next
        Return result.ToArray()
    End Function
End Module
