''' <summary>
''' Mail settings filled by initCredentials from mailserver.ini and read by the mail code; SleepTime
''' is the main-loop pause in seconds.
''' </summary>
Module globals
    Public UserName As String = ""
    Public Password As String = ""
    Public SmtpHost As String = ""
    Public Pop3Host As String = ""
    Public SmtpPort As Integer = 0
    Public Pop3Port As Integer = 0
    Public NameFrom As String = ""
    Public [From] As String = ""
    Public SleepTime As Integer = 5
End Module
