''' <summary>
''' Build number 377, as text shown in Main's startup banner and as an integer.
''' </summary>
Public Module changeset
Public Const Version = "377"
Public Const changesetID = 377
End Module
