Namespace Toolbox

''' <summary>
''' Spreadsheet behaviour for a DataGridView: zebra rows, a filter row (row 0), row numbers, a context
''' menu with copy, paste, undo, redo and show/hide columns, and an undo list of cell edits.
''' </summary>
Public Class datagridSpreadsheet

    ''' <summary>
    ''' The wrapped grid. The constructor attaches every handler the class needs, and Dispose
    ''' removes them.
    ''' </summary>
    Public ReadOnly Property DataGridView As System.Windows.Forms.DataGridView
    ''' <summary>
    ''' With True, Copy only remembers the current cell, and Paste hands it to cell_copy_to_cell for
    ''' each target instead of using the clipboard.
    ''' </summary>
    Public CopyWithCustomMethod As Boolean
    Public cellstyleZebraWhite As DataGridViewCellStyle
    Public cellstyleLocked As DataGridViewCellStyle
    Public cellstyleFilter As DataGridViewCellStyle
    Public cmenu As ContextMenuStrip
    ''' <summary>
    ''' Row 0 while filtering is on, else Nothing. Zebra colouring, row numbers, SelectedRows,
    ''' Paste, undo recording and FilterStatus all skip it.
    ''' </summary>
    Public filterrow As DataGridViewRow

    ''' <summary>
    ''' Raised at the end of both SetFilter and RunFilter, even when no row changed visibility.
    ''' </summary>
    Public Event Filtered As EventHandler
    ''' <summary>
    ''' Handlers get each column mapped to its header text before the dialog opens. A removed entry
    ''' is neither listed nor changed, and a changed value alters only the text shown.
    ''' </summary>
    Public Event ValidateShowHideColumns(columns As Dictionary(Of DataGridViewColumn, String))

    Private Shared ReadOnly HighlightColor As Color = Color.Yellow
    Private cellstyleZebraGrey As DataGridViewCellStyle
    Private m_zebra As Boolean
    Private m_rowNumbers As Boolean
    ' Style each highlighted cell had before, put back when the highlight goes.
    Private m_unhighlighted As New Dictionary(Of DataGridViewCell, DataGridViewCellStyle)
    Private m_copySource As DataGridViewCell
    ''' <summary>
    ''' One TextBox reused for every filter cell. It is added to the grid's controls on the first
    ''' filter click.
    ''' </summary>
    Private WithEvents m_filterBox As New TextBox With {.Visible = False}
    Private m_filterCell As DataGridViewCell

    Private Class UndoItem
        Public Cell As DataGridViewCell, OldValue As Object, NewValue As Object
    End Class
    ''' <summary>
    ''' Each entry is one undo step, a list of cell changes; the last entry is undone first.
    ''' </summary>
    Private m_undo As New List(Of List(Of UndoItem))
    Private m_redo As New List(Of List(Of UndoItem))
    ''' <summary>
    ''' Not Nothing only between StartGroupActions and EndGroupActions; while set, new changes join
    ''' it instead of making their own step.
    ''' </summary>
    Private m_group As List(Of UndoItem)
    Private m_recording As Boolean
    ''' <summary>
    ''' True while UndoRedo writes values, so those writes neither become new steps nor clear the
    ''' redo list.
    ''' </summary>
    Private m_replaying As Boolean
    ' Last value seen of each cell, so that a change can be recorded with its old value.
    Private m_known As New Dictionary(Of DataGridViewCell, Object)
    ' Cells edited since StartUndoList, with their value before the first edit.
    Private m_edited As New Dictionary(Of DataGridViewCell, Object)

    Public Sub New(dgv As DataGridView)
        DataGridView = dgv
        cellstyleZebraWhite = New DataGridViewCellStyle With {.BackColor = Color.White, .ForeColor = Color.Black}
        cellstyleZebraGrey = New DataGridViewCellStyle With {.BackColor = Color.WhiteSmoke, .ForeColor = Color.Black}
        cellstyleLocked = New DataGridViewCellStyle With {.BackColor = Color.Gainsboro, .ForeColor = Color.DimGray}
        cellstyleFilter = New DataGridViewCellStyle With {.BackColor = Color.LightYellow, .ForeColor = Color.Blue}
        AddHandler DataGridView.CellValueChanged, AddressOf dgv_CellValueChanged
        AddHandler DataGridView.KeyDown, AddressOf dgv_KeyDown
        AddHandler DataGridView.CellClick, AddressOf dgv_CellClick
        AddHandler DataGridView.RowsAdded, AddressOf dgv_RowsAdded
        AddHandler DataGridView.RowsRemoved, AddressOf dgv_RowsRemoved
    End Sub

    Public Overridable Sub Dispose()
        ' Runs first so the record and the cell snapshots are dropped before the handlers go.
        EndUndoList()
        RemoveHandler DataGridView.CellValueChanged, AddressOf dgv_CellValueChanged
        RemoveHandler DataGridView.KeyDown, AddressOf dgv_KeyDown
        RemoveHandler DataGridView.CellClick, AddressOf dgv_CellClick
        RemoveHandler DataGridView.RowsAdded, AddressOf dgv_RowsAdded
        RemoveHandler DataGridView.RowsRemoved, AddressOf dgv_RowsRemoved
        m_filterBox.Dispose()
        If cmenu IsNot Nothing Then
            ' The grid's menu is cleared only when it is still this class's menu, so a menu set by
            ' other code is kept.
            If DataGridView.ContextMenuStrip Is cmenu Then DataGridView.ContextMenuStrip = Nothing
            cmenu.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' The default copies only Value; an override can copy more from the same two cells.
    ''' </summary>
    Protected Overridable Sub cell_copy_to_cell(source As DataGridViewCell, target As DataGridViewCell)
        target.Value = source.Value
    End Sub

    ' ******** zebra and highlight ********

    Public Sub ZebraThis(zebra As Boolean)
        ' Stored so that RunFilter can repaint with the same choice after visibility changes.
        m_zebra = zebra
        Dim n As Integer = 0
        For Each row As DataGridViewRow In DataGridView.Rows
            ' Hidden rows do not advance n, so the stripes stay unbroken. Data rows 1, 2 and 3
            ' with row 2 hidden show row 1 white and row 3 grey.
            If row Is filterrow OrElse Not row.Visible Then Continue For
            ' With zebra off, the row style is set to Nothing, so rows fall back to the grid's
            ' defaults.
            row.DefaultCellStyle = If(Not zebra, Nothing, If(n Mod 2 = 0, cellstyleZebraWhite, cellstyleZebraGrey))
            n += 1
        Next
    End Sub

    ''' <summary>Drops the cell's own style (and highlight), so it shows its row's zebra colour.</summary>
    Public Sub ZebraThis(cell As DataGridViewCell)
        ' Forgetting the saved style means a later HighlightThis(cell, False) sets Style to
        ' Nothing rather than an older style.
        m_unhighlighted.Remove(cell)
        cell.Style = Nothing
    End Sub

    Public Sub HighlightThis(row As DataGridViewRow, highlight As Boolean)
        For Each cell As DataGridViewCell In row.Cells
            HighlightThis(cell, highlight)
        Next
    End Sub

    Public Sub HighlightThis(cell As DataGridViewCell, highlight As Boolean)
        If highlight = (cell.HasStyle AndAlso cell.Style.BackColor = HighlightColor) Then Return
        If highlight Then
            ' Saves the style the cell had, or Nothing, so that unhighlighting puts it back.
            m_unhighlighted(cell) = If(cell.HasStyle, cell.Style, Nothing)
            ' A clone, so that a style object shared with other cells, such as cellstyleFilter,
            ' does not turn yellow.
            Dim style As DataGridViewCellStyle = If(cell.HasStyle, cell.Style.Clone(), New DataGridViewCellStyle)
            style.BackColor = HighlightColor
            cell.Style = style
        Else
            Dim style As DataGridViewCellStyle = Nothing
            ' When nothing was saved, style stays Nothing and the cell drops its own style.
            m_unhighlighted.TryGetValue(cell, style)
            m_unhighlighted.Remove(cell)
            cell.Style = style
        End If
    End Sub

    ' ******** row numbers ********

    Public Sub EnableRowNumbers()
        m_rowNumbers = True
        NumberRows(0)
    End Sub

    Private Sub dgv_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs)
        ' Every row from the first added one down gets a new number, since adding shifts their
        ' indices.
        NumberRows(e.RowIndex)
    End Sub

    Private Sub dgv_RowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs)
        ' A removed row keeps its Index under Mono, so a removed filter row is dropped here.
        If filterrow IsNot Nothing AndAlso filterrow.DataGridView Is Nothing Then filterrow = Nothing
        ' A removed row shifts the rows below it up, so they are renumbered from its old index. An
        ' index past the end makes the loop run zero times.
        NumberRows(e.RowIndex)
    End Sub

    Private Sub NumberRows(first As Integer)
        If Not m_rowNumbers Then Return
        ' Math.Max keeps a negative start index from reaching Rows().
        For i As Integer = Math.Max(first, 0) To DataGridView.Rows.Count - 1
            Dim row As DataGridViewRow = DataGridView.Rows(i)
            ' Numbers are grid indices, so with a filter row at index 0 the first data row shows
            ' "1".
            row.HeaderCell.Value = If(row Is filterrow, Nothing, i.ToString())
        Next
    End Sub

    ' ******** filter row ********

    ''' <summary>With True, row 0 becomes the filter row: each cell holds a Like pattern, "*" for all.</summary>
    Public Sub SetFilter(enable As Boolean)
        If Not enable Then
            If filterrow IsNot Nothing Then DataGridView.Rows.Remove(filterrow)
            filterrow = Nothing
            For Each row As DataGridViewRow In DataGridView.Rows
                row.Visible = True
            Next
        Else
            If filterrow Is Nothing Then
                ' Inserting one row at index 0 shifts every row down by one, and RowsAdded
                ' renumbers them from 0.
                DataGridView.Rows.Insert(0, 1)
                filterrow = DataGridView.Rows(0)
            End If
            For Each cell As DataGridViewCell In filterrow.Cells
                ' Only empty cells get "*", so calling SetFilter(True) again keeps the patterns
                ' already typed.
                If cell.Value Is Nothing Then cell.Value = "*"
                cell.Style = cellstyleFilter
            Next
            ' Read-only for the grid: patterns are typed in m_filterBox, whatever the column.
            filterrow.ReadOnly = True
            ' Frozen keeps the filter row at the top while the grid scrolls.
            filterrow.Frozen = True
            filterrow.HeaderCell.Value = Nothing
        End If
        ' SetFilter(True) does not filter, so rows keep their current visibility until RunFilter
        ' runs.
        RaiseEvent Filtered(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Shows the given rows (all rows when Nothing) that match every pattern of the filter row.</summary>
    Public Sub RunFilter(rows As List(Of DataGridViewRow))
        If filterrow Is Nothing Then Return
        Dim patterns As New Dictionary(Of Integer, String)
        For Each cell As DataGridViewCell In filterrow.Cells
            ' Both pattern and cell text are upper-cased, so matching ignores case: "ab*" matches
            ' "Abc".
            Dim pattern As String = If(cell.Value, "").ToString().ToUpper()
            ' An empty pattern or "*" puts no constraint on its column.
            If pattern <> "" AndAlso pattern <> "*" Then patterns(cell.ColumnIndex) = pattern
        Next
        For Each row As DataGridViewRow In If(rows, DataGridView.Rows.Cast(Of DataGridViewRow)())
            ' A row whose DataGridView is Nothing has been removed from the grid, so it is
            ' skipped.
            If row Is filterrow OrElse row.DataGridView Is Nothing Then Continue For
            ' Uses the VB Like operator: "B?X" matches "BOX", "#" matches one digit, and "[A-C]*"
            ' matches text starting with A, B or C. With no patterns, All is True and every row is
            ' shown.
            row.Visible = patterns.All(Function(p) If(row.Cells(p.Key).Value, "").ToString().ToUpper() Like p.Value)
        Next
        ' Visibility has changed, so the stripes are recomputed.
        ZebraThis(m_zebra)
        RaiseEvent Filtered(Me, EventArgs.Empty)
    End Sub

    Public Function FilterStatus(ByRef numVisible As Integer, ByRef totalRows As Integer) As String
        numVisible = 0
        totalRows = 0
        For Each row As DataGridViewRow In DataGridView.Rows
            If row Is filterrow Then Continue For
            totalRows += 1
            If row.Visible Then numVisible += 1
        Next
        ' Counts leave out the filter row, e.g. "3 of 10 rows shown".
        Return numVisible & " of " & totalRows & " rows shown"
    End Function

    Private Sub dgv_CellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Reacts only to clicks on a data cell of the filter row; a header click has ColumnIndex
        ' -1.
        If filterrow Is Nothing OrElse e.RowIndex <> filterrow.Index OrElse e.ColumnIndex < 0 Then Return
        m_filterCell = filterrow.Cells(e.ColumnIndex)
        If m_filterBox.Parent Is Nothing Then DataGridView.Controls.Add(m_filterBox)
        ' With cutOverflow False, the box covers the whole cell even when the cell is partly
        ' scrolled out.
        m_filterBox.Bounds = DataGridView.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False)
        m_filterBox.Text = If(m_filterCell.Value, "").ToString()
        m_filterBox.Visible = True
        m_filterBox.Focus()
        m_filterBox.SelectAll()
    End Sub

    Private Sub m_filterBox_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles m_filterBox.PreviewKeyDown
        ' Marking Enter and Escape as input keys lets KeyDown below receive them, instead of a
        ' form's accept or cancel button taking them.
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Escape Then e.IsInputKey = True
    End Sub

    Private Sub m_filterBox_KeyDown(sender As Object, e As KeyEventArgs) Handles m_filterBox.KeyDown
        ' Escape restores the old text, so Leave finds no change and does not refilter.
        If e.KeyCode = Keys.Escape Then m_filterBox.Text = If(m_filterCell.Value, "").ToString()
        ' Moving focus to the grid fires Leave, which applies the pattern.
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Escape Then DataGridView.Focus()
    End Sub

    Private Sub m_filterBox_Leave(sender As Object, e As EventArgs) Handles m_filterBox.Leave
        m_filterBox.Visible = False
        ' An emptied box means "no constraint" and is stored as "*".
        Dim pattern As String = If(m_filterBox.Text = "", "*", m_filterBox.Text)
        ' The same pattern does not refilter.
        If pattern = If(m_filterCell.Value, "").ToString() Then Return
        m_filterCell.Value = pattern
        RunFilter(Nothing)
    End Sub

    ' ******** selection ********

    ''' <summary>The distinct data rows of the selected cells in grid order; cols, when given, gets their columns.</summary>
    Public Function SelectedRows(cols As List(Of DataGridViewColumn)) As List(Of DataGridViewRow)
        Dim cells As IEnumerable(Of DataGridViewCell) = DataGridView.SelectedCells.Cast(Of DataGridViewCell)()
        ' cols gets each selected cell's column once, in index order, including the column of a
        ' selected filter cell.
        If cols IsNot Nothing Then cols.AddRange(cells.Select(Function(c) c.OwningColumn).Distinct().OrderBy(Function(c) c.Index))
        ' A row with several selected cells appears once, ordered by grid index.
        Return cells.Select(Function(c) c.OwningRow).Where(Function(r) r IsNot filterrow).Distinct().OrderBy(Function(r) r.Index).ToList()
    End Function

    ' ******** context menu ********

    Public Sub AddContextMenu(add As Boolean)
        If Not add Then
            ' Only detaches the menu; cmenu stays set and is disposed later by Dispose.
            DataGridView.ContextMenuStrip = Nothing
            Return
        End If
        cmenu = New ContextMenuStrip()
        ' Each item gets a Name, so callers can find it by key in cmenu.Items, e.g. "Paste".
        cmenu.Items.Add("Copy", Nothing, Sub(s, e) Copy()).Name = "Copy"
        cmenu.Items.Add("Paste", Nothing, Sub(s, e) Paste()).Name = "Paste"
        cmenu.Items.Add("Undo", Nothing, Sub(s, e) UndoRedo(True)).Name = "Undo"
        cmenu.Items.Add("Redo", Nothing, Sub(s, e) UndoRedo(False)).Name = "Redo"
        cmenu.Items.Add("Show/Hide columns...", Nothing, AddressOf ShowHideColumns).Name = "ShowHideColumns"
        cmenu.Items.Add(New ToolStripSeparator())
        DataGridView.ContextMenuStrip = cmenu
    End Sub

    Private Sub dgv_KeyDown(sender As Object, e As KeyEventArgs)
        ' Only Ctrl combinations are handled; all other keys go to the grid unchanged.
        If Not e.Control Then Return
        Select Case e.KeyCode
            Case Keys.C : Copy()
            Case Keys.V : Paste()
            Case Keys.Z : UndoRedo(True)
            Case Keys.Y : UndoRedo(False)
            Case Else : Return
        End Select
        ' Set only for the four handled keys, so the grid's own Ctrl+C copy does not run as well.
        e.Handled = True
    End Sub

    Private Sub Copy()
        m_copySource = DataGridView.CurrentCell
        If CopyWithCustomMethod Then Return
        ' GetClipboardContent returns Nothing when no cells can be copied, and then the clipboard
        ' is left as it was.
        Dim data As DataObject = DataGridView.GetClipboardContent()
        If data IsNot Nothing Then Clipboard.SetDataObject(data)
    End Sub

    ''' <summary>
    ''' Pastes into every selected editable cell: the copied cell through cell_copy_to_cell with
    ''' CopyWithCustomMethod, else the clipboard text. One undo step.
    ''' </summary>
    Private Sub Paste()
        ' In custom mode, nothing is pasted until a cell has been copied.
        If CopyWithCustomMethod AndAlso m_copySource Is Nothing Then Return
        Dim text As String = If(CopyWithCustomMethod, Nothing, Clipboard.GetText())
        ' Grouping lets a single undo revert the whole paste.
        StartGroupActions()
        For Each cell As DataGridViewCell In DataGridView.SelectedCells
            ' Read-only, hidden and filter-row cells are left as they are.
            If cell.ReadOnly OrElse Not cell.Visible OrElse cell.OwningRow Is filterrow Then Continue For
            If CopyWithCustomMethod Then
                cell_copy_to_cell(m_copySource, cell)
            Else
                cell.Value = text
            End If
        Next
        ' A paste that changed no cell adds no empty step.
        EndGroupActions()
    End Sub

    Private Sub ShowHideColumns(sender As Object, e As EventArgs)
        Dim columns As New Dictionary(Of DataGridViewColumn, String)
        For Each col As DataGridViewColumn In DataGridView.Columns
            columns(col) = col.HeaderText
        Next
        RaiseEvent ValidateShowHideColumns(columns)
        ' Taken after the event, so it reflects what the handlers left in the dictionary.
        Dim items As New List(Of Object)(columns.Keys)
        Dim dlg As New SelectObjectsDialog()
        dlg.Title = "Show/Hide columns"
        ' A column is ticked when it is currently visible. A Dictionary's Values come in the same
        ' order as its Keys, so each header text matches its column.
        dlg.PopulateItems(items, items.Where(Function(c) CType(c, DataGridViewColumn).Visible).ToList(), columns.Values.ToList(), 0.9)
        ' Must be set before MyForm is first read, because reading it builds the list as ListBox
        ' or CheckedListBox.
        dlg.MultiSelect = True
        ' Cancel leaves every column's visibility as it was.
        If dlg.MyForm.ShowDialog(DataGridView.FindForm()) = DialogResult.OK Then
            For Each col As DataGridViewColumn In items
                ' Contains compares column references, so a column is shown exactly when it was
                ' ticked.
                col.Visible = dlg.CheckedItems.Contains(col)
            Next
        End If
    End Sub

    ' ******** undo list ********

    ''' <summary>Starts recording cell edits from now on, with an empty record.</summary>
    Public Sub StartUndoList()
        ' Clears any earlier record, so undo cannot reach edits made before this call.
        EndUndoList()
        For Each row As DataGridViewRow In DataGridView.Rows
            For Each cell As DataGridViewCell In row.Cells
                ' The snapshot is the baseline: the first change to each cell is recorded with
                ' this value as its old value.
                m_known(cell) = cell.Value
            Next
        Next
        m_recording = True
    End Sub

    ''' <summary>Stops recording and drops the record.</summary>
    Public Sub EndUndoList()
        m_recording = False
        m_undo.Clear()
        m_redo.Clear()
        m_known.Clear()
        m_edited.Clear()
        m_group = Nothing
    End Sub

    ''' <summary>The edits until EndGroupActions make one undo step.</summary>
    Public Sub StartGroupActions()
        ' The edits up to EndGroupActions become one step.
        m_group = New List(Of UndoItem)
    End Sub

    Public Sub EndGroupActions()
        ' A group with no changes is dropped, not pushed as an empty step.
        If m_group IsNot Nothing AndAlso m_group.Count > 0 Then m_undo.Add(m_group)
        m_group = Nothing
    End Sub

    Private Sub dgv_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        ' Header cells have index -1 and are ignored.
        If Not m_recording OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim cell As DataGridViewCell = DataGridView.Rows(e.RowIndex).Cells(e.ColumnIndex)
        Dim oldValue As Object = Nothing
        ' A cell of a row added since StartUndoList is recorded from its second value on.
        Dim known As Boolean = m_known.TryGetValue(cell, oldValue)
        ' Updated before the checks below, so the next recorded change has the right old value
        ' even after a replayed or filter-row change.
        m_known(cell) = cell.Value
        ' Writing back an equal value records nothing.
        If m_replaying OrElse Not known OrElse cell.OwningRow Is filterrow OrElse Object.Equals(oldValue, cell.Value) Then Return
        Dim item As New UndoItem With {.Cell = cell, .OldValue = oldValue, .NewValue = cell.Value}
        If m_group IsNot Nothing Then
            m_group.Add(item)
        Else
            ' Outside a group, each change is its own step.
            m_undo.Add(New List(Of UndoItem) From {item})
        End If
        ' A new edit ends the chance to redo.
        m_redo.Clear()
        ' Keeps only the value before the first edit: "A" to "B" to "C" leaves "A" here.
        If Not m_edited.ContainsKey(cell) Then m_edited(cell) = oldValue
    End Sub

    Private Sub UndoRedo(undo As Boolean)
        Dim source As List(Of List(Of UndoItem)) = If(undo, m_undo, m_redo)
        Dim target As List(Of List(Of UndoItem)) = If(undo, m_redo, m_undo)
        If source.Count = 0 Then Return
        Dim items As List(Of UndoItem) = source(source.Count - 1)
        source.RemoveAt(source.Count - 1)
        m_replaying = True
        ' Undo replays a step backwards: a group that changed a cell from A to B and then B to C
        ' is undone as C to B, then B to A.
        For Each item As UndoItem In If(undo, Enumerable.Reverse(items), items)
            ' The write fires CellValueChanged, which updates m_known but records nothing while
            ' m_replaying is True.
            item.Cell.Value = If(undo, item.OldValue, item.NewValue)
        Next
        m_replaying = False
        ' The step moves to the other list, so undo followed by redo restores it.
        target.Add(items)
    End Sub

    ''' <summary>Adds to cells every cell edited since StartUndoList (undone edits included).</summary>
    Public Sub UndoRedo_QueryModifiedCellsOnly(cells As List(Of DataGridViewCell))
        ' Cells whose rows were removed have no DataGridView and are left out.
        cells.AddRange(m_edited.Keys.Where(Function(c) c.DataGridView IsNot Nothing))
    End Sub

    ''' <summary>True when an edited cell holds another value than before its first edit.</summary>
    Public Overridable Function IsModified() As Boolean
        ' Compares against the value before the first edit: "A" to "B" and back to "A" is not a
        ' modification.
        Return m_edited.Any(Function(kv) kv.Key.DataGridView IsNot Nothing AndAlso Not Object.Equals(kv.Key.Value, kv.Value))
    End Function

End Class
End Namespace
