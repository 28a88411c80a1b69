' Stand-in for the DevComponents DotNetBar SuperGrid that 009's FrmEdit uses: a grid of rows and cells painted on a
' Windows Forms control. A cell's editor is made from its EditorType and EditorParams; its value goes to the cell before
' EndEdit is raised. A check-box cell toggles its value on a click before CellClick is raised.

Namespace SuperGrid.Style

    Public Enum Alignment
        MiddleLeft
        MiddleCenter
        MiddleRight
    End Enum

    Public Class CellVisualStyle
        Public Property Alignment As Alignment
    End Class

    Public Class CellVisualStyles
        Public ReadOnly Property [Default] As New CellVisualStyle
    End Class

End Namespace

Namespace SuperGrid

    Public Enum ColumnSortMode
        None
        [Single]
    End Enum

    Public Enum ColumnAutoSizeMode
        None
        Fill
    End Enum

    Public Enum SelectionGranularity
        Row
        Cell
    End Enum

    Public Class FilterExprColors
        Public Property SysFunction As Color
    End Class

    Public Class GridColumn
        Public Property Name As String
        Public Property Width As Integer = 100
        Public Property AllowEdit As Boolean = True
        ''' <summary>
        ''' Only kept: this grid never sorts rows, while SuperGrid with Single sorts them when the
        ''' column header is clicked.
        ''' </summary>
        Public Property ColumnSortMode As ColumnSortMode
        Public Property AutoSizeMode As ColumnAutoSizeMode
        Public ReadOnly Property CellStyles As New Style.CellVisualStyles

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class GridCell
        Private mValue As Object
        Public Property EditorType As Type
        Public Property EditorParams As Object()
        Public Property GridRow As GridRow

        Public Sub New(value As Object)
            mValue = value
        End Sub

        Public Property Value As Object
            Get
                Return mValue
            End Get
            Set(value As Object)
                mValue = value
                If GridRow IsNot Nothing AndAlso GridRow.Grid IsNot Nothing Then GridRow.Grid.Invalidate()
            End Set
        End Property

        Public ReadOnly Property ColumnIndex As Integer
            Get
                Return GridRow.Cells.IndexOf(Me)
            End Get
        End Property

        ''' <summary>
        ''' selectAll is ignored: the editor opens with the cell's text unselected, whereas
        ''' SuperGrid selects the editor's whole text when it is true.
        ''' </summary>
        Public Sub BeginEdit(selectAll As Boolean)
            GridRow.Grid.BeginCellEdit(Me)
        End Sub
    End Class

    Public Class GridCellCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridCell)
        Private ReadOnly mRow As GridRow

        Friend Sub New(row As GridRow)
            mRow = row
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As GridCell)
            item.GridRow = mRow
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class GridRow
        Public Property Tag As Object
        Friend Grid As SuperGridControl
        Public ReadOnly Property Cells As GridCellCollection

        Public Sub New()
            Cells = New GridCellCollection(Me)
        End Sub
    End Class

    Public Class GridRowCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridRow)
        Private ReadOnly mGrid As SuperGridControl

        Friend Sub New(grid As SuperGridControl)
            mGrid = grid
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As GridRow)
            item.Grid = mGrid
            MyBase.InsertItem(index, item)
            mGrid.Invalidate()
        End Sub
    End Class

    Public Class GridPanel
        Public ReadOnly Property Columns As New List(Of GridColumn)
        Public ReadOnly Property Rows As GridRowCollection
        Public Property ShowEditingImage As Boolean
        ''' <summary>
        ''' ShowRowHeaders, ShowRowGridIndex, ShowEditingImage and SelectionGranularity are only
        ''' kept; this grid draws no row headers, row numbers or editing image and has no selection,
        ''' unlike SuperGrid.
        ''' </summary>
        Public Property ShowRowHeaders As Boolean
        Public Property ShowRowGridIndex As Boolean
        Public Property SelectionGranularity As SelectionGranularity

        Friend Sub New(grid As SuperGridControl)
            Rows = New GridRowCollection(grid)
        End Sub
    End Class

    Public Class GridEditEventArgs
        Inherits EventArgs
        Public ReadOnly Property GridCell As GridCell
        Public ReadOnly Property EditControl As Control

        Public Sub New(cell As GridCell, editControl As Control)
            Me.GridCell = cell
            Me.EditControl = editControl
        End Sub
    End Class

    Public Class GridCellClickEventArgs
        Inherits EventArgs
        Public ReadOnly Property GridCell As GridCell

        Public Sub New(cell As GridCell)
            Me.GridCell = cell
        End Sub
    End Class

    Public Class GridTextBoxXEditControl
        Inherits TextBox
    End Class

    Public Class GridComboBoxExEditControl
        Inherits ComboBox
    End Class

    Public Class GridCheckBoxXEditControl
        Inherits CheckBox
    End Class

    Public Class SuperGridControl
        Inherits Control

        ''' <summary>
        ''' Every row, the header row included, is a fixed 22 pixels high, so a click at Y 50 maps
        ''' to row 50 \ 22 - 1 = 1. There is no scroll bar, so rows below the control's height
        ''' cannot be reached, unlike SuperGrid, which scrolls.
        ''' </summary>
        Private Const RowHeight As Integer = 22
        Private mEditCell As GridCell
        Private mEditor As Control

        Public ReadOnly Property PrimaryGrid As GridPanel
        Public ReadOnly Property FilterExprColors As New FilterExprColors

        Public Event BeginEdit(sender As Object, e As GridEditEventArgs)
        Public Event EndEdit(sender As Object, e As GridEditEventArgs)
        Public Event CellClick(sender As Object, e As GridCellClickEventArgs)

        Public Sub New()
            PrimaryGrid = New GridPanel(Me)
            DoubleBuffered = True
            BackColor = SystemColors.Window
        End Sub

        Public Sub BeginUpdate()
            SuspendLayout()
        End Sub

        Public Sub EndUpdate()
            ResumeLayout()
            Invalidate()
        End Sub

        ''' <summary>Left and width of each column; a Fill column takes the room the others leave.</summary>
        Private Function ColumnBounds(i As Integer) As Rectangle
            Dim cols = PrimaryGrid.Columns
            Dim fixedWidth = 0
            For Each c In cols
                If c.AutoSizeMode <> ColumnAutoSizeMode.Fill Then fixedWidth += c.Width
            Next
            Dim x = 0
            For j = 0 To i
                Dim w = cols(j).Width
                If cols(j).AutoSizeMode = ColumnAutoSizeMode.Fill Then w = Math.Max(w, ClientSize.Width - fixedWidth)
                If j = i Then Return New Rectangle(x, 0, w, RowHeight)
                x += w
            Next
            Return Rectangle.Empty
        End Function

        Private Function CellBounds(cell As GridCell) As Rectangle
            Dim r = ColumnBounds(cell.ColumnIndex)
            r.Y = (PrimaryGrid.Rows.IndexOf(cell.GridRow) + 1) * RowHeight
            Return r
        End Function

        Private Shared Function IsCheckCell(cell As GridCell) As Boolean
            Return cell.EditorType IsNot Nothing AndAlso GetType(GridCheckBoxXEditControl).IsAssignableFrom(cell.EditorType)
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            For i = 0 To PrimaryGrid.Columns.Count - 1
                Dim r = ColumnBounds(i)
                g.FillRectangle(SystemBrushes.Control, r)
                g.DrawRectangle(SystemPens.ControlDark, r)
                TextRenderer.DrawText(g, PrimaryGrid.Columns(i).Name, Font, r, ForeColor)
            Next
            For Each row In PrimaryGrid.Rows
                For Each cell In row.Cells
                    If cell.ColumnIndex >= PrimaryGrid.Columns.Count Then Continue For
                    Dim r = CellBounds(cell)
                    g.DrawRectangle(SystemPens.ControlLight, r)
                    If IsCheckCell(cell) Then
                        ControlPaint.DrawCheckBox(g, r.X + (r.Width - 13) \ 2, r.Y + 4, 13, 13, If(CBool(cell.Value), ButtonState.Checked, ButtonState.Normal))
                    Else
                        TextRenderer.DrawText(g, Convert.ToString(cell.Value), Font, r, If(Enabled, ForeColor, SystemColors.GrayText))
                    End If
                Next
            Next
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Dim iRow = e.Y \ RowHeight - 1
            If iRow < 0 OrElse iRow >= PrimaryGrid.Rows.Count Then Return
            For Each cell In PrimaryGrid.Rows(iRow).Cells
                If cell.ColumnIndex < PrimaryGrid.Columns.Count AndAlso CellBounds(cell).Contains(e.Location) Then
                    CommitEdit()
                    If IsCheckCell(cell) AndAlso PrimaryGrid.Columns(cell.ColumnIndex).AllowEdit Then cell.Value = Not CBool(cell.Value)
                    RaiseEvent CellClick(Me, New GridCellClickEventArgs(cell))
                    Return
                End If
            Next
        End Sub

        ''' <summary>Opens the cell's editor over it: made from EditorType (a text box when none) and EditorParams.</summary>
        Friend Sub BeginCellEdit(cell As GridCell)
            CommitEdit()
            If Not PrimaryGrid.Columns(cell.ColumnIndex).AllowEdit Then Return
            Dim ed As Control = CType(Activator.CreateInstance(If(cell.EditorType, GetType(GridTextBoxXEditControl)), cell.EditorParams), Control)
            Dim combo = TryCast(ed, ComboBox)
            If combo IsNot Nothing Then
                combo.SelectedIndex = combo.Items.IndexOf(Convert.ToString(cell.Value))
                AddHandler combo.SelectionChangeCommitted, Sub() CommitEdit()
            ElseIf TypeOf ed Is CheckBox Then
                CType(ed, CheckBox).Checked = CBool(cell.Value)
            Else
                ed.Text = Convert.ToString(cell.Value)
            End If
            mEditCell = cell
            mEditor = ed
            RaiseEvent BeginEdit(Me, New GridEditEventArgs(cell, ed))
            ed.Bounds = CellBounds(cell)
            AddHandler ed.KeyDown, Sub(s, k)
                                       If k.KeyCode = Keys.Enter Then CommitEdit()
                                   End Sub
            AddHandler ed.Leave, Sub() CommitEdit()
            Controls.Add(ed)
            ed.Focus()
        End Sub

        ''' <summary>Puts the open editor's value into its cell, raises EndEdit and closes the editor.</summary>
        Private Sub CommitEdit()
            Dim ed = mEditor, cell = mEditCell
            If ed Is Nothing Then Return
            mEditor = Nothing
            mEditCell = Nothing
            If TypeOf ed Is CheckBox Then
                cell.Value = CType(ed, CheckBox).Checked
            ElseIf TypeOf ed Is ComboBox Then
                cell.Value = Convert.ToString(CType(ed, ComboBox).SelectedItem)
            Else
                cell.Value = ed.Text
            End If
            RaiseEvent EndEdit(Me, New GridEditEventArgs(cell, ed))
            Controls.Remove(ed)
            ed.Dispose()
            Invalidate()
        End Sub
    End Class

End Namespace
