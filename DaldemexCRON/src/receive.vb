Imports OpenPop.Mime
Imports OpenPop.Pop3
Imports tools.tools
Imports sql.SQL
Imports System.Text.RegularExpressions

Module receive
    Public Function FetchAllMessages(ByVal hostname As String, ByVal port As Integer, ByVal useSsl As Boolean, ByVal username As String, ByVal password As String) As List(Of Message)
        Dim allMessages As List(Of Message) = Nothing
        Using client As New Pop3Client


            Try
                ' Connect to the server
                client.Connect(hostname, port, useSsl)

                ' Authenticate ourselves towards the server
                client.Authenticate(username, password)

                ' Get the number of messages in the inbox
                Dim messageCount As Integer = client.GetMessageCount

                ' We want to download all messages
                allMessages = New List(Of Message)(messageCount)

                ' Messages are numbered in the interval: [1, messageCount]
                ' Ergo: message numbers are 1-based.
                ' Most servers give the latest message the highest number

                For i As Integer = messageCount To 1 Step -1
                    allMessages.Add(client.GetMessage(i, Nothing))
                    client.DeleteMessage(i)
                Next i

                ' Now return the fetched messages
                client.Disconnect()
                Return allMessages
            Catch e As Exception
                Console.WriteLine("*** ERROR :" & e.ToString)

                ' Something went wrong. Probably due to the server,
                ' the network connection or the message was in a
                ' wrong format. Look at the Inner exception
                ' to get a .NET or OpenPop.NET exception.
                ' Disconnect commits the deletion of the messages fetched so far, so those are
                ' returned; the failed one stays on the server.
                client.Disconnect()
                Return allMessages
            End Try
        End Using
    End Function
    Public Sub getMails()
        Dim alleMails As List(Of Message) = FetchAllMessages(Pop3Host, Pop3Port, True, UserName, Password)


        If (alleMails IsNot Nothing) Then
            ' DOKU lines are taken only from the users' addresses (Firmenname1), to which the daily
            ' update sends the [ID:n] tags.
            Dim benutzerAdressen As String() = If(runSelectSql("Jalnevan64", "SELECT [Firmenname1] FROM [DALDEMEX].[dbo].[Benutzer] WHERE Firmenname1 <> ''"), New String() {})
            For i As Integer = 0 To alleMails.Count - 1
                Console.WriteLine("*** Received : " & alleMails(i).Headers.From.Raw)
                Dim body As String = alleMails(i).ToMailMessage.Body


                Dim re As Regex = New Regex("(\[ID:[1234567890]{1,}\])")
                Dim ma As Match = re.Match(body)
                Dim patientIDX As Integer

                If ma.Success AndAlso benutzerAdressen.Contains(alleMails(i).Headers.From.Address, StringComparer.OrdinalIgnoreCase) Then
                    Console.WriteLine(ma.Value)
                    patientIDX = saveCastToInteger(ma.Value.TrimStart("[").TrimEnd("]").Split(":")(1))
                    Dim reOperation As Regex = New Regex("(DOKU:.*)")
                    Dim maOperation As Match = reOperation.Match(body)

                    If maOperation.Success Then
                        Dim splitterOperation() As String
                        splitterOperation = maOperation.Value.Split(":")

                        If splitterOperation.Length = 2 AndAlso splitterOperation(1) IsNot Nothing Then


                            Dim spaltennamen(2) As String
                            Dim datenwerte(2) As String

                            spaltennamen(0) = "Datum"
                            spaltennamen(1) = "IDX_Patient"
                            spaltennamen(2) = "Inhalt"

                            datenwerte(0) = "Convert(DateTime,'" & DateTime.Now.ToString("dd.MM.yyyy") & "', 104)"
                            datenwerte(1) = patientIDX.ToString
                            datenwerte(2) = " '" & splitterOperation(1).Replace("'", "''") & "'"

                            Dim newidx As Integer = 0

                            newidx = sql.SQL.insertIntoSql("Jalnevan64", "[DALDEMEX].[dbo].[PKartei]", spaltennamen, datenwerte)
                            If newidx <> 0 Then
                                Console.WriteLine("*** UPDATE DOKU : " & newidx.ToString)
                            End If
                        End If

                    End If
                End If

            Next i
        End If

    End Sub

End Module
