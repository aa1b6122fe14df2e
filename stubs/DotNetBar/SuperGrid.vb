' Stand-in for DevComponents' DotNetBar SuperGrid, which no registry serves. A plain Windows Forms
' control that draws nothing and holds columns, rows, cells, selection, the active row, group
' columns, filter and style settings, with the members that tools' SuperGrid module uses.
Imports System.Collections.ObjectModel

Namespace DevComponents.DotNetBar.SuperGrid
    Public Enum FilterMatchType
        None
    End Enum

    Public Enum GroupBoxEffects
        None
    End Enum

    Public Class SuperGridControl
        Inherits System.Windows.Forms.Control
        Public ReadOnly Property PrimaryGrid As New GridPanel
        Public ReadOnly Property FilterExprColors As New FilterExprColors
        Public Property FilterUseExtendedCustomDialog As Boolean
        Public ReadOnly Property DefaultVisualStyles As New Style.DefaultVisualStyles

        Public ReadOnly Property ActiveRow As GridRow
            Get
                Return PrimaryGrid.ActiveRow
            End Get
        End Property

        Public Function GetSelectedRows() As SelectedElementCollection
            Dim rows As New SelectedElementCollection
            rows.AddRange(PrimaryGrid.SelectedRows)
            Return rows
        End Function

        Public Function GetCell(ByVal row As Integer, ByVal column As Integer) As GridCell
            If row < 0 OrElse row >= PrimaryGrid.Rows.Count Then Return Nothing
            Dim cells As List(Of GridCell) = PrimaryGrid.Rows(row).Cells
            If column < 0 OrElse column >= cells.Count Then Return Nothing
            Return cells(column)
        End Function
    End Class

    Public Class FilterExprColors
        Public Property SysFunction As Color
    End Class

    Public Class SelectedElementCollection
        Inherits List(Of GridRow)
        Public Function GetCells() As List(Of GridCell)
            Dim cells As New List(Of GridCell)
            For Each row As GridRow In Me
                cells.AddRange(row.Cells)
            Next
            Return cells
        End Function
    End Class

    Public Class GridPanel
        Public ReadOnly Property Columns As New GridColumnCollection
        Public ReadOnly Property Rows As New GridRowCollection(Me)
        Public ReadOnly Property GroupColumns As New List(Of GridColumn)
        Public Property ActiveRow As GridRow
        Public ReadOnly Property Filter As New GridFilter
        Public ReadOnly Property GroupByRow As New GridGroupByRow
        Public ReadOnly Property DefaultVisualStyles As New Style.DefaultVisualStyles
        Public Property EnableColumnFiltering As Boolean
        Public Property EnableFiltering As Boolean
        Public Property EnableRowFiltering As Boolean
        Public Property FilterExpr As String
        Public Property FilterMatchType As FilterMatchType
        Public Property FrozenColumnCount As Integer
        Public Property ShowRowGridIndex As Boolean
        Public Property RowHeaderIndexOffset As Integer
        Public Property UseAlternateRowStyle As Boolean
        Public Property ShowTreeButtons As Boolean
        Public Property ShowTreeLines As Boolean

        Public ReadOnly Property GridPanel As GridPanel
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property SelectedRows As List(Of GridRow)
            Get
                Return Rows.Where(Function(r) r.IsSelected).ToList()
            End Get
        End Property

        Public ReadOnly Property VisibleRowCount As Integer
            Get
                Return Rows.Where(Function(r) r.Visible AndAlso Not r.IsDeleted).Count()
            End Get
        End Property

        Public Sub PurgeDeletedRows()
            For Each row As GridRow In Rows.Where(Function(r) r.IsDeleted).ToList()
                Rows.Remove(row)
            Next
        End Sub

        ''' <summary>Drops the filter expression and shows the rows a filter had hidden.</summary>
        Public Sub ClearAllFilters(ByVal clearColumnFilters As Boolean, ByVal clearFilterExpr As Boolean)
            ' The clearColumnFilters argument is ignored in this stub, since it keeps no column
            ' filters. In DotNetBar's SuperGrid, passing True also clears each column's filter.
            If clearFilterExpr Then FilterExpr = Nothing
            For Each row As GridRow In Rows
                row.Visible = True
            Next
        End Sub
    End Class

    Public Class GridColumnCollection
        Inherits Collection(Of GridColumn)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As GridColumn
            Get
                Return Me.FirstOrDefault(Function(c) c.Name = name)
            End Get
        End Property

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As GridColumn)
            MyBase.InsertItem(index, item)
            For i As Integer = 0 To Count - 1
                Me(i).ColumnIndex = i
            Next
        End Sub
    End Class

    Public Class GridRowCollection
        Inherits Collection(Of GridRow)
        Private ReadOnly panel As GridPanel

        Public Sub New(ByVal panel As GridPanel)
            Me.panel = panel
        End Sub

        ''' <summary>A row added to the grid gets a cell for each of its columns.</summary>
        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As GridRow)
            Do While item.Cells.Count < panel.Columns.Count
                item.Cells.Add(New GridCell(Nothing))
            Loop
            item.Owner = Me
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class GridColumn
        Public Property Name As String
        Public Property ColumnIndex As Integer
        Public Property EditControl As Object = New GridTextBoxXEditControl

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class GridRow
        Friend Owner As GridRowCollection
        Public ReadOnly Property Cells As New List(Of GridCell)
        Public ReadOnly Property CellStyles As New Style.VisualStyles
        Public Property RowDirty As Boolean
        Public Property IsDeleted As Boolean
        Public Property IsSelected As Boolean
        Public Property Visible As Boolean = True

        Public Sub New(ByVal ParamArray values() As Object)
            For Each v As Object In values
                Cells.Add(New GridCell(v))
            Next
        End Sub

        Public ReadOnly Property RowIndex As Integer
            Get
                If Owner Is Nothing Then Return -1
                Return Owner.IndexOf(Me)
            End Get
        End Property
    End Class

    Public Class GridCell
        Public Property Value As Object
        Public Property Tag As Object
        Public Property EditControl As Object
        Public ReadOnly Property CellStyles As New Style.VisualStyles

        Public Sub New(ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

    Public Class GridTextBoxXEditControl
        Inherits System.Windows.Forms.TextBox
    End Class

    Public Class GridFilter
        Public Property ShowPanelFilterExpr As Boolean
        Public Property Visible As Boolean
    End Class

    Public Class GridGroupByRow
        Public Property Tag As Object
        Public Property Text As String
        Public Property Visible As Boolean
        Public Property UseColumnHeaderColors As Boolean
        Public Property WatermarkText As String
        Public Property GroupBoxEffects As GroupBoxEffects
    End Class
End Namespace

Namespace DevComponents.DotNetBar.SuperGrid.Style
    Public Enum Tbool
        NotSet
        [True]
    End Enum

    Public Enum Alignment
        NotSet
    End Enum

    Public Enum BackFillType
        None
    End Enum

    Public Class BorderColor
        Public Property Color As Color
        Public Sub New(ByVal color As Color)
            Me.Color = color
        End Sub
    End Class

    Public Class Thickness
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Right As Integer
        Public Property Bottom As Integer
        Public Sub New(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer)
            Me.Left = left : Me.Top = top : Me.Right = right : Me.Bottom = bottom
        End Sub
    End Class

    Public Class Background
        Public Property Color1 As Color
        Public Property Color2 As Color
        Public Property BackFillType As BackFillType
    End Class

    ''' <summary>One style for cells, rows, row headers, column headers and the panel.</summary>
    Public Class VisualStyle
        Public ReadOnly Property Background As New Background
        Public Property TextColor As Color
        Public Property BorderColor As BorderColor
        Public Property BorderThickness As Thickness
        Public Property AllowWrap As Tbool
        Public Property Alignment As Alignment
        Public Property TextAlignment As Alignment
        Private headerStyle As VisualStyle

        Public ReadOnly Property RowHeaderStyle As VisualStyle
            Get
                If headerStyle Is Nothing Then headerStyle = New VisualStyle
                Return headerStyle
            End Get
        End Property
    End Class

    Public Class VisualStyles
        Public ReadOnly Property [Default] As New VisualStyle
        Public ReadOnly Property Selected As New VisualStyle
    End Class

    Public Class DefaultVisualStyles
        Public ReadOnly Property CellStyles As New VisualStyles
        Public ReadOnly Property AlternateRowCellStyles As New VisualStyles
        Public ReadOnly Property RowStyles As New VisualStyles
        Public ReadOnly Property ColumnHeaderStyles As New VisualStyles
        Public ReadOnly Property GridPanelStyle As New VisualStyle
    End Class
End Namespace
