''' <summary>
''' Filled by SQL.DBErrorMessage and raised with SQL.DBError.
''' </summary>
Public Class ErrorEventArgs
    Inherits EventArgs
    Public funName As String
    Public sqlCommand As String
    Public ErrCode As Integer
    Public exceptionText As String
End Class

''' <summary>
''' Filled by SQL.log and raised with SQL.logEvent.
''' </summary>
Public Class LogEventArgs
    Inherits EventArgs
    Public msg As String
    Public msg1 As String
End Class
