' Numeric codes for two SQL failures: a wrong query syntax (11) and no connection (12).
Imports System.Data.SqlClient
Imports System.Exception
Imports System.Data.OleDb
Imports System.Math
Imports [sql]

Public Enum eSQLErrCodes
    SQLErrorWrongSyntax = 11
    SQLErrorNoConnection = 12
End Enum
