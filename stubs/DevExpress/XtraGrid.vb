' Stands in for DevExpress.XtraGrid (the grid control, its grid view, hit info and row indicator
' drawing), built on the Windows Forms DataGridView: rows are row handles, the row header is the
' row indicator.
Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo

Namespace DevExpress.XtraGrid

    Public Class GridControl
        Inherits DataGridView

        Public Const InvalidRowHandle As Integer = Integer.MinValue

        Public Sub New()
            SelectionMode = DataGridViewSelectionMode.FullRowSelect
            AllowUserToAddRows = False
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid

    Public Delegate Sub RowIndicatorCustomDrawEventHandler(sender As Object, e As RowIndicatorCustomDrawEventArgs)

    Public Class RowIndicatorCustomDrawEventArgs
        Inherits EventArgs

        Public Sub New(rowHandle As Integer, bounds As Rectangle, kind As IndicatorKind)
            Me.RowHandle = rowHandle
            Me.Bounds = bounds
            Info = New IndicatorObjectInfoArgs() With {.Kind = kind}
        End Sub

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Bounds As Rectangle
        Public ReadOnly Property Info As IndicatorObjectInfoArgs
    End Class

    ''' <summary>
    ''' DataGridView has no filter row, column menus or detail views: these settings are taken and
    ''' change nothing.
    ''' </summary>
    Public Class OptionsCustomization
        Public WriteOnly Property AllowFilter As Boolean
            Set(value As Boolean)
            End Set
        End Property

        Public WriteOnly Property AllowSort As Boolean
            Set(value As Boolean)
            End Set
        End Property
    End Class

    Public Class OptionsMenu
        Public WriteOnly Property EnableColumnMenu As Boolean
            Set(value As Boolean)
            End Set
        End Property

        Public WriteOnly Property EnableFooterMenu As Boolean
            Set(value As Boolean)
            End Set
        End Property
    End Class

    Public Class OptionsDetail
        Public WriteOnly Property EnableMasterViewMode As Boolean
            Set(value As Boolean)
            End Set
        End Property
    End Class

    Public Class OptionsSelection
        Private ReadOnly _grid As GridControl

        Friend Sub New(grid As GridControl)
            _grid = grid
        End Sub

        Public WriteOnly Property MultiSelect As Boolean
            Set(value As Boolean)
                _grid.MultiSelect = value
            End Set
        End Property
    End Class

    Public Class OptionsBehavior
        Private ReadOnly _grid As GridControl

        Friend Sub New(grid As GridControl)
            _grid = grid
        End Sub

        ''' <summary>
        ''' This value is stored but never reaches the grid, so setting it to False does not stop
        ''' editing as it does in DevExpress. Only ReadOnly affects the DataGridView.
        ''' </summary>
        Public Property Editable As Boolean = True

        Public Property [ReadOnly] As Boolean
            Get
                Return _grid.ReadOnly
            End Get
            Set(value As Boolean)
                _grid.ReadOnly = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The filter of the view; DataGridView has none, so it stays empty.
    ''' </summary>
    Public Class ViewFilter
        Public ReadOnly Property Count As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Count = 0
            End Get
        End Property
    End Class

    Public Class GridView
        Private ReadOnly _grid As GridControl

        Public Event CustomDrawRowIndicator As RowIndicatorCustomDrawEventHandler
        Public Event MouseUp As MouseEventHandler

        Public Sub New(grid As GridControl)
            _grid = grid
            OptionsSelection = New OptionsSelection(grid)
            OptionsBehavior = New OptionsBehavior(grid)
            AddHandler grid.MouseUp, Sub(sender, e) RaiseEvent MouseUp(Me, e)
            AddHandler grid.CellPainting, AddressOf PaintIndicator
        End Sub

        Public ReadOnly Property GridControl As GridControl
            Get
                Return _grid
            End Get
        End Property

        Public ReadOnly Property OptionsCustomization As New OptionsCustomization()
        Public ReadOnly Property OptionsMenu As New OptionsMenu()
        Public ReadOnly Property OptionsDetail As New OptionsDetail()
        Public ReadOnly Property OptionsSelection As OptionsSelection
        Public ReadOnly Property OptionsBehavior As OptionsBehavior
        Public ReadOnly Property ActiveFilter As New ViewFilter()

        ''' <summary>
        ''' A DataGridView sorts by one column at a time, so this list holds at most one column.
        ''' DevExpress can report several sorted columns.
        ''' </summary>
        Public ReadOnly Property SortedColumns As IList(Of DataGridViewColumn)
            Get
                Dim sorted As New List(Of DataGridViewColumn)()
                If _grid.SortedColumn IsNot Nothing Then
                    sorted.Add(_grid.SortedColumn)
                End If
                Return sorted
            End Get
        End Property

        Public ReadOnly Property GroupCount As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property FindFilterText As String
            Get
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property SelectedRowsCount As Integer
            Get
                Return GetSelectedRows().Length
            End Get
        End Property

        Public Property TopRowIndex As Integer
            Get
                Return Math.Max(_grid.FirstDisplayedScrollingRowIndex, 0)
            End Get
            Set(value As Integer)
                If value >= 0 AndAlso value < _grid.RowCount Then
                    _grid.FirstDisplayedScrollingRowIndex = value
                End If
            End Set
        End Property

        Public WriteOnly Property FocusedRowHandle As Integer
            Set(value As Integer)
                If value >= 0 AndAlso value < _grid.RowCount AndAlso _grid.ColumnCount > 0 Then
                    _grid.CurrentCell = _grid.Rows(value).Cells(Math.Max(_grid.FirstDisplayedScrollingColumnIndex, 0))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Handles of the selected rows (rows with a selected cell count too), in ascending order.
        ''' </summary>
        Public Function GetSelectedRows() As Integer()
            Dim rows As New SortedSet(Of Integer)()
            For Each row As DataGridViewRow In _grid.SelectedRows
                rows.Add(row.Index)
            Next
            For Each cell As DataGridViewCell In _grid.SelectedCells
                rows.Add(cell.RowIndex)
            Next
            Return rows.ToArray()
        End Function

        ''' <summary>
        ''' The object bound to the row, or Nothing for a handle with no row.
        ''' </summary>
        Public Function GetRow(rowHandle As Integer) As Object
            If rowHandle < 0 OrElse rowHandle >= _grid.RowCount Then
                Return Nothing
            End If
            Return _grid.Rows(rowHandle).DataBoundItem
        End Function

        Public Sub SelectRow(rowHandle As Integer)
            If rowHandle >= 0 AndAlso rowHandle < _grid.RowCount Then
                _grid.Rows(rowHandle).Selected = True
            End If
        End Sub

        Public Sub UnselectRow(rowHandle As Integer)
            If rowHandle >= 0 AndAlso rowHandle < _grid.RowCount Then
                _grid.Rows(rowHandle).Selected = False
            End If
        End Sub

        Public Sub ClearSelection()
            _grid.ClearSelection()
        End Sub

        ''' <summary>
        ''' Re-reads the data source, so changes made to the list show.
        ''' </summary>
        Public Sub RefreshData()
            If _grid.DataSource IsNot Nothing Then
                Dim manager = TryCast(_grid.BindingContext(_grid.DataSource), CurrencyManager)
                If manager IsNot Nothing Then
                    manager.Refresh()
                End If
            End If
            _grid.Invalidate()
        End Sub

        Public Sub InvalidateRowIndicator(rowHandle As Integer)
            If rowHandle >= 0 AndAlso rowHandle < _grid.RowCount Then
                _grid.InvalidateCell(-1, rowHandle)
            End If
        End Sub

        Public Function CalcHitInfo(pt As Point) As GridHitInfo
            Dim hit = _grid.HitTest(pt.X, pt.Y)
            Return New GridHitInfo(If(hit.RowIndex >= 0, hit.RowIndex, GridControl.InvalidRowHandle), pt)
        End Function

        ''' <summary>
        ''' Row headers and the top-left header cell are the row indicator: handlers may set the
        ''' text drawn there.
        ''' </summary>
        Private Sub PaintIndicator(sender As Object, e As DataGridViewCellPaintingEventArgs)
            If e.ColumnIndex <> -1 Then
                Return
            End If
            Dim args As New RowIndicatorCustomDrawEventArgs(e.RowIndex, e.CellBounds, If(e.RowIndex < 0, IndicatorKind.Header, IndicatorKind.Row))
            RaiseEvent CustomDrawRowIndicator(Me, args)
            ' DisplayText is the only way a handler can change the indicator here, because these
            ' arguments carry no Handled flag or Appearance, unlike DevExpress's. A handler that
            ' leaves DisplayText as Nothing gets the DataGridView's own header drawing.
            If args.Info.DisplayText Is Nothing Then
                Return
            End If
            e.Paint(e.CellBounds, DataGridViewPaintParts.All And Not DataGridViewPaintParts.ContentForeground)
            TextRenderer.DrawText(e.Graphics, args.Info.DisplayText, e.CellStyle.Font, e.CellBounds, e.CellStyle.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            e.Handled = True
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid.ViewInfo

    Public Class GridHitInfo
        Public Sub New(rowHandle As Integer, hitPoint As Point)
            Me.RowHandle = rowHandle
            Me.HitPoint = hitPoint
        End Sub

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property HitPoint As Point
    End Class

End Namespace
