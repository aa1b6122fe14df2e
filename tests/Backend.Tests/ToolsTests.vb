Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports DevComponents.DotNetBar.SuperGrid
Imports tools

Public Class ToolsTests
    Public Sub New()
        UseGermanCulture()
    End Sub

    <Fact>
    Public Sub Conversions()
        Assert.Equal(42, tools.tools.saveCastToInteger("42"))
        ' Text with a decimal comma is not an integer and falls back to 0.
        Assert.Equal(0, tools.tools.saveCastToInteger("4,5"))
        ' Doubles parse with the German comma under the culture set in the constructor; bad text
        ' gives 0.0.
        Assert.Equal(2.5, tools.tools.saveCastToDouble("2,5"))
        Assert.Equal(0.0, tools.tools.saveCastToDouble("abc"))
        Assert.True(tools.tools.saveCastToBoolean("true"))
        ' Only the text true counts, so "1" gives False.
        Assert.False(tools.tools.saveCastToBoolean("1"))
        Assert.Equal(New Date(2026, 12, 15, 8, 30, 0), tools.tools.saveCastToDateTime("15.12.2026 08:30"))
        ' Unparseable text falls back to 01.01.1970, or to the given default.
        Assert.Equal(New Date(1970, 1, 1), tools.tools.saveCastToDateTime("kein Datum"))
        Assert.Equal(New Date(2000, 1, 1), tools.tools.saveCastToDateTime("kein Datum", New Date(2000, 1, 1)))
        Assert.Equal("15.12.2026", tools.tools.saveCastToDateString("15.12.2026 08:30"))
        Assert.True(tools.tools.checkIfInteger("12"))
        Assert.False(tools.tools.checkIfInteger("1,5"))
        Assert.Equal(9, tools.tools.StringToInt("9"))
        Assert.Equal(12, tools.tools.StringToInt("12"))
        ' US output uses a dot and no trailing zeros. String input is read in German format, and
        ' unparseable text gives Nothing.
        Assert.Equal("1234.5", tools.tools.ReformatDoubleUS(1234.5))
        Assert.Equal("0", tools.tools.ReformatDoubleUS(0.0))
        Assert.Equal("1234.5", tools.tools.ReformatDoubleUS("1234,5"))
        Assert.Null(tools.tools.ReformatDoubleUS("abc"))
        ' German output always has two decimals and no thousands separator.
        Assert.Equal("1234,50", tools.tools.ReformatDoubleDE(1234.5))
        Assert.Equal("2,00", tools.tools.ReformatDoubleDE("2"))
        ' Packs the timestamp as yyyyMMddHHmmss.
        Assert.Equal("20261215080509", tools.tools.toDateString(New Date(2026, 12, 15, 8, 5, 9)))
    End Sub

    <Fact>
    Public Sub BinaryAndBitStreams()
        Assert.Equal("101", tools.tools.Decimal2Binary(5))
        Assert.Equal(5L, tools.tools.Binary2Decimal("101"))
        Dim stream As String = "101"
        ' Bit positions count from the right, with position 0 being the last character. Setting
        ' bit 4 of "101" pads it to "10101", and clearing bit 0 then gives "10100".
        tools.tools.bit2Stream(stream, 4, True)
        Assert.Equal("10101", stream)
        tools.tools.bit2Stream(stream, 0, False)
        Assert.Equal("10100", stream)
        Assert.True(tools.tools.stream2Bit(stream, 2))
        Assert.False(tools.tools.stream2Bit(stream, 1))
        ' Reading past the end of the stream yields False.
        Assert.False(tools.tools.stream2Bit(stream, 9))
    End Sub

    <Fact>
    Public Sub DateRanges()
        Dim today As Date = Date.Today
        ' Three months here means exactly 90 days.
        Assert.Equal(today.AddDays(-90), tools.tools.DateTodayLast3Month())
        Assert.Equal(today.AddDays(90), tools.tools.DateTodayNext3Month())
        Assert.Equal(New Date(today.AddMonths(-1).Year, today.AddMonths(-1).Month, 1), tools.tools.DateLastMonthStart())
        Assert.Equal(New Date(today.Year, today.Month, 1).AddDays(-1), tools.tools.DateLastMonthEnd())
        Assert.Equal(New Date(today.Year - 1, 1, 1), tools.tools.DateLastYearStart())
        Assert.Equal(New Date(today.Year - 1, 12, 31), tools.tools.DateLastYearEnd())
        ' Weeks start on Monday and span seven days.
        Assert.Equal(DayOfWeek.Monday, tools.tools.DateLastWeekStart().DayOfWeek)
        Assert.Equal(6, (tools.tools.DateLastWeekEnd() - tools.tools.DateLastWeekStart()).Days)
        Assert.Equal(6, (tools.tools.DateThisWeekEnd() - tools.tools.DateThisWeekStart()).Days)
        ' The day bounds are German-format strings, and the end is midnight of the next day.
        Assert.Equal(today.ToString("dd.MM.yyyy") & " 00:00:00", tools.tools.DateTodayStart())
        Assert.Equal(today.AddDays(1).ToString("dd.MM.yyyy") & " 00:00:00", tools.tools.DateTodayEnd())
    End Sub

    <Fact>
    Public Sub FilesAndProcesses()
        Dim file As String = Path.Combine(NewFolder(), "zeilen.txt")
        IO.File.WriteAllText(file, "eins" & vbCrLf & "zwei" & vbCrLf & "drei")
        Dim text As String = "alt:"
        ' Returns "1" on success and appends to the passed text, ending each line, the last one
        ' included, with a bare carriage return. A missing file returns "0".
        Assert.Equal("1", New tools.tools().txt_ReadAll(file, text))
        Assert.Equal("alt:eins" & vbCr & "zwei" & vbCr & "drei" & vbCr, text)
        Assert.Equal("0", New tools.tools().txt_ReadAll(file & ".fehlt", text))
        ' Three lines without a final newline count as 2.
        Assert.Equal(2, tools.tools.FileLineCount(file))
        ' The expected result is "zwei" alone, the last line written. A program that cannot be
        ' started gives an empty string.
        Assert.Equal("zwei", tools.tools.ShellExec("/bin/sh", "-c ""echo eins; echo zwei"""))
        Assert.Equal("", tools.tools.ShellExec("/kein/programm", ""))
    End Sub

    <Fact>
    Public Sub CpuIdReadsThisMachinesProcessors()
        ' The ID has one 16-digit hex block per processor, joined with a comma and a space.
        Dim id As String = tools.tools.CpuId()
        Assert.Matches("^[0-9A-F]{16}(, [0-9A-F]{16})*$", id)
        Dim cpuinfo As String = IO.File.ReadAllText("/proc/cpuinfo")
        Dim family As Match = Regex.Match(cpuinfo, "cpu family\s*:\s*(\d+)")
        If family.Success Then
            ' On x86, the digit at index 13 equals the family from /proc/cpuinfo, capped at 15
            ' because one hex digit holds no more.
            Assert.Equal(Math.Min(CInt(family.Groups(1).Value), 15), Convert.ToInt32(id.Substring(13, 1), 16))
        Else
            ' Arm: one processor, its main ID register with the implementer in the top byte.
            Dim implementer As String = Regex.Match(cpuinfo, "CPU implementer\s*:\s*0x([0-9a-f]+)").Groups(1).Value
            ' On Arm, the first ten characters are eight zeros followed by the implementer byte as
            ' two uppercase digits, and only one block is returned.
            Assert.Equal("00000000" & implementer.ToUpper().PadLeft(2, "0"c), id.Substring(0, 10))
            Assert.Equal(16, id.Length)
        End If
    End Sub

    <Fact>
    Public Sub SkontoEntries()
        ' Entries are separated by semicolons, and within each entry the day count and percent are
        ' separated by a colon.
        Dim entries As skonto.sSkonto() = skonto.getSkonto("10:3;30:2")
        Assert.Equal(2, entries.Length)
        Assert.Equal(10, entries(0).Tage)
        Assert.Equal(3.0, entries(0).Prozent)
        Assert.Equal(30, entries(1).Tage)
        Assert.Equal(2.0, entries(1).Prozent)
        ' Blank text gives an empty array.
        Assert.Empty(skonto.getSkonto(" "))
    End Sub

    Private Function NewGrid() As SuperGridControl
        Dim grid As New SuperGridControl
        grid.PrimaryGrid.Columns.Add(New GridColumn("Name"))
        grid.PrimaryGrid.Columns.Add(New GridColumn("Wert"))
        ' addNewRow fills the cells in column order and returns the new row's index.
        Assert.Equal(0, SuperGrid.addNewRow(grid, "a", "1"))
        Assert.Equal(1, SuperGrid.addNewRow(grid, "b", "2"))
        Assert.Equal(2, SuperGrid.addNewRow(grid, "c", "3"))
        Return grid
    End Function

    <Fact>
    Public Sub SuperGridCells()
        Dim grid As SuperGridControl = NewGrid()
        Assert.Equal("b", SuperGrid.getCellContent(grid, 1, 0))
        Assert.Equal("2", SuperGrid.getCellContent(grid, 1, "Wert"))
        ' Cells can be addressed by column index or by name; a row past the end gives Nothing.
        Assert.Null(SuperGrid.getCellContent(grid, 7, 0))
        SuperGrid.setCellContent(grid, 0, 1, Nothing)
        Assert.Null(SuperGrid.getCellContent(grid, 0, 1))
        ' An unset tag reads as Nothing.
        Assert.Null(SuperGrid.getCellTag(grid, 2, "Name"))
        SuperGrid.setCellContent(grid, 1, 0, "B")
        ' Non-string values read back as text, so 20 becomes "20".
        SuperGrid.setCellContent(grid, 1, "Wert", 20)
        Assert.Equal("B", SuperGrid.getRow(grid, 1).Cells(0).Value)
        Assert.Equal("20", SuperGrid.getCellContent(grid, 1, "Wert"))
        SuperGrid.setCellTag(grid, 2, "Name", 99)
        Assert.Equal("99", SuperGrid.getCellTag(grid, 2, "Name"))
        SuperGrid.setRowDirty(grid, 0)
        ' A row index past the end is ignored without an exception.
        SuperGrid.setRowDirty(grid, 9)
        Assert.True(SuperGrid.getRow(grid, 0).RowDirty)
        SuperGrid.setRowsClean(grid)
        Assert.False(SuperGrid.getRow(grid, 0).RowDirty)
        SuperGrid.setCellColor(grid, 0, "Name", Color.Red)
        ' The colour is written into the default style's Background.Color2.
        Assert.Equal(Color.Red, grid.GetCell(0, 0).CellStyles.Default.Background.Color2)
        SuperGrid.setCellStyleBorder(grid, 0, 1, Color.Blue, 2)
        Assert.Equal(2, grid.GetCell(0, 1).CellStyles.Default.BorderThickness.Left)
        SuperGrid.setCollumnTextLength(grid, "Name", 12)
        ' The length limit is set on the column's text box edit control.
        Assert.Equal(12, CType(grid.PrimaryGrid.Columns(0).EditControl, GridTextBoxXEditControl).MaxLength)
    End Sub

    <Fact>
    Public Sub SuperGridSelectionAndActiveRow()
        Dim grid As SuperGridControl = NewGrid()
        Dim value As Object = Nothing
        ' Without an active row the index reads 0, yet reading its cell returns False.
        Assert.Equal(0, SuperGrid.getActiveRowIdx(grid))
        Assert.False(SuperGrid.getActiveRowCellContent(grid, 0, value))
        grid.PrimaryGrid.ActiveRow = SuperGrid.getRow(grid, 2)
        ' The row is both made active and selected.
        SuperGrid.getRow(grid, 2).IsSelected = True
        Assert.Equal(2, SuperGrid.getActiveRowIdx(grid))
        Assert.True(SuperGrid.getActiveRowCellContent(grid, "Wert", value))
        Assert.Equal("3", value)
        Assert.True(SuperGrid.setActiveRowCellContent(grid, 0, "C"))
        Assert.True(SuperGrid.getActiveRowCellContent(grid, 0, value))
        Assert.Equal("C", value)
        SuperGrid.setCellTag(grid, 2, "Wert", "t")
        ' getActiveRowCellTag reads a tag that was set by row index.
        Assert.True(SuperGrid.getActiveRowCellTag(grid, "Wert", value))
        Assert.Equal("t", value)
        SuperGrid.getRow(grid, 0).IsSelected = True
        ' Rows 0 and 2 are selected, so only "b" stays.
        SuperGrid.deleteSelectedRows(grid)
        Assert.Equal(1, grid.PrimaryGrid.Rows.Count)
        Assert.Equal("b", SuperGrid.getCellContent(grid, 0, 0))
    End Sub

    Private Class GroupingSettings
        ''' <summary>
        ''' A settings-style object whose StringCollection property is passed ByRef below.
        ''' </summary>
        Public Property Grouping As StringCollection
    End Class

    <Fact>
    Public Sub SuperGridGroupingAndDeleting()
        Dim grid As SuperGridControl = NewGrid()
        Dim stored As New StringCollection
        stored.Add("Wert")
        stored.Add("Name")
        ' Grouping columns are applied in the stored order, and saving writes the same order back.
        SuperGrid.LoadTableGrouping(grid, stored)
        Dim saved As StringCollection = Nothing
        ' Given Nothing, Save supplies a collection of its own.
        SuperGrid.SaveTableGrouping(grid, saved)
        Assert.Equal({"Wert", "Name"}, saved.Cast(Of String)().ToArray())
        ' A settings property passed ByRef: the collection that Save sees holds the new grouping.
        Dim settings As New GroupingSettings With {.Grouping = New StringCollection}
        ' VB copies a property passed ByRef into a temporary and writes it back after the call.
        ' This reference keeps the original instance, so the assertion shows that Save fills the
        ' given collection rather than assigning a new one.
        Dim seenBySave As StringCollection = settings.Grouping
        SuperGrid.SaveTableGrouping(grid, settings.Grouping)
        Assert.Equal({"Wert", "Name"}, seenBySave.Cast(Of String)().ToArray())
        SuperGrid.getRow(grid, 0).Visible = False
        ' Hidden rows survive deleteAllVisibleRows, and only row "a" was hidden.
        SuperGrid.deleteAllVisibleRows(grid)
        Assert.Equal({"a"}, grid.PrimaryGrid.Rows.Select(Function(r) r.Cells(0).Value))
        grid = NewGrid()
        SuperGrid.defaultInit(grid, True, Color.Beige)
        SuperGrid.getRow(grid, 1).Visible = False
        ' deleteAllRows removes hidden rows as well.
        SuperGrid.deleteAllRows(grid)
        Assert.Equal(0, grid.PrimaryGrid.Rows.Count)
    End Sub

    <Fact>
    Public Sub ReadPropertyFromIni()
        Dim ini As String = Path.Combine(NewFolder(), "test.ini")
        IO.File.WriteAllText(ini, "[ANDERE]" & vbLf & "Host=falsch" & vbLf & "[MAILSERVER]" & vbLf & "; Kommentar" & vbLf & "SmtpHost = localhost " & vbLf)
        Dim value As String = Nothing
        ' Section and key must both match. Spaces around the key and value are trimmed, and the
        ' comment line is skipped.
        Assert.Equal(rwini.rwini.ParserResult.OK, rwini.rwini.ReadProperty(ini, "MAILSERVER", "SmtpHost", value))
        Assert.Equal("localhost", value)
        ' Host exists only in another section, so the result is KeyNotFound rather than a value
        ' taken from there.
        Assert.Equal(rwini.rwini.ParserResult.KeyNotFound, rwini.rwini.ReadProperty(ini, "MAILSERVER", "Host", value))
        Assert.Equal(rwini.rwini.ParserResult.SectionNotFound, rwini.rwini.ReadProperty(ini, "POP3", "Host", value))
        Assert.Equal(rwini.rwini.ParserResult.FileNotFound, rwini.rwini.ReadProperty(ini & ".fehlt", "MAILSERVER", "Host", value))
    End Sub
End Class
