' Static helpers for converting and formatting strings, numbers and dates, for working out
' calendar ranges relative to today, and for a few system tasks: reading the processor IDs,
' running a hidden process, reading a text file and counting lines in a file. The methods share no
' state and need no call order. Each date-range method reads Date.Today on its own. The safe-cast
' helpers swallow conversion exceptions and return a fixed fallback value instead.
Imports System.Globalization
Imports System.IO


Public Class tools
    ''' <summary>
    ''' Queries WMI on the local machine (node ".") through late binding. It joins the ProcessorId
    ''' of each Win32_Processor with ", " and then drops the leading separator, so two CPUs give
    ''' "id1, id2" and none give "".
    ''' </summary>
    Public Shared Function CpuId() As String
        Dim Node As String = "."
        Dim allCpu As Object = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & Node & _
              "\root\cimv2").ExecQuery("Select * from Win32_Processor")
        Dim obj As Object, str As String = ""

        For Each obj In allCpu
            str &= ", " & obj.ProcessorId
        Next

        If str.Length > 0 Then str = str.Substring(2)
        Return str
    End Function

    ''' <summary>
    ''' Returns True whenever Convert.ToInt32 succeeds, so a Nothing input also counts as an
    ''' integer, because Convert turns a null string into 0.
    ''' </summary>
    Public Shared Function checkIfInteger(ByVal d As String) As Boolean
        Try
            System.Convert.ToInt32(d)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the exact texts "0" through "12" map to numbers. Any other text returns Nothing, which
    ''' as an Integer is 0, so "0" and unknown input can't be told apart.
    ''' </summary>
    Public Shared Function StringToInt(ByVal s As String) As Integer
        Select Case s
            Case "0"
                Return 0
            Case "1"
                Return 1
            Case "2"
                Return 2
            Case "3"
                Return 3
            Case "4"
                Return 4
            Case "5"
                Return 5
            Case "6"
                Return 6
            Case "7"
                Return 7
            Case "8"
                Return 8
            Case "9"
                Return 9
            Case "10"
                Return 10
            Case "11"
                Return 11
            Case "12"
                Return 12
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Reorders the current culture's ToString output by fixed character positions. It assumes a
    ''' 19-character "dd.MM.yyyy HH:mm:ss" layout and yields "yyyyMMddHHmmss". Any other length
    ''' returns the marker string, and another 19-character layout would be scrambled.
    ''' </summary>
    Public Shared Function toDateString(ByVal d As Date) As String
        Dim s As String = d.ToString
        Dim inp(13) As Char

        If s.Length <> 19 Then
            toDateString = "__INVALID_DATE_TIME__"
        Else
            inp(0) = s.Chars(6)
            inp(1) = s.Chars(7)
            inp(2) = s.Chars(8)
            inp(3) = s.Chars(9)
            inp(4) = s.Chars(3)
            inp(5) = s.Chars(4)
            inp(6) = s.Chars(0)
            inp(7) = s.Chars(1)
            inp(8) = s.Chars(11)
            inp(9) = s.Chars(12)
            inp(10) = s.Chars(14)
            inp(11) = s.Chars(15)
            inp(12) = s.Chars(17)
            inp(13) = s.Chars(18)
            toDateString = New String(inp)
        End If
    End Function

    Public Shared Function Decimal2Binary(Dec As Integer) As String
        Return Convert.ToString(Dec, 2)
    End Function
    ''' <summary>
    ''' Shifts the total left one place per character and adds that digit, so "101" runs 1, 2, 5. A
    ''' non-digit character makes Integer.Parse throw.
    ''' </summary>
    Public Shared Function Binary2Decimal(Bin As String) As Long
        Dim Dec As Long
        For i As Integer = 0 To Bin.Length - 1
            Dec = (Dec << 1) + Integer.Parse(Bin.Substring(i, 1))
        Next
        Return Dec
    End Function

    Public Shared Function ReformatDoubleUS(ByVal sourceDouble As Double) As String
        Dim usCulture As CultureInfo
        usCulture = CultureInfo.CreateSpecificCulture("en-US")
        ' "#.##" prints nothing for 0, so the empty result is replaced by 0, which converts
        ' implicitly to "0". 1234.567 gives "1234.57".
        Dim target As String = sourceDouble.ToString("#.##", usCulture)
        If target = "" Or target Is Nothing Then target = 0
        Return target
    End Function

    Public Shared Function ReformatDoubleUS(ByVal sourceDouble As String) As String
        Dim usCulture As CultureInfo
        usCulture = CultureInfo.CreateSpecificCulture("en-US")

        Dim inp As Double
        Dim target As String
        Try
            ' The input is parsed with the current culture, not en-US. Unparseable text returns
            ' Nothing rather than "0".
            inp = System.Convert.ToDouble(sourceDouble)
        Catch ex As Exception
            Return Nothing
        End Try

        target = inp.ToString("#.##", usCulture)

        If target = "" Or target Is Nothing Then target = 0
        Return target
    End Function

    Public Shared Function ReformatDoubleDE(ByVal sourceDouble As Double) As String
        Dim deCulture As CultureInfo
        deCulture = CultureInfo.CreateSpecificCulture("de-DE")
        ' "F2" always prints two decimals with a comma separator, so 1234.5 gives "1234,50".
        Dim target As String = sourceDouble.ToString("F2", deCulture)
        If target = "" Or target Is Nothing Then target = 0
        Return target
    End Function

    Public Shared Function ReformatDoubleDE(ByVal sourceDouble As String) As String
        Dim deCulture As CultureInfo
        deCulture = CultureInfo.CreateSpecificCulture("de-DE")

        Dim inp As Double
        Dim target As String
        Try
            inp = System.Convert.ToDouble(sourceDouble)
        Catch ex As Exception
            Return Nothing
        End Try

        target = inp.ToString("F2", deCulture)

        If target = "" Or target Is Nothing Then target = 0
        Return target
    End Function

    ''' <summary>
    ''' Subtracts a fixed 90 days rather than three calendar months.
    ''' </summary>
    Public Shared Function DateTodayLast3Month() As DateTime
        Return Date.Today.Subtract(New TimeSpan(90, 0, 0, 0))
    End Function

    Public Shared Function DateTodayNext3Month() As DateTime
        Return Date.Today.Add(New TimeSpan(90, 0, 0, 0))
    End Function

    Public Shared Function DayOfWeek() As Integer
        Return Date.Today.DayOfWeek
    End Function

    ''' <summary>
    ''' DayOfWeek runs from Sunday = 0 to Saturday = 6. On a Wednesday (3) this goes back 9 days to
    ''' the previous Monday. On a Sunday it goes back 6 days, to the Monday of the week ending
    ''' today.
    ''' </summary>
    Public Shared Function DateLastWeekStart() As DateTime
        Return Date.Today.Subtract(New TimeSpan(DayOfWeek() + 6, 0, 0, 0))
    End Function

    ''' <summary>
    ''' Going back DayOfWeek days lands on Sunday: Wednesday minus 3. On a Sunday this returns
    ''' today.
    ''' </summary>
    Public Shared Function DateLastWeekEnd() As DateTime
        Return Date.Today.Subtract(New TimeSpan(DayOfWeek(), 0, 0, 0))
    End Function

    Public Shared Function DateLastMonthStart() As DateTime
        Dim q As Date = Date.Today
        Dim lastMonth As Date = q.AddMonths(-1)
        Return New DateTime(lastMonth.Year, lastMonth.Month, 1)
    End Function

    Public Shared Function DateLastMonthEnd() As DateTime
        ' Going from the first of last month, one month forward and one day back gives last
        ' month's final day, whatever its length.
        Dim q2 As Date = DateLastMonthStart()
        q2 = q2.AddMonths(1)
        Return q2.Subtract(New TimeSpan(1, 0, 0, 0, 0))
    End Function


    Public Shared Function DateLastYearStart() As DateTime
        Dim q As Date = Date.Today
        Return New DateTime(q.Year - 1, 1, 1)
    End Function

    Public Shared Function DateLastYearEnd() As DateTime
        Dim q As Date = Date.Today
        Return New DateTime(q.Year - 1, 12, 31)
    End Function

    Public Shared Function DateThisWeekStart() As DateTime
        Dim q As Date = Date.Today
        Dim dayNumber As Integer = Date.Today.DayOfWeek
        ' Wednesday (3) adds -2 and reaches Monday. On Sunday (0) this adds +1, which is the
        ' following Monday.
        Return q.AddDays(1 - dayNumber)
    End Function

    Public Shared Function DateThisWeekEnd() As DateTime
        Dim q As Date = Date.Today
        Dim dayNumber As Integer = Date.Today.DayOfWeek
        Return q.AddDays(7 - dayNumber)
    End Function

    Public Shared Function DateTodayStart() As String
        ' Joins the culture's short date text with a fixed midnight time, so callers get a string
        ' and not a Date.
        Return Date.Today.ToShortDateString & " 00:00:00"
    End Function

    Public Shared Function DateTodayEnd() As String
        Dim d As Date = Date.Today
        ' The end bound is midnight at the start of tomorrow, not the last second of today.
        d = d.AddDays(1)
        Return d.ToShortDateString & " 00:00:00"
    End Function

    Public Shared Function saveCastToDouble(ByVal d As String) As Double
        Dim i As Double
        Try
            i = System.Convert.ToDouble(d)
        Catch ex As Exception
            i = 0
        End Try
        ' A failed parse gives 0. Successful values are rounded to two decimals.
        Return Math.Round(i, 2)
    End Function

    Public Shared Function saveCastToInteger(ByVal d As String) As Integer
        Dim i As Integer
        Try
            i = System.Convert.ToInt32(d)
        Catch ex As Exception
            i = 0
        End Try
        Return i
    End Function

    Public Shared Function saveCastToDateTime(ByVal d As String) As Date
        Try
            Return System.Convert.ToDateTime(d)
        Catch
            ' The fallback literal is turned into a Date by Visual Basic's implicit string
            ' conversion.
            Return "01.01.1970"
        End Try
    End Function

    Public Shared Function saveCastToDateString(ByVal d As String) As String
        Try
            Return System.Convert.ToDateTime(d).ToShortDateString
        Catch
            Return "01.01.1970"
        End Try
    End Function

    Public Shared Function saveCastToDateTime(ByVal d As String, ByVal DateIfFailed As Date) As Date
        Try
            Return System.Convert.ToDateTime(d)
        Catch
            Return DateIfFailed
        End Try
    End Function

    Public Shared Function saveCastToBoolean(ByVal d As String) As Boolean
        Dim i As Boolean
        Try
            i = System.Convert.ToBoolean(d)
        Catch ex As Exception
            i = False
        End Try
        Return i
    End Function

    ''' <summary>
    ''' Treats the string as '0'/'1' characters with bit 0 at the rightmost position, after trimming
    ''' spaces. The result is written back through the ByRef parameter.
    ''' </summary>
    Public Shared Sub bit2Stream(ByRef stream As String, ByVal bitNo As Integer, ByVal value As Boolean)
        Dim oldContent As Char() = stream.TrimEnd(" "c).TrimStart(" "c).ToCharArray
        Dim len As Integer = oldContent.Length
        Dim newStream As String
        ' Left-pads with zeros to bitNo+1 characters. With "101" and bitNo 4, positions 0 and 1
        ' become "0" and the old characters fill 2 to 4, giving "00101".
        If bitNo > len - 1 Then
            Dim newContent(bitNo) As Char
            Dim idx As Integer = 0
            For i As Integer = 0 To bitNo
                If i < bitNo - (oldContent.Length - 1) Then
                    newContent(i) = "0"
                Else
                    newContent(i) = oldContent(idx)
                    idx += 1
                End If
            Next
            oldContent = newContent
            len = oldContent.Length
        End If
        If value Then
            ' Index len-1-bitNo counts from the right, so bit 4 of "00101" is index 0.
            oldContent(len - 1 - bitNo) = "1"
        Else
            oldContent(len - 1 - bitNo) = "0"
        End If
        newStream = New String(oldContent)
        stream = newStream
    End Sub

    Public Shared Function stream2Bit(ByVal stream As String, ByVal bitNo As Integer) As Boolean
        Dim c As Char() = stream.TrimEnd(" "c).TrimStart(" "c).ToCharArray
        Dim len As Integer = c.Length
        ' An index outside the string throws and is caught as False, and any character other than
        ' "1" also reads as False.
        Try
            If c(len - 1 - bitNo) = "1" Then
                Return True
            ElseIf c(len - 1 - bitNo) = "0" Then
                Return False
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other members this is an instance method. It appends each line plus vbCr to
    ''' whatever text already holds. The Integer results 1 and 0 are returned as the strings "1" and
    ''' "0".
    ''' </summary>
    Public Function txt_ReadAll(ByVal sFilename As String, ByRef text As String) As String
        If File.Exists(sFilename) Then
            Dim objReader As New IO.StreamReader(sFilename)
            Do While objReader.Peek() <> -1
                text += objReader.ReadLine() & vbCr
            Loop
            objReader.Close()
            Return 1
        Else
            Return 0
        End If
    End Function

    Public Shared Function ShellExec(ByVal exe As String, args As String) As String
        ShellExec = ""
        Try
            Dim si As ProcessStartInfo = New ProcessStartInfo()
            si.FileName = exe
            si.Arguments = args
            si.WindowStyle = ProcessWindowStyle.Hidden
            si.RedirectStandardOutput = True
            ' Output redirection needs UseShellExecute set to False.
            si.UseShellExecute = False
            Using p As Process = Process.Start(si)
                Dim sr As StreamReader = p.StandardOutput

                Do While sr.EndOfStream = False
                    ' Each line overwrites the last one, so only the final line of standard output
                    ' is returned. Any exception gives "".
                    ShellExec = sr.ReadLine
                Loop

                sr.Close()
            End Using
        Catch ex As Exception
            ShellExec = ""
        End Try
    End Function

    ''' <summary>
    ''' Counts carriage-return bytes (13) read in 16 KB chunks. Files with LF-only endings count 0,
    ''' and a last line with no CR isn't counted.
    ''' </summary>
    Public Shared Function FileLineCount(Filename As String) As Integer
        Dim lc = 0
        Using fs As New FileStream(Filename, FileMode.Open, FileAccess.Read)
            Dim buffersize = 16384
            Dim buffer(buffersize) As Byte, sr As Integer
            Do
                sr = fs.Read(buffer, 0, buffersize)
                Dim i As Integer = -1
                Do
                    ' The search is limited to the sr bytes filled by this read, so stale bytes
                    ' from an earlier, longer chunk are ignored. When sr is 0 the count becomes 0
                    ' and IndexOf returns -1, which ends both loops.
                    i = Array.IndexOf(buffer, CByte(13), i + 1, sr - i - 1)
                    If i >= 0 Then lc += 1
                Loop While i >= 0
            Loop While sr <> 0
            fs.Close()
        End Using
        Return lc
    End Function

End Class
