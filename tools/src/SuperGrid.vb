' Wraps common operations on a DotNetBar SuperGridControl in module-level helpers, so forms can
' read, write, color and delete rows and cells by row index and by column index or column name.
' Name-based overloads turn the name into a ColumnIndex through PrimaryGrid.GridPanel.Columns and
' then go through grid.GetCell, so the column must exist. Grouping columns round-trip through a
' StringCollection. SaveTableGrouping stores the column names and saves My.Settings, and
' LoadTableGrouping adds the columns back by name. defaultInit calls enableFiltering,
' enableRowCount and enableAlternate in that order, then applies its own selection colors.
Imports DevComponents.DotNetBar.SuperGrid
Imports DevComponents.DotNetBar.SuperGrid.Style

Public Module SuperGrid

    ''' <summary>
    ''' Adds each stored name as a group column in the collection's order, so the saved grouping
    ''' order is the order restored. A Nothing collection leaves grouping untouched. Names are
    ''' looked up in PrimaryGrid.Columns, so they must match the Name values SaveTableGrouping
    ''' wrote.
    ''' </summary>
    Public Sub LoadTableGrouping(ByVal grid As SuperGridControl, ByVal p As Specialized.StringCollection)

        If Not p Is Nothing Then
            For Each name As String In p
                grid.PrimaryGrid.GroupColumns.Add(grid.PrimaryGrid.Columns(name))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Copies the Name of each current group column, in grouping order, into p and then persists
    ''' all user settings. When p is Nothing, a new collection is created and handed back through
    ''' ByRef.
    ''' </summary>
    Public Sub SaveTableGrouping(ByVal grid As SuperGridControl, ByRef p As Specialized.StringCollection)

        Dim list As List(Of GridColumn) = grid.PrimaryGrid.GroupColumns
        Dim names = If(p, New Specialized.StringCollection)
        ' Clearing first drops names from an earlier save, so a column that is no longer grouped
        ' is not restored next time.
        names.Clear()
        For Each gcol As GridColumn In list
            names.Add(gcol.Name)
        Next
        ' The caller's collection is refilled in place: a My.Settings property passed ByRef is
        ' written back only after the call returns, so My.Settings.Save sees the new list only
        ' through that same collection.
        p = names
        ' Saves every My.Settings value, not only the grouping list.
        My.Settings.Save()
    End Sub


    ''' <summary>
    ''' Removes each selected row from PrimaryGrid.Rows, then calls PurgeDeletedRows. That same call
    ''' is what deleteAllVisibleRows and deleteAllRows use to drop rows marked IsDeleted.
    ''' </summary>
    Public Sub deleteSelectedRows(ByVal grid As SuperGridControl)
        With grid.PrimaryGrid
            If (.SelectedRows IsNot Nothing) Then
                For Each row In .SelectedRows
                    .Rows.Remove(row)
                Next
                .PurgeDeletedRows()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns the active row's RowIndex, or 0 when no row is active or reading it throws. A result
    ''' of 0 alone therefore does not show whether a row is active.
    ''' </summary>
    Public Function getActiveRowIdx(ByVal grid As SuperGridControl) As Integer
        Try
            If grid.ActiveRow IsNot Nothing Then
                Return grid.PrimaryGrid.ActiveRow.RowIndex()
            End If
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Takes the cell list from GetSelectedRows.GetCells and indexes it with col. It returns True
    ''' with value set, or False with value left unchanged.
    ''' </summary>
    Public Function getActiveRowCellContent(ByVal grid As SuperGridControl, ByVal col As Integer, ByRef value As Object) As Boolean
        Dim cells = grid.GetSelectedRows.GetCells()
        If (cells.Count > 0 And cells IsNot Nothing) Then
            value = cells(col).Value
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Writes value into the same cell position that getActiveRowCellContent reads. value is ByRef
    ''' only by signature and is never changed here.
    ''' </summary>
    Public Function setActiveRowCellContent(ByVal grid As SuperGridControl, ByVal col As Integer, ByRef value As Object) As Boolean
        Dim cells = grid.GetSelectedRows.GetCells()
        If (cells.Count > 0 And cells IsNot Nothing) Then
            cells(col).Value = value
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Name overload: resolves col to its ColumnIndex in the grid panel and uses that number as the
    ''' position in the selected cells list.
    ''' </summary>
    Public Function getActiveRowCellContent(ByVal grid As SuperGridControl, ByVal col As String, ByRef value As Object) As Boolean

        Dim gcol As GridColumn = grid.PrimaryGrid.GridPanel.Columns(col)
        Dim cells As List(Of GridCell) = grid.GetSelectedRows.GetCells()

        If (cells.Count > 0 And cells IsNot Nothing) Then
            value = cells(gcol.ColumnIndex).Value()
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Same lookup as the name overload of getActiveRowCellContent, but returns the cell's Tag, the
    ''' data stored by setCellTag, rather than its Value.
    ''' </summary>
    Public Function getActiveRowCellTag(ByVal grid As SuperGridControl, ByVal col As String, ByRef value As Object) As Boolean
        Dim gcol As GridColumn = grid.PrimaryGrid.GridPanel.Columns(col)
        Dim cells As List(Of GridCell) = grid.GetSelectedRows.GetCells()

        If (cells.Count > 0 And cells IsNot Nothing) Then
            value = cells(gcol.ColumnIndex).Tag()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns Value.ToString, or Nothing when GetCell finds no cell or the cell holds no value.
    ''' With no declared type, the result is Object.
    ''' </summary>
    Public Function getCellContent(ByVal grid As SuperGridControl, ByVal row As Integer, ByVal collumn As Integer)

        Dim cell As GridCell = grid.GetCell(row, collumn)
        If (cell IsNot Nothing AndAlso cell.Value IsNot Nothing) Then
            Return cell.Value.ToString
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Name overload of getCellContent: converts the name to gcol.ColumnIndex, then follows the
    ''' same Nothing rules as the index overload.
    ''' </summary>
    Public Function getCellContent(ByVal grid As SuperGridControl, ByVal row As Integer, ByVal collumn As String)

        Dim gcol As GridColumn = grid.PrimaryGrid.GridPanel.Columns(collumn)
        Dim cell As GridCell = grid.GetCell(row, gcol.ColumnIndex)
        If (cell IsNot Nothing) Then
            If Not cell.Value Is Nothing Then
                Return cell.Value.ToString
            End If
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Assigns val to the cell GetCell returns without a Nothing check, so row and collumn must
    ''' address an existing cell.
    ''' </summary>
    Public Sub setCellContent(ByVal grid As SuperGridControl, ByVal row As Integer, ByVal collumn As Integer, ByVal val As Object)

        Dim cell As GridCell = grid.GetCell(row, collumn)
        cell.Value = val

    End Sub
    ''' <summary>
    ''' Returns the cell's EditControl typed as Object, because no return type is declared. Callers
    ''' need a cast to reach editor-specific members.
    ''' </summary>
    Public Function getCellEditor(ByVal grid As SuperGridControl, ByVal row As Integer, ByVal collumn As String)

        Dim gcol As GridColumn = grid.PrimaryGrid.GridPanel.Columns(collumn)
        Dim cell As GridCell = grid.GetCell(row, gcol.ColumnIndex)
        Return cell.EditControl
    End Function

    ''' <summary>
    ''' Name overload of setCellContent. Like setCellTag and the name-based style setters, it
    ''' resolves the name to ColumnIndex and needs the cell to exist.
    ''' </summary>
    Public Sub setCellContent(ByVal grid As SuperGridControl, ByVal row As Integer, ByVal collumn As String, ByVal val As Object)

        Dim gcol As GridColumn = grid.PrimaryGrid.GridPanel.Columns(collumn)
        Dim cell As GridCell = grid.GetCell(row, gcol.ColumnIndex)
        cell.Value = val

    End Sub


    ''' <summary>
    ''' Stores arbitrary data in the cell's Tag, which getCellTag and getActiveRowCellTag read back.
    ''' </summary>
    Public Sub setCellTag(ByVal grid As SuperGridControl, ByVal row As Integer, ByVal collumn As String, ByVal val As Object)
        Dim gcol As GridColumn = grid.PrimaryGrid.GridPanel.Columns(collumn)
        Dim cell As GridCell = grid.GetCell(row, gcol.ColumnIndex)
        cell.Tag = val
    End Sub


    ''' <summary>
    ''' Returns the Tag as a string, or Nothing when GetCell finds no cell or its Tag was never set.
    ''' </summary>
    Public Function getCellTag(ByVal grid As SuperGridControl, ByVal row As Integer, ByVal collumn As String)

        Dim gcol As GridColumn = grid.PrimaryGrid.GridPanel.Columns(collumn)
        Dim cell As GridCell = grid.GetCell(row, gcol.ColumnIndex)
        ' ToString means a non-string Tag comes back as text. An Integer 5 stored by setCellTag
        ' returns "5".
        If cell IsNot Nothing AndAlso cell.Tag IsNot Nothing Then
            Return cell.Tag.ToString
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Appends a row whose first two cell values are r1 and r2 and returns its index as Rows.Count
    ''' - 1. With 3 rows already present, the result is 3.
    ''' </summary>
    Public Function addNewRow(ByVal grid As SuperGridControl, ByVal r1 As String, ByVal r2 As String) As Integer
        grid.PrimaryGrid.Rows.Add(New GridRow(r1, r2))
        Return grid.PrimaryGrid.Rows.Count - 1
    End Function

    ''' <summary>
    ''' Indexes PrimaryGrid.Rows directly and converts the item to GridRow on return. r counts rows
    ''' of the primary grid only.
    ''' </summary>
    Public Function getRow(ByVal grid As SuperGridControl, ByVal r As Integer) As GridRow
        Return grid.PrimaryGrid.Rows.Item(r)
    End Function

    Public Sub setRowText(ByVal grid As SuperGridControl, ByVal r As Integer)

    End Sub

    ''' <summary>
    ''' Puts c in both Color1 and Color2 of the row's default cell style, so the background is one
    ''' solid color rather than a blend.
    ''' </summary>
    Public Sub setRowColor(ByVal grid As SuperGridControl, ByVal r As Integer, c As System.Drawing.Color)
        Dim row As GridRow = grid.PrimaryGrid.Rows.Item(r)
        row.CellStyles.Default.Background.Color1 = c
        row.CellStyles.Default.Background.Color2 = c
    End Sub
    ''' <summary>
    ''' Cell-level counterpart of setRowColor; the style set here belongs to that one cell only.
    ''' </summary>
    Public Sub setCellColor(ByVal grid As SuperGridControl, ByVal r As Integer, ByVal c As Integer, ByVal color As System.Drawing.Color)
        grid.GetCell(r, c).CellStyles.Default.Background.Color1 = color
        grid.GetCell(r, c).CellStyles.Default.Background.Color2 = color
    End Sub
    Public Sub setCellColor(ByVal grid As SuperGridControl, ByVal r As Integer, ByVal col As String, ByVal color As System.Drawing.Color)
        Dim gcol As GridColumn = grid.PrimaryGrid.GridPanel.Columns(col)
        grid.GetCell(r, gcol.ColumnIndex).CellStyles.Default.Background.Color1 = color
        grid.GetCell(r, gcol.ColumnIndex).CellStyles.Default.Background.Color2 = color
    End Sub

    ''' <summary>
    ''' Changes only the text color of the cell's default style. A background set by setCellColor is
    ''' left as it is.
    ''' </summary>
    Public Sub setCellForeColor(ByVal grid As SuperGridControl, ByVal r As Integer, ByVal col As String, ByVal color As System.Drawing.Color)
        Dim gcol As GridColumn = grid.PrimaryGrid.GridPanel.Columns(col)
        grid.GetCell(r, gcol.ColumnIndex).CellStyles.Default.TextColor = color
    End Sub
    ''' <summary>
    ''' Sets the fill type from the number 4 converted to BackFillType, then uses color1 and color2
    ''' as the two colors of the fill. setCellColor, by contrast, uses one color for both.
    ''' </summary>
    Public Sub setCellStyleAngle(ByVal grid As SuperGridControl, ByVal r As Integer, ByVal c As Integer, ByVal color1 As Color, ByVal color2 As Color)
        grid.GetCell(r, c).CellStyles.Default.Background.BackFillType = CType(4, BackFillType)
        grid.GetCell(r, c).CellStyles.Default.Background.Color1 = color1
        grid.GetCell(r, c).CellStyles.Default.Background.Color2 = color2
    End Sub
    Public Sub setCellStyleAngle(ByVal grid As SuperGridControl, ByVal r As Integer, ByVal col As String, ByVal color1 As Color, ByVal color2 As Color)
        Dim gcol As GridColumn = grid.PrimaryGrid.GridPanel.Columns(col)
        grid.GetCell(r, gcol.ColumnIndex).CellStyles.Default.Background.BackFillType = CType(4, BackFillType)
        grid.GetCell(r, gcol.ColumnIndex).CellStyles.Default.Background.Color1 = color1
        grid.GetCell(r, gcol.ColumnIndex).CellStyles.Default.Background.Color2 = color2
    End Sub

    ''' <summary>
    ''' Builds a BorderColor from color1 and a Thickness whose first argument is thicknes and whose
    ''' other three are 0. With thicknes 2 that gives Thickness(2, 0, 0, 0).
    ''' </summary>
    Public Sub setCellStyleBorder(ByVal grid As SuperGridControl, ByVal r As Integer, ByVal c As Integer, ByVal color1 As Color, ByVal thicknes As Integer)
        Dim col As New BorderColor(color1)
        Dim thick As New Thickness(thicknes, 0, 0, 0)
        grid.GetCell(r, c).CellStyles.Default.BorderColor = col
        grid.GetCell(r, c).CellStyles.Default.BorderThickness = thick
    End Sub
    Public Sub setCellStyleBorder(ByVal grid As SuperGridControl, ByVal r As Integer, ByVal col As String, ByVal color1 As Color, ByVal thicknes As Integer)
        Dim col1 As New BorderColor(color1)
        Dim thick As New Thickness(thicknes, 0, 0, 0)
        Dim gcol As GridColumn = grid.PrimaryGrid.GridPanel.Columns(col)
        grid.GetCell(r, gcol.ColumnIndex).CellStyles.Default.BorderColor = col1
        grid.GetCell(r, gcol.ColumnIndex).CellStyles.Default.BorderThickness = thick
    End Sub
    ''' <summary>
    ''' Flags row r as changed. Any exception, such as an index out of range or an item that is not
    ''' a GridRow, is swallowed and the call does nothing.
    ''' </summary>
    Public Sub setRowDirty(ByVal grid As SuperGridControl, ByVal r As Integer)
        Try
            CType(grid.PrimaryGrid.Rows.Item(r), GridRow).RowDirty = True
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Clears the dirty flag on one row. Unlike setRowDirty it has no Try, so a bad index or a
    ''' non-GridRow item throws.
    ''' </summary>
    Public Sub setRowCrean(ByVal grid As SuperGridControl, ByVal r As Integer)
        CType(grid.PrimaryGrid.Rows.Item(r), GridRow).RowDirty = False
    End Sub
    ''' <summary>
    ''' Clears RowDirty on every primary row. Only InvalidCastException is caught, so items that are
    ''' not a GridRow are skipped while other errors still propagate.
    ''' </summary>
    Public Sub setRowsClean(ByVal grid As SuperGridControl)
        For r As Integer = 0 To grid.PrimaryGrid.Rows.Count - 1
            Try
                CType(grid.PrimaryGrid.Rows.Item(r), GridRow).RowDirty = False
            Catch ex As InvalidCastException
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Marks the rows that are visible, so not those a filter hides, then purges them in one step.
    ''' </summary>
    Public Sub deleteAllVisibleRows(ByVal grid As SuperGridControl)
        For i = 0 To grid.PrimaryGrid.Rows.Count - 1
            If getRow(grid, i).Visible Then getRow(grid, i).IsDeleted = True
        Next
        ' Marking with IsDeleted inside the loop and purging afterwards keeps Rows.Count and the
        ' row indices stable while the loop runs.
        grid.PrimaryGrid.PurgeDeletedRows()
    End Sub

    ''' <summary>
    ''' Clears all filters first, so rows a filter had hidden become visible. It then marks rows 0
    ''' to VisibleRowCount - 1 and purges them in one step. With 10 rows and VisibleRowCount 10,
    ''' rows 0 through 9 are marked.
    ''' </summary>
    Public Sub deleteAllRows(ByVal grid As SuperGridControl)
        grid.PrimaryGrid.ClearAllFilters(True, True)

        For i = 0 To grid.PrimaryGrid.VisibleRowCount - 1
            getRow(grid, i).IsDeleted = True
        Next
        grid.PrimaryGrid.PurgeDeletedRows()
    End Sub
    ''' <summary>
    ''' Caps typed text length for column spalte by casting its EditControl to
    ''' GridTextBoxXEditControl. The column must use that editor, or CType throws
    ''' InvalidCastException.
    ''' </summary>
    Public Sub setCollumnTextLength(ByVal grid As SuperGridControl, ByVal spalte As String, ByVal length As Integer)
        Dim gcolumn = grid.PrimaryGrid.Columns.Item(spalte)
        CType(gcolumn.EditControl, GridTextBoxXEditControl).MaxLength = length
    End Sub
    ''' <summary>
    ''' Same as the name overload, but picks the column by its position in PrimaryGrid.Columns.
    ''' </summary>
    Public Sub setCollumnTextLength(ByVal grid As SuperGridControl, ByVal spalte As Integer, ByVal length As Integer)
        CType(grid.PrimaryGrid.Columns.Item(spalte).EditControl, GridTextBoxXEditControl).MaxLength = length
    End Sub

    ''' <summary>
    ''' Turns on column, row and panel filtering, shows the filter row and the expression panel, and
    ''' starts with an empty expression. It also freezes the first five columns so they stay in view
    ''' while scrolling sideways.
    ''' </summary>
    Public Sub enableFiltering(ByVal grid As SuperGridControl)
        With grid
            .FilterExprColors.SysFunction = Color.DarkRed
            .FilterUseExtendedCustomDialog = True
            .PrimaryGrid.EnableColumnFiltering = True
            .PrimaryGrid.EnableFiltering = True
            .PrimaryGrid.EnableRowFiltering = True
            .PrimaryGrid.Filter.ShowPanelFilterExpr = True
            .PrimaryGrid.Filter.Visible = True
            .PrimaryGrid.FilterExpr = ""
            .PrimaryGrid.FilterMatchType = CType(2, FilterMatchType)
            .PrimaryGrid.FrozenColumnCount = 5
        End With
    End Sub

    ''' <summary>
    ''' Lets text wrap in cells, the grid panel and row headers through the control-wide
    ''' DefaultVisualStyles. Header and row-header alignment are set back to NotSet.
    ''' </summary>
    Public Sub enableMultiline(ByVal grid As SuperGridControl)
        With grid
            .DefaultVisualStyles.CellStyles.Default.AllowWrap = DevComponents.DotNetBar.SuperGrid.Style.Tbool.True
            .DefaultVisualStyles.ColumnHeaderStyles.Default.Alignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.NotSet
            .DefaultVisualStyles.GridPanelStyle.AllowWrap = DevComponents.DotNetBar.SuperGrid.Style.Tbool.True
            .DefaultVisualStyles.RowStyles.Default.RowHeaderStyle.AllowWrap = DevComponents.DotNetBar.SuperGrid.Style.Tbool.True
            .DefaultVisualStyles.RowStyles.Default.RowHeaderStyle.TextAlignment = DevComponents.DotNetBar.SuperGrid.Style.Alignment.NotSet

        End With

    End Sub

    ''' <summary>
    ''' Private, and attached only by enableRowCount. Setting SuppressKeyPress keeps the Enter key
    ''' from reaching the control.
    ''' </summary>
    Private Sub SuperGridControl_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Unterdrücke beep beim Betätigen der Enter Taste
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
        End If


    End Sub
    ''' <summary>
    ''' Shows a number in each row header, offset by 1 so the first row reads 1 instead of 0, and
    ''' hooks the Enter handler. Each call adds the handler again, so two calls make it run twice
    ''' per key press.
    ''' </summary>
    Public Sub enableRowCount(ByVal grid As SuperGridControl)
        With grid
            .PrimaryGrid.ShowRowGridIndex = True
            .PrimaryGrid.RowHeaderIndexOffset = 1
            AddHandler grid.KeyDown, AddressOf SuperGridControl_KeyDown
        End With

    End Sub
    ''' <summary>
    ''' When a is False nothing changes, so any earlier alternate style stays in place. When a is
    ''' True, alternate rows get a solid background of c.
    ''' </summary>
    Public Sub enableAlternate(ByVal grid As SuperGridControl, ByVal a As Boolean, ByVal c As Color)
        With grid
            If (a = True) Then
                .PrimaryGrid.UseAlternateRowStyle = True
                .PrimaryGrid.DefaultVisualStyles.AlternateRowCellStyles.Default.Background.Color1 = c
                .PrimaryGrid.DefaultVisualStyles.AlternateRowCellStyles.Default.Background.Color2 = c
            End If
        End With
    End Sub
    ''' <summary>
    ''' Sets up the group-by row: shows it with empty text and a watermark prompt, colors it like
    ''' the column headers, and shows tree buttons and lines for expanding and collapsing groups.
    ''' </summary>
    Public Sub enableSorting(ByVal grid As SuperGridControl)
        With grid
            .PrimaryGrid.GroupByRow.Tag = ""
            .PrimaryGrid.GroupByRow.Text = ""
            .PrimaryGrid.GroupByRow.Visible = True
            .PrimaryGrid.GroupByRow.UseColumnHeaderColors = True
            .PrimaryGrid.GroupByRow.WatermarkText = "Ziehen Sie eine/mehrere Tabellenspalten hierher um Gruppierungen in der Tabelle erzustellen"
            .PrimaryGrid.ShowTreeButtons = True
            .PrimaryGrid.ShowTreeLines = True
            .PrimaryGrid.GroupByRow.GroupBoxEffects = CType(1, DevComponents.DotNetBar.SuperGrid.GroupBoxEffects)

        End With
    End Sub
    ''' <summary>
    ''' a and c are passed on to enableAlternate. Selected rows and selected cells both get a solid
    ''' MediumSeaGreen background, so a selection looks the same whether a whole row or a single
    ''' cell is selected.
    ''' </summary>
    Public Sub defaultInit(ByVal grid As SuperGridControl, ByVal a As Boolean, ByVal c As Color)
        enableFiltering(grid)
        enableRowCount(grid)
        enableAlternate(grid, a, c)
        With grid
            .PrimaryGrid.DefaultVisualStyles.RowStyles.Selected.Background.Color1 = Color.MediumSeaGreen
            .PrimaryGrid.DefaultVisualStyles.RowStyles.Selected.Background.Color2 = Color.MediumSeaGreen
            .PrimaryGrid.DefaultVisualStyles.CellStyles.Selected.Background.Color1 = Color.MediumSeaGreen
            .PrimaryGrid.DefaultVisualStyles.CellStyles.Selected.Background.Color2 = Color.MediumSeaGreen

        End With
    End Sub



End Module
