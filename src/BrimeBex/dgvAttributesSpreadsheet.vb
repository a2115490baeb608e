' Shows block-reference attribute data from AutoCAD drawings in a spreadsheet-style grid and
' writes edits back to the drawings. Load asks DwgData.LoadDrawing for each path and then builds
' columns from every loaded drawing's tags. Only after the columns exist does LoadAttDataRows add
' one row per reference of each matched block definition, with an AttData in the Tag of each
' attribute cell. Apply and IsModified copy the grid back into the shared
' DwgData.DwgDataCollection, keyed by drawing path, before acting. Row 0 is the filter row, and
' the first three columns are fixed. Column widths and the cancel flag are shared across
' instances.
Imports Toolbox

Imports acApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports acDb = Autodesk.AutoCAD.DatabaseServices
Imports acGeo = Autodesk.AutoCAD.Geometry
Imports Microsoft.VisualBasic.Strings

Namespace BrimeBex

''' <summary>
''' Wraps the base spreadsheet around a supplied DataGridView. The grid always starts with three
''' read-only columns (handle, drawing, layout), and attribute columns are appended after them.
''' Member code skips row 0 as the filter row and treats columns after the fourth as data columns.
''' </summary>
Public Class dgvAttributesSpreadsheet : Inherits datagridSpreadsheet

    ''' <summary>
    ''' Shared switches. Imperial is pushed into every AttData that carries an imperial setting when
    ''' UpdateEditOptions refreshes cells, and the other two set whether position and
    ''' dynamic-property columns are visible whenever ApplySavedColWidths runs UpdateEditOptions.
    ''' </summary>
    Public Shared Imperial As Boolean
    Public Shared EditPositions As Boolean
    Public Shared EditDynProps As Boolean
    ''' <summary>
    ''' Backing field for ATTSYNC. Writing it directly skips the reload that the property setter
    ''' performs.
    ''' </summary>
    Public mATTSYNC As Boolean
    Public searchMLeader As Boolean

    ''' <summary>
    ''' Optional UI parts supplied by the host; every use checks for Nothing first.
    ''' </summary>
    Public progBar As ProgressBar
    Public cmdCancel As Button
    ''' <summary>
    ''' Set from outside; UpdateSumStatus writes the filter status text here only when it is
    ''' assigned.
    ''' </summary>
    Public lbFilterStatus As Label

    ''' <summary>
    ''' Created in New and added before any other column, so they sit at indexes 0 to 2; Clear
    ''' relies on this when it removes columns from index 3 on.
    ''' </summary>
    Private HandleColumn As DataGridViewTextBoxColumn
    Private DrawingColumn As DataGridViewTextBoxColumn
    Private Layout As DataGridViewTextBoxColumn
    Public style_cellhasformatorfield As DataGridViewCellStyle
    Public style_dynamicProperty As DataGridViewCellStyle
    ''' <summary>
    ''' Columns hidden by FilterNAColumns only because they have no value under the current filter.
    ''' They are shown again before each new pass, and CurrentColWidths does not save them as hidden
    ''' by the user.
    ''' </summary>
    Private m_lstHideColumns As List(Of DataGridViewColumn)
    ''' <summary>
    ''' Set by ImportData when at least one reference was imported and reset when the grid is
    ''' emptied; while True, IsModified_Primary reports a change.
    ''' </summary>
    Private m_GeometryChangedOnDwgS As Boolean

    ' ********************************
    ' ******** EVENTS ****************
    ' ********************************
    'event to send a log message
    Public Event Log As Logging
    Public Event LogSumOnDrawing As LogSumOnDwg

    'event to send a canceled message
    Public Shared Property Canceled As Boolean
        Get
            ' Every 21st read of the getter pumps the message loop, so a click on Cancel can be
            ' handled while a long loop polls this property; the counter then restarts at 0.
            scount += 1
            If scount > 20 Then
                scount = 0
                Application.DoEvents()
            End If
            Return bCancel
        End Get
        Set(value As Boolean)
            bCancel = value
        End Set
    End Property
    ''' <summary>
    ''' Set by the Cancel button and reset to False at the start of Load and Apply. Loops in this
    ''' class read the field directly, and ProgressPlus1 supplies the DoEvents call that lets the
    ''' click arrive.
    ''' </summary>
    Private Shared bCancel As Boolean
    Private Shared scount As Integer

    Private Sub OnLog(ByVal logtext As String, ByVal bold As Boolean)
    End Sub
    Private Sub OnLogSumOnDrawing(dwgpath As String, msg As String)
    End Sub
    'subs that raise the logging events to the outside program
    Private Sub RaiseLogEvent(ByVal logtext As String, ByVal critical As Boolean)
        ' Forwards the shared DwgData log events through this instance's own events, so the UI
        ' subscribes to one object.
        RaiseEvent Log(logtext, critical)
    End Sub
    Private Sub RaiseLogSumFileEvent(dwgpath As String, msg As String)
        RaiseEvent LogSumOnDrawing(dwgpath, msg)
    End Sub


    Protected Overrides Sub Finalize()
        MyBase.Finalize()
    End Sub
    ''' <summary>
    ''' The shared DwgData events hold delegates to this instance until they are removed, so the
    ''' handlers are detached here. Widths are saved while the columns still exist.
    ''' </summary>
    Public Overrides Sub Dispose()
        'Remove my static event handlers from the underlying DwgData class
        RemoveHandler DwgData.Log, AddressOf RaiseLogEvent
        RemoveHandler DwgData.LogSumOnDrawing, AddressOf RaiseLogSumFileEvent

        CurrentColWidths()

        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Last wildcard text passed to Load, kept in its original case; Reload does nothing while it
    ''' is blank.
    ''' </summary>
    Dim mWildCards As String = ResourceStrings.Blank()
    Public Sub New(ByVal dgv As DataGridView, prog As ProgressBar, Optional ByVal cancel As Button = Nothing)

        MyBase.New(dgv)

        ' Without activation, the constructor stops after base construction, so no handlers,
        ' columns or context menu are set up.
        If Not _activated Then Return

        CopyWithCustomMethod = True

        AddHandler Log, AddressOf Me.OnLog
        AddHandler LogSumOnDrawing, AddressOf Me.OnLogSumOnDrawing

        'assign the shared events to this instance of the class..so that UI can use it to log messages.
        AddHandler DwgData.Log, AddressOf RaiseLogEvent
        AddHandler DwgData.LogSumOnDrawing, AddressOf RaiseLogSumFileEvent

        DataGridView.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        ZebraThis(True)

        ' After each base filter run, columns left empty under the filter are hidden, widths are
        ' saved and the status label is refreshed.
        AddHandler Filtered, AddressOf FilteredInherits

        'Create the style for attributes with formats or have fields..
        style_cellhasformatorfield = cellstyleZebraWhite.Clone
        style_cellhasformatorfield.ForeColor = Color.Red
        style_dynamicProperty = cellstyleZebraWhite.Clone
        style_dynamicProperty.BackColor = Color.AliceBlue
        style_dynamicProperty.ForeColor = Color.Black

        EnableRowNumbers()

        'assign all the variables for cancel and prog
        progBar = prog
        cmdCancel = cancel
        If cmdCancel IsNot Nothing Then AddHandler cmdCancel.Click, AddressOf cmdCancel_click

        HandleColumn = New DataGridViewTextBoxColumn()
        DrawingColumn = New DataGridViewTextBoxColumn()
        Layout = New DataGridViewTextBoxColumn()

        'Add the columns to our datagridview..
        DataGridView.AllowUserToAddRows = False
        DataGridView.AllowUserToDeleteRows = False
        AddHandler DataGridView.ColumnWidthChanged, AddressOf dgvColumns_ColumnsWidthChanged
        DataGridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        ' Adding the three fixed columns first fixes their indexes at 0, 1 and 2, which Clear,
        ' ApplySavedColWidths and the row loaders depend on.
        DataGridView.Columns.AddRange(New DataGridViewColumn() {HandleColumn, DrawingColumn, Layout})
        DataGridView.RowHeadersVisible = True
        DataGridView.RowHeadersWidth = 20
        DataGridView.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
        AddHandler DataGridView.CellBeginEdit, AddressOf dgv_CellBeginEdit
        AddHandler DataGridView.CellEndEdit, AddressOf dgv_CellEndEdit

        AddHandler ValidateShowHideColumns, AddressOf dgvValidateShowHideColumnsEvent

        'label all the columns

        HandleColumn.Name = ResourceStrings.HandleColumnName()
        HandleColumn.ReadOnly = True
        HandleColumn.Visible = False
        HandleColumn.HeaderText = ResourceStrings.HandleColumnHeader()

        DrawingColumn.Name = ResourceStrings.DrawingColumnName()
        DrawingColumn.ReadOnly = True
        DrawingColumn.HeaderText = ResourceStrings.DrawingColumnHeader()

        Layout.Name = ResourceStrings.LayoutColumnName()
        Layout.ReadOnly = True
        Layout.HeaderText = ResourceStrings.LayoutColumnHeader()

        ' At construction only the three fixed columns exist, so only their saved entries can
        ' match. Because appending is False, edit-option visibility is applied too.
        ApplySavedColWidths(False)

        'Create my context menu for my gridview
        AddContextMenu(True)
        ' The menu stays disabled until UpdateSumStatus finds visible rows after a load.
        cmenu.Enabled = False
        Dim menuItem As ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        menuItem.Name = ResourceStrings.HideColumnsMenuName()
        menuItem.Size = New System.Drawing.Size(132, 22)
        menuItem.Text = ResourceStrings.HideColumnsMenuText()
        cmenu.Items.Add(menuItem)
        AddHandler menuItem.Click, AddressOf HideSelectedColumns

        menuItem = New System.Windows.Forms.ToolStripMenuItem
        menuItem.Name = ResourceStrings.HideRowsMenuName()
        menuItem.Size = New System.Drawing.Size(132, 22)
        menuItem.Text = ResourceStrings.HideRowsMenuText()
        cmenu.Items.Add(menuItem)
        AddHandler menuItem.Click, AddressOf HideSelectedRows

        Dim separator As New ToolStripSeparator
        cmenu.Items.AddRange(New ToolStripItem() {separator})

        menuItem = New System.Windows.Forms.ToolStripMenuItem
        menuItem.Name = ResourceStrings.RestoreOriginalsMenuName()
        menuItem.Size = New System.Drawing.Size(132, 22)
        menuItem.Text = ResourceStrings.RestoreOriginalsMenuText()
        cmenu.Items.Add(menuItem)
        AddHandler menuItem.Click, AddressOf RestoreOriginalValuesInSelection

    End Sub

    Private Sub FilteredInherits(sender As Object, e As EventArgs)
        FilterNAColumns()

        CurrentColWidths()
        UpdateSumStatus()

    End Sub

    ''' <summary>
    ''' Receives the column-to-header map for a show/hide chooser and edits it in place. The fixed
    ''' columns, the effective-name column and columns with no value in the visible rows are
    ''' removed, and each remaining header is cut at its first line break so that a prompt on the
    ''' second line is dropped. For example, a header made of a tag, a new line and a prompt becomes
    ''' just the tag. A header whose line break is at position 0 is left whole.
    ''' </summary>
    Private Sub dgvValidateShowHideColumnsEvent(columns As Dictionary(Of System.Windows.Forms.DataGridViewColumn, String))
        Dim colsToRemove As New List(Of System.Windows.Forms.DataGridViewColumn)
        Dim filteredColumnIDs As List(Of DataGridViewColumn) = Me.FilteredColumns(True)

        For Each key In columns.Keys
            If key Is Me.HandleColumn OrElse
                key Is Me.DrawingColumn OrElse
                key Is Me.Layout OrElse key.Name = ResourceStrings.EffectiveNameColumn() Then
                colsToRemove.Add(key)
            End If
        Next
        For Each col In colsToRemove
            columns.Remove(col)
        Next

        For Each col In filteredColumnIDs
            columns.Remove(col)
        Next

        Dim i As Integer, text As String
        For i = 0 To columns.Count - 1
            ' Only values change inside this loop, not keys, so ElementAt(i) keeps walking the
            ' same key order.
            Dim col As DataGridViewColumn = columns.Keys.ElementAt(i)
            text = columns.Item(col)
            Dim sep_idx As Integer = text.IndexOf(Environment.NewLine)
            If sep_idx > 0 Then
                text = text.Substring(0, sep_idx)
                columns.Item(col) = text
            End If

        Next

    End Sub

    ''' <summary>
    ''' First shows again every column hidden on the previous pass, then hides each visible column
    ''' that has no value in the visible rows. Columns the user had already hidden are skipped, so
    ''' they stay hidden and are not recorded as filter-hidden. The handle column is forced hidden
    ''' on every pass.
    ''' </summary>
    Public Sub FilterNAColumns()
        If m_lstHideColumns IsNot Nothing Then m_lstHideColumns.ForEach(Sub(c) c.Visible = True)
        Dim filteredColumnIDs As List(Of DataGridViewColumn) = Me.FilteredColumns(True)
        m_lstHideColumns = New List(Of DataGridViewColumn)
        ' The list is replaced before this early return, so when nothing is empty the list is
        ' empty and every earlier filter-hidden column stays visible.
        If filteredColumnIDs Is Nothing OrElse filteredColumnIDs.Count = 0 Then Return

        For Each col As DataGridViewColumn In Me.DataGridView.Columns
            If col Is HandleColumn Then
                col.Visible = False
                Continue For
            ElseIf Not col.Visible Then
                Continue For
            End If

            col.Visible = Not filteredColumnIDs.Contains(col)
            If Not col.Visible Then m_lstHideColumns.Add(col)
        Next

    End Sub

    ''' <summary>
    ''' Returns every column after the first four in which no data row holds a value other than
    ''' NoMatchValue or Nothing. Row 0 is the filter row and is always skipped. With visibleRowsOnly
    ''' True, only visible rows are checked, so a column can count as empty under the current
    ''' filter.
    ''' </summary>
    Private Function FilteredColumns(Optional visibleRowsOnly As Boolean = False) As List(Of DataGridViewColumn)

        Dim filteredColumnIDs As New List(Of DataGridViewColumn)

        Dim colcntr As Integer = 0
        For Each col As DataGridViewColumn In Me.DataGridView.Columns
            colcntr += 1
            If colcntr > 4 Then
                Dim cell As DataGridViewCell = Nothing
                Dim foundvalue As Boolean = False

                For Each row As DataGridViewRow In Me.DataGridView.Rows
                    ' Row 0 is always skipped. The first non-empty cell ends the scan, so a column
                    ' is reported only after every qualifying row has been checked. A grid that
                    ' holds only the filter row reports every data column.
                    If row.Index > 0 AndAlso (Not visibleRowsOnly Or row.Visible) Then
                        cell = row.Cells(col.Index)
                        If cell.Value IsNot Nothing AndAlso
                        cell.Value.ToString <> ResourceStrings.NoMatchValue() Then
                            foundvalue = True
                            Exit For
                        End If
                    End If
                Next

                If Not foundvalue Then
                    filteredColumnIDs.Add(col)
                End If
            End If

        Next
        Return filteredColumnIDs
    End Function

    ''' <summary>
    ''' Only raises the flag; the running loops stop at their next check.
    ''' </summary>
    Private Sub cmdCancel_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        bCancel = True
    End Sub

    ''' <summary>
    ''' Removes each drawing's rows and returns the index from RemoveIndividual for the last path in
    ''' the list, or -1. When no drawing is left, the grid is emptied and every attribute column is
    ''' dropped. Otherwise only columns with no value in any row, hidden or not, are removed.
    ''' </summary>
    Public Function Remove(dwgpaths As List(Of String), Optional keepDwgData As Boolean = False) As Integer
        Dim addedat As Integer = 0

        For Each dwgPath In dwgpaths
            addedat = RemoveIndividual(dwgPath, keepDwgData)
        Next

        'rebuild the filters..
        ZebraThis(True)
        If DwgData.DwgDataCollection.Count = 0 Then
            DataGridView.Rows.Clear()
            m_GeometryChangedOnDwgS = False

        End If

        If DwgData.DwgDataCollection.Count = 0 Then
            Me.Clear(False)
        Else
            CleanUpEmptyCols()
        End If

        FilterNAColumns()
        UpdateSumStatus()

        Return addedat
    End Function
    ''' <summary>
    ''' Finds the grid position of the drawing's first row, removes every row the DwgData recorded
    ''' in mRows, and optionally drops the DwgData itself. It returns -1 when the path is not loaded
    ''' or none of its rows are in the grid. Load uses the returned index to put reloaded rows back
    ''' in place. Errors while removing rows are swallowed, and the DwgData is still removed when
    ''' keepDwgData is False.
    ''' </summary>
    Private Function RemoveIndividual(dwgPath As String, Optional keepDwgData As Boolean = False) As Integer

        Dim addedat As Integer = -1
        If Not DwgData.DwgDataCollection.ContainsKey(dwgPath) Then Return -1
        Dim mDwgData As DwgData = DwgData.DwgDataCollection.Item(dwgPath)

        Try
            For Each row As DataGridViewRow In Me.DataGridView.Rows
                If mDwgData.mRows.Contains(row) AndAlso addedat = -1 Then
                    addedat = row.Index
                    Exit For
                End If
            Next
            For Each row As DataGridViewRow In mDwgData.mRows
                Me.DataGridView.Rows.Remove(row)
            Next
            mDwgData.mRows.Clear()
        Catch
        End Try
        If Not keepDwgData Then DwgData.Remove(dwgPath)

        Return addedat
    End Function
    ''' <summary>
    ''' Widths are saved first because the columns that hold them are about to be deleted. Every
    ''' row, including the filter row, is removed, and only the three fixed columns remain. With
    ''' keepDwgData True the loaded drawing data survives.
    ''' </summary>
    Public Sub Clear(Optional keepDwgData As Boolean = False)
        '****have to save column widths before clearing..
        CurrentColWidths()

        EndUndoList()
        Me.DataGridView.Rows.Clear()
        While Me.DataGridView.ColumnCount > 3
            Me.DataGridView.Columns.RemoveAt(3)
        End While
        If Not keepDwgData Then
            DwgData.Clear()
        End If

        UpdateSumStatus()
        m_GeometryChangedOnDwgS = False
    End Sub
    ''' <summary>
    ''' Two modes. With mLeaderSearchOnly, only drawings loaded without multileader search, or
    ''' without the all-multileader option when mLeaderAll is requested, are removed and loaded
    ''' again with the search enabled, appended to the grid. Otherwise every drawing is loaded again
    ''' from scratch into an emptied grid.
    ''' </summary>
    Public Sub Reload(Optional quickScan As Boolean = False, Optional mLeaderSearchOnly As Boolean = False, Optional mLeaderAll As Boolean = False)

        Call EndUndoList()

        If mWildCards = ResourceStrings.Blank() Then Return
        Dim listDwgs As New List(Of String)
        If mLeaderSearchOnly Then
            For Each dwg As DwgData In DwgData.DwgDataCollection.Values
                If Not dwg._searchMleader OrElse (mLeaderAll And Not dwg._mleaderAll) Then
                    listDwgs.Add(dwg.dwgPath)
                End If
            Next
            If listDwgs.Count > 0 Then
                Remove(listDwgs, False)
                Call EndUndoList()
                Load(Me.mWildCards, listDwgs, True, False, quickScan, True, mLeaderAll, False)
            End If
        Else
            ' Paths are copied out first because the collection is emptied next.
            For Each dwgPath As String In DwgData.DwgDataCollection.Keys
                listDwgs.Add(dwgPath)
            Next
            DwgData.DwgDataCollection.Clear()

            Me.Clear(False)

            Load(mWildCards, listDwgs, False, False, quickScan, False, False, False)

        End If
        ' Pairs with the EndUndoList at the top, so the rows produced by the reload are outside
        ' the recorded edits.
        Call StartUndoList()
    End Sub

    Public Function AllMatchedBdefNames() As List(Of String)
        Return DwgData.AllMatchedBdefNames()
    End Function

    ''' <summary>
    ''' Loads the listed drawings and, unless noloadtoSpreadsheet is True, shows them in the grid.
    ''' Drawings already in the grid are taken out first, and their new rows go back at the same
    ''' position. append False empties the grid but keeps cached drawing data. reload True also
    ''' drops the cached DwgData of drawings being loaded again.
    ''' </summary>
    Public Sub Load(wcard As String,
                    listDwgs As List(Of String),
                    Optional append As Boolean = True,
                    Optional noloadtoSpreadsheet As Boolean = False,
                    Optional quickScan As Boolean = True,
                    Optional mLeaderSearch As Boolean = False,
                    Optional mLeaderAll As Boolean = False,
                    Optional reload As Boolean = False)

        Call EndUndoList()

        ' Runs before any row is removed, while every row, hidden or not, is still in the grid.
        Call DwgData.LoadFromSpreadSheet(Me, False)

        If Not append Then Clear(True)
        ' With nothing loaded the call counts as a fresh load, which later lets
        ' ApplySavedColWidths reapply edit-option visibility.
        If DwgData.DwgDataCollection.Count = 0 Then append = False
        mWildCards = wcard
        ' Searching uses the upper-cased text, while mWildCards keeps the caller's casing for
        ' Reload.
        wcard = wcard.ToUpper
        If wcard = ResourceStrings.Blank() Then Return

        ' Empty entries are dropped, so two separators in a row or a trailing separator add no
        ' empty pattern.
        Dim wcardSearch() As String = wcard.Split(New String() {ResourceStrings.SemiColon()}, StringSplitOptions.RemoveEmptyEntries)

        If Me.progBar IsNot Nothing Then
            progBar.Show()
            ' The loading loop advances the bar twice per drawing, so 4 drawings reach 8 of 12
            ' before LoadAttDataRows sets its own maximum.
            progBar.Maximum = listDwgs.Count * 3
            progBar.Value = 0
        End If

        If cmdCancel IsNot Nothing Then
            cmdCancel.Show()
        End If

        'get drawings that already exist in the datagridview..

        Dim addedat_a As New List(Of Integer)
        Dim addedat As Integer

        ' Builds a list parallel to listDwgs holding each drawing's former row index, or -1 for
        ' drawings not yet loaded. When reload is False, an existing DwgData stays in the
        ' collection while its rows are removed.
        For Each dwgPath In listDwgs
            addedat = -1
            If DwgData.Contains(dwgPath) Then
                addedat = RemoveIndividual(dwgPath, Not reload)
            End If

            addedat_a.Add(addedat)

        Next

        ' Reset only after the removal pass, so the Cancel button affects just the loading that
        ' follows.
        bCancel = False

        MessageBoxX.Lock(False)
        MessageBoxX.Title = AcadAttributeCommons.MessageBoxTitle

        addedat = -1
        For Each dwgPath In listDwgs

            addedat += 1
            Dim addAt As Integer = addedat_a(addedat)
            If bCancel Then Exit For

            Dim mAttDataForDwg As DwgData = Nothing

            Dim blocksFound As Integer = 0
            Try
                RaiseEvent Log(ResourceStrings.Blank(), False)
                RaiseEvent Log(ResourceStrings.LogSeparator(), False)
                RaiseEvent Log(dwgPath, False)
                RaiseEvent Log(ResourceStrings.Blank(), False)
                ProgressPlus1()

                ' Failures to open do not throw here. They come back through errorOpen, and the
                ' message then distinguishes a file that exists but was unloaded from one that was
                ' not found.
                mAttDataForDwg = DwgData.LoadDrawing(dwgPath, wcardSearch, quickScan, mLeaderSearch, mLeaderAll, Nothing, Nothing)

                If mAttDataForDwg.errorOpen Then
                    Dim msg As String = ResourceStrings.ErrorOpeningDwg() & dwgPath & Environment.NewLine & ResourceStrings.ExceptionError() & mAttDataForDwg.errorOpenMsg
                    If IO.File.Exists(dwgPath) Then

                        msg &= Environment.NewLine & ResourceStrings.DwgUnloaded()
                        RaiseEvent LogSumOnDrawing(dwgPath, ResourceStrings.DwgUnloadedSummary())
                    Else
                        msg &= Environment.NewLine & ResourceStrings.DwgNotFound()
                        RaiseEvent LogSumOnDrawing(dwgPath, ResourceStrings.DwgNotFoundSummary())
                    End If

                    RaiseEvent Log(msg, True)
                    MessageBoxX.Show(msg, False, False, False)

                Else

                    ' The plural text is used for every count other than one, zero included.
                    blocksFound = mAttDataForDwg.BrefCount(ATTSYNC)
                    If blocksFound <> 1 Then
                        RaiseEvent LogSumOnDrawing(dwgPath, blocksFound.ToString & ResourceStrings.LoadedBrefs())

                    ElseIf blocksFound = 1 Then
                        RaiseEvent LogSumOnDrawing(dwgPath, blocksFound.ToString & ResourceStrings.LoadedBref())

                    Else
                        RaiseEvent LogSumOnDrawing(dwgPath, ResourceStrings.LoadedNoBrefs())
                    End If

                End If

            Catch ex As Exception
                Dim msg As String = ResourceStrings.ErrorLoadingDwg() & dwgPath & Environment.NewLine & ResourceStrings.ExceptionError() & ex.Message
                RaiseEvent Log(msg, True)
                MessageBoxX.Show(msg, False, False, False)
            Finally
                ProgressPlus1()
            End Try
        Next

        Toolbox.MessageBoxX.Release(ResourceStrings.MessagesReleased())
        ' With noloadtoSpreadsheet True the drawing data is loaded but the grid is left alone;
        ' ImportData relies on this before it fills rows itself.
        If Not noloadtoSpreadsheet Then
            'POPULATE COLUMN RANGE AND DATAGRIDVIEW
            '1 EACH COLUMN HAS A PARAMETER, AND 1 EACH ROW HAS A BLOCK INSERT BREF WITH VALUES FILLED IN..

            CurrentColSetupforAtts()

            ' Saved widths are applied after the new columns exist so they can match them by name.
            ' When appending to a grid that already has rows, edit-option visibility is not
            ' reapplied.
            ApplySavedColWidths(append)

            'We have to load the ROW with attribute values AFTER (not before!) the columns
            If Not bCancel Then

                'LOAD THE DATAGRID VIEW ROWS AND VALUES..
                Dim rowsadded As List(Of DataGridViewRow) = Nothing

                ' Must follow column setup: LoadAttributeZeroRowValues fills a row by walking the
                ' columns that already exist.
                Try
                    'load dataview with values and add dwgrow to each refdata
                    rowsadded = LoadAttDataRows(listDwgs, Me.progBar, addedat_a)
                Catch ex As Exception
                    RaiseEvent Log(ResourceStrings.ErrorLoadingRows() & ex.Message, True)
                End Try
                If Me.progBar IsNot Nothing Then Me.progBar.Value = Me.progBar.Maximum

                ZebraThis(True)
                ' Creates the filter row on the first load, or when the existing one has been
                ' removed from the grid and reports index -1.
                If filterrow Is Nothing OrElse filterrow.Index = -1 Then SetFilter(True)
                ' Columns empty in every row are removed first, the current filter is then run on
                ' the new rows, and finally columns empty under the filter are hidden.
                CleanUpEmptyCols()

                Call RunFilter(rowsadded)

                Call FilterNAColumns()

            End If

            ' Freezing column 3 keeps it and the three columns to its left in place during
            ' horizontal scrolling.
            Me.DataGridView.Columns(3).Frozen = True
            Call StartUndoList()


            cmenu.Enabled = True
            UpdateSumStatus()

        End If


        If Me.progBar IsNot Nothing Then Me.progBar.Hide()
        If Me.cmdCancel IsNot Nothing Then Me.cmdCancel.Hide()
        If bCancel Then

            RaiseEvent Log(ResourceStrings.Cancelled(), False)
            RaiseEvent Log(ResourceStrings.ReloadFromCad(), False)

        End If
    End Sub
    ''' <summary>
    ''' Refreshes the status text and enables the context menu only when FilterStatus, which
    ''' receives both counters, leaves numVisible above zero.
    ''' </summary>
    Private Sub UpdateSumStatus()
        Dim numVisible As Integer = 0
        Dim totalRows As Integer = 0
        If lbFilterStatus IsNot Nothing Then
            lbFilterStatus.Text = Me.FilterStatus(numVisible, totalRows)
        End If
        cmenu.Enabled = numVisible > 0
    End Sub

    ''' <summary>
    ''' Wrap mode is on, so a width change can change how many lines a cell needs. Bulk width
    ''' changes detach this handler so every row is not resized once per column.
    ''' </summary>
    Private Sub dgvColumns_ColumnsWidthChanged(sender As Object, e As DataGridViewColumnEventArgs)
        Me.DataGridView.AutoResizeRows(DataGridViewAutoSizeRowsMode.AllCells)
    End Sub

    ''' <summary>
    ''' Builds the saved-width string: for each column except the handle column, its name,
    ''' ColumnWidthSeparator, its width and SemiColon. Upper-cased names are also collected. A
    ''' column hidden by the user, rather than by FilterNAColumns, is saved with a negative width.
    ''' For example, a user-hidden column 120 wide is stored as -120, and ApplySavedColWidths later
    ''' hides it again at width 120.
    ''' </summary>
    Public Function CurrentColWidths(ByRef newcolnames As List(Of String)) As String


        newcolnames = New List(Of String)

        Dim currentcolwidth As String = ResourceStrings.Blank()
        For Each col As DataGridViewColumn In Me.DataGridView.Columns
            If col Is HandleColumn Then Continue For
            Dim colwidth As Integer = col.Width
            If Not col.Visible AndAlso m_lstHideColumns IsNot Nothing AndAlso Not m_lstHideColumns.Contains(col) Then
                colwidth = -colwidth
            End If
            Try
                currentcolwidth &= col.Name & ResourceStrings.ColumnWidthSeparator() & colwidth.ToString & ResourceStrings.SemiColon()
                newcolnames.Add(col.Name.ToUpper)
            Catch
                Exit For
            End Try

        Next

        Return currentcolwidth
    End Function

    ''' <summary>
    ''' Stores saveWidths as the new shared width string, followed by any entry from the current
    ''' string whose column name saveWidths lacks. Nothing happens for a null or empty input.
    ''' </summary>
    Public Shared Sub LoadSavedColWidths(ByVal saveWidths As String)
        If String.IsNullOrEmpty(saveWidths) Then Return
        Dim splitWidths() = columnWidths.Split(New String() {ResourceStrings.SemiColon()}, StringSplitOptions.None)
        GetNewSavedColNames(saveWidths, splitWidths, Nothing)
        columnWidths = saveWidths
    End Sub
    ''' <summary>
    ''' Appends to result each entry of columnWidths whose name is not already listed. A name is the
    ''' trimmed text before ColonSeparator when that separator is past position 0, otherwise the
    ''' whole entry, and names are compared upper-cased. For example, if result has entries for A
    ''' and B and columnWidths has entries for a, C and an empty tail, only C's entry and a
    ''' SemiColon are appended. Entries are joined directly, so result should already end with
    ''' SemiColon.
    ''' </summary>
    Private Shared Sub GetNewSavedColNames(ByRef result As String, ByVal columnWidths() As String, Optional newnames As List(Of String) = Nothing)
        If newnames Is Nothing Then
            newnames = New List(Of String)
            Dim splitheader = result.Split(New String() {ResourceStrings.SemiColon()}, StringSplitOptions.None)
            For Each colwidth In splitheader
                Dim colname As String
                Dim pos As Integer = colwidth.IndexOf(ResourceStrings.ColonSeparator())
                If pos > 0 Then
                    colname = colwidth.Substring(0, pos).Trim
                Else
                    colname = colwidth
                End If
                If Not String.IsNullOrEmpty(colname) Then
                    colname = colname.ToUpper
                    newnames.Add(colname)
                End If
            Next
        End If

        If columnWidths IsNot Nothing Then
            For Each colwidth In columnWidths
                Dim colname As String
                Dim pos As Integer = colwidth.IndexOf(ResourceStrings.ColonSeparator())
                If pos > 0 Then
                    colname = colwidth.Substring(0, pos).Trim
                Else
                    colname = colwidth
                End If
                If Not String.IsNullOrEmpty(colname) Then
                    colname = colname.ToUpper
                    If Not newnames.Contains(colname) Then
                        result &= colwidth & ResourceStrings.SemiColon()
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Replaces the shared width string with the current grid's widths, followed by saved entries
    ''' for columns the grid does not hold now, so those widths are reused if the columns return.
    ''' </summary>
    Private Sub CurrentColWidths()

        Dim newcolnames As New List(Of String)
        Dim currentcolwidth As String = CurrentColWidths(newcolnames)

        If columnWidths Is Nothing Then
            columnWidths = currentcolwidth
            Return
        End If

        Dim splitWidths() = columnWidths.Split(New String() {ResourceStrings.SemiColon()}, StringSplitOptions.None)
        GetNewSavedColNames(currentcolwidth, splitWidths, newcolnames)
        columnWidths = currentcolwidth

    End Sub

    ''' <summary>
    ''' Applies each saved entry to the grid. A named entry sets that column's width to the absolute
    ''' value and hides it when the stored value is not positive. An entry without a separator is a
    ''' plain width applied by position when positive. The loop stops before the last element
    ''' because the string ends with SemiColon, which leaves an empty final piece. The first entry
    ''' that fails to parse, or whose value does not fit Int16, stops all later entries.
    ''' </summary>
    Private Sub ApplySavedColWidths(Optional appending As Boolean = False)
        RemoveHandler Me.DataGridView.ColumnWidthChanged, AddressOf dgvColumns_ColumnsWidthChanged
        Try
            Dim splitWidths() As String = columnWidths.Split(New String() {ResourceStrings.SemiColon()}, StringSplitOptions.None)
            For i As Integer = 0 To splitWidths.Length - 2
                Try
                    Dim width As Integer
                    Dim colwidth As String = splitWidths(i)
                    Dim pos As Integer = colwidth.IndexOf(ResourceStrings.ColonSeparator())
                    If pos >= 0 Then
                        Dim colname As String = colwidth.Substring(0, pos).Trim
                        width = Convert.ToInt16(colwidth.Substring(pos + 1).Trim)
                        Dim col As DataGridViewColumn = Me.DataGridView.Columns(colname)
                        If col IsNot Nothing Then
                            ' Column names the grid does not hold come back as Nothing and are
                            ' skipped.
                            If col.Name.StartsWith(ResourceStrings.WildcardAll()) Then col.Visible = True
                            col.Width = Math.Abs(width)
                            col.Visible = width > 0
                        End If
                    Else
                        width = Convert.ToInt16(splitWidths(i))
                        If width > 0 Then Me.DataGridView.Columns(i).Width = width
                    End If
                Catch
                    Exit For
                End Try
            Next
        Catch
        End Try
        ' Edit-option visibility is reapplied on fresh loads, or when at most the filter row
        ' exists, so an append does not override visibility already set.
        If Not appending OrElse Me.DataGridView.Rows.Count <= 1 Then
            UpdateEditOptions(EditPositions, EditDynProps, True)
        End If
        AddHandler Me.DataGridView.ColumnWidthChanged, AddressOf dgvColumns_ColumnsWidthChanged
    End Sub

    ''' <summary>
    ''' DoEvents lets the UI repaint and a Cancel click reach cmdCancel_click. Raising Value past
    ''' Maximum throws, and that exception is swallowed here.
    ''' </summary>
    Private Sub ProgressPlus1()
        If progBar IsNot Nothing Then
            Try
                progBar.Value += 1
                Application.DoEvents()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Collects tags and prompts from every loaded drawing, reading synced attribute lists when
    ''' ATTSYNC is on, and adds only the columns that do not exist yet.
    ''' </summary>
    Private Sub CurrentColSetupforAtts()
        RemoveHandler Me.DataGridView.ColumnWidthChanged, AddressOf dgvColumns_ColumnsWidthChanged
        Dim tags As List(Of String) = Nothing
        Dim prompts As List(Of String) = Nothing
        DwgData.GetColumnNames(tags, prompts, ATTSYNC)
        Call AddNewColumns(tags, prompts)
        AddHandler Me.DataGridView.ColumnWidthChanged, AddressOf dgvColumns_ColumnsWidthChanged

    End Sub

    ''' <summary>
    ''' Column kinds are told apart by name prefix. Names of three characters or fewer are never
    ''' classed as constants, positions or dynamic properties.
    ''' </summary>
    Public Shared Function ColIsConst(ByVal colName As String) As Boolean
        Return colName.StartsWith(ResourceStrings.WildcardAll()) AndAlso colName.Length > 3
    End Function

    Public Shared Function ColIsPosition(ByVal colName As String) As Boolean
        Return colName.StartsWith(ResourceStrings.PositionPrefix()) AndAlso colName.Length > 3
    End Function

    Public Shared Function ColIsDynProp(ByVal colName As String) As Boolean
        Return colName.StartsWith(ResourceStrings.DynPropPrefix()) AndAlso colName.Length > 3
    End Function

    ''' <summary>
    ''' AddNewColumns strips the first two characters of names that match here to form the header.
    ''' </summary>
    Public Shared Function ColIsDynPropOrPosition(ByVal colName As String) As Boolean
        Return colName.StartsWith(ResourceStrings.PosDynPropPrefix()) AndAlso colName.Length > 2
    End Function

    ''' <summary>
    ''' prompts runs parallel to tags. colindex advances for columns that already exist
    ''' too, so the two lists stay aligned.
    ''' </summary>
    Private Sub AddNewColumns(ByVal tags As List(Of String), ByVal prompts As List(Of String))
        Dim colindex As Integer = 0
        Dim col As DataGridViewColumn
        For Each tag As String In tags
            Dim header As String = tag
            ' Existing columns are left as they are, including their header, style and width.
            If Not DataGridView.Columns.Contains(tag) Then
                Dim newcolindex As Integer = DataGridView.Columns.Add(tag, header)
                col = DataGridView.Columns(newcolindex)

                ' For position and dynamic-property columns, the header drops the first two
                ' characters and shows the prompt, when present, on a second line.
                If ColIsDynPropOrPosition(tag) Then
                    header = header.Substring(2)
                    col.HeaderText = header


                    col.DefaultCellStyle = style_dynamicProperty
                    Dim prompt = prompts(colindex)
                    If prompt <> ResourceStrings.Blank() Then col.HeaderText &= Environment.NewLine & prompt

                ElseIf ColIsConst(tag) Then
                    'is const, set to locked and readonly
                    col.ReadOnly = True
                    col.Width = DataGridView.Columns(2).Width
                    col.HeaderText = header.Substring(1)
                    col.DefaultCellStyle = cellstyleLocked
                Else
                    col.ReadOnly = False

                    Dim prompt = prompts(colindex)
                    If prompt <> ResourceStrings.Blank() Then
                        col.HeaderText &= Environment.NewLine & ResourceStrings.LocationPrefix() & prompt
                    End If
                    ' Attribute columns get 1.5 times the width of column 2, truncated: 100 gives
                    ' 150, and 103 gives 154.
                    col.Width = CInt(Fix(DataGridView.Columns(2).Width * 1.5)) 'make the "attribute" columns 1.5 times the width of column 2
                End If

                ' Rows already in the grid get a value in the new column: row 0 gets the match-all
                ' filter value, and every other row gets the no-match placeholder, locked.
                ' FilteredColumns treats that placeholder as empty.
                For Each row As DataGridViewRow In Me.DataGridView.Rows
                    If row.Index = 0 Then
                        row.Cells(col.Index).Value = ResourceStrings.WildcardAll()
                        row.Cells(col.Index).ReadOnly = True
                        row.Cells(col.Index).Style = cellstyleFilter
                    Else
                        row.Cells(col.Index).Value = ResourceStrings.NoMatchValue()
                        row.Cells(col.Index).ReadOnly = True
                        row.Cells(col.Index).Style = cellstyleLocked
                        row.Cells(col.Index).ToolTipText = ResourceStrings.NoValueTooltip()
                    End If
                Next
            End If

            colindex += 1

        Next

    End Sub

    ''' <summary>
    ''' For each drawing this resets its mRows, then adds a row for every reference of every matched
    ''' block definition. addedat runs parallel to dwgs, and a missing entry counts as -1, meaning
    ''' append. A non-negative index inserts the drawing's rows one after another from that
    ''' position. A reference that produces no row does not advance the index. After a cancel, each
    ''' remaining drawing still gets an empty mRows list and a progress step, but no rows.
    ''' </summary>
    Private Function LoadAttDataRows(dwgs As List(Of String), Optional ByVal proBar As ProgressBar = Nothing, Optional ByVal addedat As List(Of Integer) = Nothing) As List(Of DataGridViewRow)
        'Populate row values in datagridview

        Dim rowsadded As New List(Of DataGridViewRow)
        Dim dwgID As Integer = -1
        If proBar IsNot Nothing Then proBar.Maximum = dwgs.Count

        For Each dwgpath As String In dwgs
            dwgID += 1
            Dim addAt As Integer = -1
            If addedat IsNot Nothing Then
                Try
                    addAt = addedat(dwgID)
                Catch
                End Try

            End If

            If Not DwgData.DwgDataCollection.ContainsKey(dwgpath) Then Continue For
            Dim dd As DwgData = DwgData.DwgDataCollection.Item(dwgpath)
            ' Reset before the errorOpen check, so a drawing that failed to open ends with an
            ' empty row list.
            dd.mRows = New List(Of DataGridViewRow)

            Me.ProgressPlus1()

            If dd.errorOpen Then Continue For

            For Each bd As BdefData In dd.BdefDataCollection.Values
                If bd.matched Then
                    If bCancel Then Exit For

                    For Each br As BrefData In bd.BrefDatas
                        Dim dwgRow As DataGridViewRow = LoadAttributeZeroRowValues(br, addAt)
                        If dwgRow IsNot Nothing Then
                            If Not rowsadded.Contains(dwgRow) Then rowsadded.Add(dwgRow)
                            If addAt >= 0 Then
                                Try
                                    addAt += 1
                                Catch
                                End Try
                            End If
                        End If
                    Next
                End If
            Next
        Next
        Return rowsadded
    End Function
    ''' <summary>
    ''' The Drawing cell shows the file name without extension, while its Tag holds the full path
    ''' set by LoadAttributeZeroRowValues.
    ''' </summary>
    Public Sub GetRowProperties(row As DataGridViewRow, ByRef DwgName As String, ByRef DwgPath As String)
        DwgName = row.Cells(DrawingColumn.Index).Value.ToString
        DwgPath = row.Cells(DrawingColumn.Index).Tag.ToString
    End Sub

    ''' <summary>
    ''' Returns Nothing for a reference with no attributes in the chosen list, either synced or raw
    ''' depending on ATTSYNC, so such references get no row. Otherwise it appends or inserts a row,
    ''' records it in the owning drawing's mRows, fills the fixed cells, then gives every data
    ''' column either the matching attribute or the locked placeholder. A reference that is a clone
    ''' shows SemiColon-free text made of the clone prefix and its source's handle, keeps itself in
    ''' the handle cell's Tag, and is highlighted.
    ''' </summary>
    Private Function LoadAttributeZeroRowValues(ByVal br As BrefData, Optional ByVal addAt As Integer = -1) As DataGridViewRow
        'Populate row values in datagridview
        Dim atData As List(Of AttData)
        If ATTSYNC Then
            atData = br.attDatasSynced
        Else
            atData = br.attDatas
        End If
        If atData.Count = 0 Then Return Nothing

        Dim colindex As Integer

        ' Here colindex holds a row index; further down it is reused as a column counter.
        If addAt = -1 Then
            colindex = DataGridView.Rows.Add()
        Else
            colindex = addAt
            DataGridView.Rows.Insert(addAt)
        End If
        Dim dwgRow As DataGridViewRow = Me.DataGridView.Rows(colindex)

        br.parent.parent.mRows.Add(dwgRow)
        Dim dwgpath As String = br.parent.parent.dwgPath

        If br.HasSource() Then
            dwgRow.Cells(HandleColumn.Index).Value = prefix_for_clonedBrefData & br.GetSource().handle.ToString
            dwgRow.Cells(HandleColumn.Index).Tag = br 'Used to determine which rows have cloned brefdata
        Else
            dwgRow.Cells(HandleColumn.Index).Value = br.handle.ToString
        End If

        dwgRow.Cells(DrawingColumn.Index).Value = System.IO.Path.GetFileNameWithoutExtension(dwgpath)
        dwgRow.Cells(DrawingColumn.Index).Tag = dwgpath

        dwgRow.Cells(Layout.Index).Value = br.layout
        ' Only references outside model space get a tooltip naming their layout.
        If Not br.layout.Contains(ResourceStrings.ModelSpace()) Then
            dwgRow.Cells(Layout.Index).ToolTipText = ResourceStrings.LayoutTooltip() & br.layout
        End If

        dwgRow.Cells(HandleColumn.Index).Style = cellstyleLocked
        dwgRow.Cells(DrawingColumn.Index).Style = cellstyleLocked
        dwgRow.Cells(Layout.Index).Style = cellstyleLocked
        colindex = 0
        For Each col As DataGridViewColumn In Me.DataGridView.Columns
            Dim cell As DataGridViewCell = dwgRow.Cells(colindex)
            ' Among the first four columns only the effective-name column is written in this loop;
            ' the three fixed cells were filled above. Multileader references get a display prefix
            ' in front of the name.
            If colindex <= 3 Then
                If col.Name = ResourceStrings.EffectiveNameColumn() Then
                    If br.isLeader Then
                        cell.Value = ResourceStrings.MLeaderDisplayPrefix() & br.EffectiveName
                    Else
                        cell.Value = br.EffectiveName
                    End If
                    cell.Style = cellstyleLocked

                End If
            Else
                Dim ad As AttData = Nothing
                For Each attData_v As AttData In atData
                    ' Column names come from the same tags, so the match is an exact,
                    ' case-sensitive comparison with TagFull.
                    If attData_v.TagFull() = col.Name Then
                        ad = attData_v
                        Exit For
                    End If
                Next
                LoadAttDataCell(ad, cell)
            End If
            colindex += 1
        Next

        FormatRow(dwgRow)

        If br.HasSource() Then HighlightThis(dwgRow, True)
        Return dwgRow


    End Function

    ''' <summary>
    ''' A column with no matching attribute gets the locked no-match placeholder and a tooltip.
    ''' Otherwise the AttData fills the cell, and it is passed the style used for fielded or
    ''' formatted text. Other members read the AttData back from cell.Tag.
    ''' </summary>
    Private Sub LoadAttDataCell(ad As AttData, cell As DataGridViewCell)
        If ad Is Nothing Then
            cell.Value = ResourceStrings.NoMatchValue()
            cell.ReadOnly = True
            cell.Style = cellstyleLocked
            cell.ToolTipText = ResourceStrings.NoValueTooltip()
            Return
        End If
        ad.LoadToCell(cell, style_cellhasformatorfield)
    End Sub

    ''' <summary>
    ''' Sizes the row to its content and caps it at a quarter of the grid height. In an 800-pixel
    ''' grid, a row that needs 350 pixels is set to 200 and made resizable by the user.
    ''' </summary>
    Private Sub FormatRow(dwgRow As DataGridViewRow)
        DataGridView.AutoResizeRow(dwgRow.Index, DataGridViewAutoSizeRowMode.AllCells)
        If dwgRow.Height > DataGridView.Height \ 4 Then
            dwgRow.Resizable = DataGridViewTriState.True
            dwgRow.Height = DataGridView.Height \ 4
        End If

    End Sub
    ''' <summary>
    ''' Widths are saved first so removed columns keep their entries in the shared string. Removal
    ''' counts every data row, hidden ones too.
    ''' </summary>
    Private Sub CleanUpEmptyCols()

        CurrentColWidths()

        Dim filteredColumnIDs As List(Of DataGridViewColumn) = Me.FilteredColumns(False)

        For Each col In filteredColumnIDs
            Me.DataGridView.Columns.Remove(col)
        Next


    End Sub

    ''' <summary>
    ''' Returns the distinct full paths, taken from the Tag of the ColIDs.Path cell, of selected
    ''' rows other than the filter row.
    ''' </summary>
    Public Function SelectedDwgPaths() As List(Of String)
        Dim dwgPaths As New List(Of String)
        Dim rows As List(Of DataGridViewRow) = SelectedRows(Nothing)
        For Each row As DataGridViewRow In rows
            If row.Index > 0 Then
                Dim dwgPath As String = row.Cells(ColIDs.Path).Tag.ToString
                If Not dwgPaths.Contains(dwgPath) Then dwgPaths.Add(dwgPath)
            End If
        Next
        Return dwgPaths
    End Function

    ' **************************************************************************************
    'workhorse function used to apply attribute changes to Acad drawings specified by path
    Public Function Apply(Optional ByVal fixBlocks As Boolean = False) As Boolean
        If Commons1.ThisDatabase() = Nothing Then
            Dim msg As String = ResourceStrings.NoDrawingActive()
            MessageBox.Show(msg, MessageBoxTitle())
            RaiseEvent Log(msg, True)
            RaiseEvent Log(ResourceStrings.ApplyCancelled(), True)
            Return False
        End If

        If Me.DataGridView.Rows.Count = 0 Then Return True
        '***get the current column widths/order and save..

        CurrentColWidths()
        If DwgData.DwgDataCollection.Count = 0 Then Return True

        Dim visibleonly As Boolean = True

        Dim rowHidden As Boolean = False
        For Each row As DataGridViewRow In Me.DataGridView.Rows
            If row.Index > 0 AndAlso Not row.Visible Then
                rowHidden = True
                Exit For
            End If
        Next
        If Not rowHidden Then
            ' Read-only columns are ignored, so hidden fixed or constant columns never trigger the
            ' confirmation.
            For Each col As DataGridViewColumn In Me.DataGridView.Columns
                If Not col.ReadOnly AndAlso Not col.Visible Then
                    rowHidden = True
                    Exit For
                End If
            Next
        End If

        If rowHidden Then
            Dim frmConfirm As New AttributeEditor.ConfirmDialog
            frmConfirm.ShowDialog()
            If frmConfirm.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
                RaiseEvent Log(ResourceStrings.ApplyCancelled(), True)
                Return False
            End If
            visibleonly = frmConfirm.DialogResult = System.Windows.Forms.DialogResult.Yes
        End If
        Call DwgData.LoadFromSpreadSheet(Me, visibleonly)

        Dim failedToLoad As String = ResourceStrings.Blank()

        If progBar IsNot Nothing Then
            progBar.Maximum = DwgData.DwgDataCollection.Count
            progBar.Value = 0
            progBar.Show()

        End If
        If cmdCancel IsNot Nothing Then cmdCancel.Show()

        RaiseEvent Log(ResourceStrings.Blank(), False)
        RaiseEvent Log(ResourceStrings.ApplyStarted(), False)
        RaiseEvent Log(ResourceStrings.Blank(), False)

        bCancel = False
        For Each dd As DwgData In DwgData.DwgDataCollection.Values
            If bCancel Then Exit For

            ' Each drawing adds any failure text to the shared failedToLoad string through the
            ' ByRef argument.
            Call dd.Apply(ATTSYNC, failedToLoad, fixBlocks)
            Me.ProgressPlus1()
        Next

        ' Rows whose reference no longer has a source drop the clone prefix and highlight.
        Me.UnhighlightCloneRows()
        Call StartUndoList()
        If Me.progBar IsNot Nothing Then Me.progBar.Hide()
        If Me.cmdCancel IsNot Nothing Then Me.cmdCancel.Hide()

        If failedToLoad <> ResourceStrings.Blank() Then MessageBox.Show(ResourceStrings.DrawingNotFound() & failedToLoad, MessageBoxTitle())
        If bCancel Then
            RaiseEvent Log(ResourceStrings.Cancelled(), False)
            RaiseEvent Log(ResourceStrings.ReloadFromCad(), False)

        End If

        RaiseEvent Log(ResourceStrings.Blank(), False)
        RaiseEvent Log(ResourceStrings.ApplyEnded(), False)
        RaiseEvent Log(ResourceStrings.Blank(), False)
        Return True
    End Function

    Public ReadOnly Property WildCards As String
        Get
            Return mWildCards
        End Get
    End Property

    ''' <summary>
    ''' By default this lists the distinct texts of the effective-name cells in data rows, as
    ''' displayed, multileader prefix included. With includeunmatched, names come from every block
    ''' definition in drawings that opened, upper-cased, skipping definitions whose reference list
    ''' exists but is empty.
    ''' </summary>
    Public Function BlockNames(Optional includeunmatched As Boolean = False) As List(Of String)
        Dim allBlockNames As New List(Of String)
        If Not includeunmatched Then
            For Each row As DataGridViewRow In Me.DataGridView.Rows
                If row.Index > 0 Then
                    Dim blockname As String = row.Cells(ResourceStrings.EffectiveNameColumn()).Value.ToString()
                    If Not allBlockNames.Contains(blockname) Then allBlockNames.Add(blockname)
                End If
            Next
        Else

            For Each DD As DwgData In DwgData.DwgDataCollection.Values
                If Not DD.errorOpen Then
                    For Each bd As BdefData In DD.BdefDataCollection.Values
                        If bd.BrefDatas Is Nothing OrElse bd.BrefDatas.Count > 0 Then
                            Dim blockname As String = bd.EffectiveName.ToUpper
                            If Not allBlockNames.Contains(blockname) Then allBlockNames.Add(blockname)
                        End If
                    Next
                End If
            Next
        End If
        Return allBlockNames

    End Function

    ''' <summary>
    ''' Linear scan matching handle text and drawing path. A cloned row holds a prefixed handle, so
    ''' it never matches a drawing reference.
    ''' </summary>
    Public Function FindRow(ByVal dwgPath As String, ByVal bref As acDb.BlockReference) As DataGridViewRow
        For Each r As DataGridViewRow In Me.DataGridView.Rows
            If r.Index > 0 Then
                If r.Cells(ResourceStrings.HandleColumnName()).Value.ToString = bref.Handle.ToString AndAlso r.Cells(ColIDs.Path).Tag.ToString = dwgPath Then
                    Return r
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Sub GetBrefOnRow(selectedrow As DataGridViewRow, ByRef dwgPath As String, ByRef Handle As String)
        dwgPath = selectedrow.Cells(ColIDs.Path).Tag.ToString
        Handle = selectedrow.Cells(ResourceStrings.HandleColumnName()).Value.ToString
    End Sub

    ''' <summary>
    ''' Returns the parent of the last cell in the row whose Tag is an AttData, or Nothing when
    ''' there is none. Tags of other types fail the cast, and that failure is swallowed.
    ''' </summary>
    Public Function GetBrefDataOnRow(selectedrow As DataGridViewRow) As BrefData
        Dim result As BrefData = Nothing
        For Each cell As DataGridViewCell In selectedrow.Cells
            Try
                Dim ad As AttData = CType(cell.Tag, AttData)
                If ad IsNot Nothing Then
                    result = ad.parent
                End If
            Catch

            End Try
        Next
        Return result
    End Function

    ''' <summary>
    ''' A grid holding at most the filter row is never modified. Otherwise every row, hidden ones
    ''' included, is copied into DwgData before each drawing is asked whether it changed.
    ''' </summary>
    Public Overrides Function IsModified() As Boolean
        If Me.DataGridView.Rows.Count <= 1 Then Return False
        Call DwgData.LoadFromSpreadSheet(Me, False)
        For Each Dwg As DwgData In DwgData.DwgDataCollection.Values
            If Dwg.IsModified(ATTSYNC) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' An import, or ATTSYNC being on, always counts as a change; otherwise the base class decides.
    ''' </summary>
    Public Function IsModified_Primary() As Boolean
        If m_GeometryChangedOnDwgS OrElse ATTSYNC Then
            Return True
        Else
            Return MyBase.IsModified()
        End If
    End Function

    ''' <summary>
    ''' Drops the cached drawing data but leaves the grid rows, then saves widths.
    ''' </summary>
    Public Sub ClearMemory()

        DwgData.Clear()
        CurrentColWidths()

    End Sub

    ''' <summary>
    ''' Only visible data rows are checked. A row whose reference has no source but whose handle
    ''' cell still carries the clone prefix gets the real handle and loses its highlight.
    ''' </summary>
    Public Sub UnhighlightCloneRows()
        For Each row As DataGridViewRow In Me.DataGridView.Rows
            If row.Visible AndAlso row IsNot filterrow Then
                Dim br As BrefData = GetBrefDataOnRow(row)
                If br IsNot Nothing AndAlso Not br.HasSource() Then
                    Dim cell As DataGridViewCell = row.Cells(HandleColumn.Index)
                    If cell.Value.ToString().StartsWith(prefix_for_clonedBrefData) Then
                        cell.Value = br.handle.ToString()
                        HighlightThis(row, False)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clones are inserted one after another following the last row in the list SelectedRows
    ''' returns. For example, with rows 5 and 7 selected in that order, the clones land at 8 and 9.
    ''' A failed clone does not move the insertion point.
    ''' </summary>
    Public Sub CloneSelectedRows()
        Dim rows As List(Of DataGridViewRow) = SelectedRows(Nothing)
        If rows IsNot Nothing AndAlso rows.Count > 0 Then
            Dim insertAt As Integer = rows(rows.Count - 1).Index + 1
            For Each row As DataGridViewRow In rows
                If CloneRow(row, insertAt) IsNot Nothing Then
                    insertAt += 1
                End If
            Next
            ZebraThis(True)
            UpdateSumStatus()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the row has no AttData-backed cell, or when the cloned reference has no
    ''' attributes to show.
    ''' </summary>
    Private Function CloneRow(row As DataGridViewRow, insertAt As Integer) As DataGridViewRow
        Dim br As BrefData = GetBrefDataOnRow(row)
        If br Is Nothing Then
            RaiseEvent Log(ResourceStrings.NoBrefDataOnRow(), False)
            Return Nothing
        End If
        Dim clonedBr As BrefData = br.CloneRef()
        Return LoadAttributeZeroRowValues(clonedBr, insertAt)
    End Function

    ''' <summary>
    ''' Sets the visibility of position and dynamic-property columns. When NoNeedUpdateCells is
    ''' False, every cell in those columns whose AttData has an imperial setting is switched to the
    ''' shared Imperial value and redrawn. The progress bar is reset and hidden for each column in
    ''' turn.
    ''' </summary>
    Public Sub UpdateEditOptions(PositionVisible As Boolean, DynPropsVisible As Boolean, Optional NoNeedUpdateCells As Boolean = True)
        For Each col As DataGridViewColumn In Me.DataGridView.Columns
            If ColIsPosition(col.Name) Then
                col.Visible = PositionVisible
            ElseIf ColIsDynProp(col.Name) Then
                col.Visible = DynPropsVisible
            End If
            If progBar IsNot Nothing Then
                progBar.Maximum = Me.DataGridView.Rows.Count
                progBar.Value = 0
                progBar.Show()
            End If
            If Not NoNeedUpdateCells AndAlso ColIsDynPropOrPosition(col.Name) Then
                For Each row As DataGridViewRow In Me.DataGridView.Rows
                    ProgressPlus1()
                    If Not row.IsNewRow AndAlso row IsNot filterrow Then
                        Dim cell As DataGridViewCell = row.Cells(col.Index)
                        If cell.Tag IsNot Nothing Then
                            Dim ad As AttData = CType(cell.Tag, AttData)
                            ' Cells whose AttData has no imperial setting keep their current text.
                            Dim imperialValue As Boolean? = ad.Imperial
                            If imperialValue.HasValue Then
                                ad.Imperial = Imperial
                                ad.LoadToCell(cell, style_cellhasformatorfield)
                            End If
                        End If
                    End If
                Next
            End If
            If progBar IsNot Nothing Then
                progBar.Value = progBar.Maximum
                progBar.Hide()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Formats a number using the shared Precision string. A precision containing the invalid
    ''' marker is reset to zero first, and a value of exactly 0 returns the zero text at once.
    ''' Metric, or an unset Imperial, uses an integer format when the precision parses to 0, and
    ''' otherwise a format built from the precision text. Imperial converts the precision to a
    ''' fraction denominator for the architectural length conversion.
    ''' </summary>
    Public Shared Function ValueToString(Value As Double, Optional Imperial As Boolean? = False) As String
        If Precision.Contains(ResourceStrings.PrecisionInvalidMarker()) Then
            Precision = ResourceStrings.ZeroText()
        End If
        If Value = 0 Then
            Return ResourceStrings.ZeroText()
        End If
        Dim format As String
        If Not Imperial.HasValue OrElse Not Imperial.Value Then
            If Double.Parse(Precision) = 0 Then
                Return Value.ToString(ResourceStrings.IntegerFormat())
            End If
            format = Precision.Replace(ResourceStrings.PrecisionMarkerFrom(), ResourceStrings.ZeroText()).Replace(ResourceStrings.ZeroText(), ResourceStrings.FormatDigit())
            format = format.Replace(ResourceStrings.DecimalMarkerFrom(), ResourceStrings.DecimalMarkerTo())
            Return Value.ToString(format)
        End If
        Dim imperialPrecision As Integer = PrecisionToImperialPrecision(Precision)
        Return Toolbox.Commons4.LengthToArchitecture(Value, True, True, imperialPrecision, True, False)
    End Function

    ''' <summary>
    ''' Exact comparisons on the parsed value: 0.1 gives 16, 0.01 gives 128, and anything else,
    ''' 0.001 included, gives 512. Text such as 0.10 parses to 0.1 and also gives 16.
    ''' </summary>
    Public Shared Function PrecisionToImperialPrecision(Prec As String) As Integer
        Dim result As Integer = 512
        Dim precValue As Double = Double.Parse(Prec)
        If precValue = 0.1 Then
            result = 16
        ElseIf precValue = 0.01 Then
            result = 128
        End If
        Return result
    End Function

    ''' <summary>
    ''' Visits every cell, including the filter row and fixed columns. Cells without an AttData are
    ''' skipped inside HighlightModifiedCells.
    ''' </summary>
    Public Sub HighlightModifiedCells_All()
        For Each row As DataGridViewRow In Me.DataGridView.Rows
            For Each cell As DataGridViewCell In row.Cells
                HighlightModifiedCells(cell)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reads the cell back into its AttData, then highlights the cell when that data changed or its
    ''' reference is a clone. Header positions, cells without an AttData and any exception are
    ''' skipped without effect.
    ''' </summary>
    Public Sub HighlightModifiedCells(cell As DataGridViewCell)
        Try
            If cell.RowIndex < 0 OrElse cell.ColumnIndex < 0 Then
                Return
            End If
            Dim ad As AttData = CType(cell.Tag, AttData)
            If ad Is Nothing Then
                Return
            End If
            ad.LoadFromCell(cell)
            HighlightThis(cell, ad.IsModified OrElse ad.parent.HasSource())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only cells that the undo/redo history reports as modified are checked again.
    ''' </summary>
    Public Sub HighlightModifiedCells()
        Dim cells As New List(Of DataGridViewCell)
        Try
            UndoRedo_QueryModifiedCellsOnly(cells)
        Catch
        End Try
        For Each cell As DataGridViewCell In cells
            HighlightModifiedCells(cell)
        Next
    End Sub

    ''' <summary>
    ''' Passing Nothing to SetValue and then reloading the cell makes each selected attribute cell
    ''' show its AttData's value again, after which the highlight is recomputed. Cells without an
    ''' AttData are skipped.
    ''' </summary>
    Public Sub RestoreOriginalValuesInSelection(sender As Object, e As EventArgs)
        StartGroupActions()
        For Each cell As DataGridViewCell In Me.DataGridView.SelectedCells
            Try
                Dim ad As AttData = CType(cell.Tag, AttData)
                If ad IsNot Nothing Then
                    ad.SetValue(Nothing, Nothing)
                    ad.LoadToCell(cell, style_cellhasformatorfield)
                    HighlightModifiedCells(cell)
                End If
            Catch ex As Exception
            End Try
        Next
        EndGroupActions()
    End Sub

    ''' <summary>
    ''' Columns whose names start with the match-all prefix, the constant columns, cannot be hidden;
    ''' each such request is logged instead.
    ''' </summary>
    Public Sub HideSelectedColumns(sender As Object, e As EventArgs)
        Dim rows As List(Of DataGridViewRow)
        Dim cols As New List(Of DataGridViewColumn)
        rows = SelectedRows(cols)
        For Each col As DataGridViewColumn In cols
            If Not col.Name.StartsWith(ResourceStrings.WildcardAll()) Then
                col.Visible = False
            Else
                RaiseEvent Log(ResourceStrings.ConstColumnNotHidable(), True)
            End If
        Next
        UpdateSumStatus()
    End Sub

    Public Sub HideSelectedRows(sender As Object, e As EventArgs)
        Dim rows As List(Of DataGridViewRow)
        Dim cols As New List(Of DataGridViewColumn)
        rows = SelectedRows(cols)
        If rows.Count > 0 Then
            For Each row As DataGridViewRow In rows
                row.Visible = False
            Next
            ZebraThis(True)
            UpdateSumStatus()
        End If
    End Sub

    ''' <summary>
    ''' The first cast is not guarded, so the cell's Tag must be Nothing or an AttData. Each subtype
    ''' cast that fails leaves its output Nothing, so at most one of adDouble and adString is set.
    ''' </summary>
    Friend Sub GetCellAttData(cell As DataGridViewCell, ByRef ad As AttData, ByRef adDouble As AttData_Ex_Double, ByRef adString As AttData_Ex_String)
        ad = CType(cell.Tag, AttData)
        adDouble = Nothing
        adString = Nothing
        Try
            adDouble = CType(ad, AttData_Ex_Double)
        Catch ex As Exception
        End Try
        Try
            adString = CType(ad, AttData_Ex_String)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' After an edit the row is resized to its new content. Typed AttData subclasses also go
    ''' through EndEditSpecial.
    ''' </summary>
    Private Sub dgv_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        Dim cell As DataGridViewCell = Me.DataGridView.Rows(e.RowIndex).Cells(e.ColumnIndex)
        Dim ad As AttData = Nothing
        Dim adDouble As AttData_Ex_Double = Nothing
        Dim adString As AttData_Ex_String = Nothing
        GetCellAttData(cell, ad, adDouble, adString)
        FormatRow(cell.OwningRow)
        If adDouble IsNot Nothing OrElse adString IsNot Nothing Then
            EndEditSpecial(adDouble, adString, e)
        End If
    End Sub

    Private Sub EndEditSpecial(adDouble As AttData_Ex_Double, adString As AttData_Ex_String, e As DataGridViewCellEventArgs)
    End Sub

    ''' <summary>
    ''' Returns True with the stored edit code when the AttData already has one. Otherwise, cell
    ''' text containing fields or formatting becomes that code, gets the special style, and the
    ''' method returns True. Plain text restores the zebra style if the special one was set and
    ''' returns False. special is left untouched when the cell has no AttData.
    ''' </summary>
    Public Function cellIsFieldedOrFormat(cell As DataGridViewCell, ByRef special As String) As Boolean
        Dim ad As AttData = Nothing
        Try
            ad = CType(cell.Tag, AttData)
            If ad Is Nothing Then
                Return False
            End If
        Catch
            Return False
        End Try
        Dim text As String = cell.Value.ToString()
        special = Nothing
        special = ad.editedmtextcode
        If special Is Nothing Then
            If AcadAttributeCommons.TextStringHasFields(text) OrElse AcadAttributeCommons.TextStringHasFormat(text) Then
                special = text
                If ad.editedmtextcode Is Nothing Then
                    ad.editedmtextcode = special
                End If
                cell.Style = style_cellhasformatorfield
                Return True
            End If
            If cell.Style Is style_cellhasformatorfield Then
                ZebraThis(cell)
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Inline editing is replaced by a dialog in two cases. Attributes with a list of allowed
    ''' values open a single-choice picker. Fielded or formatted text opens the text editor, whose
    ''' result has both line-break forms turned into plain breaks and then into MText breaks, so all
    ''' three forms end the same. The context menu is enabled again after either dialog.
    ''' </summary>
    Private Sub dgv_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
        Dim cell As DataGridViewCell = Me.DataGridView.Rows(e.RowIndex).Cells(e.ColumnIndex)
        Dim special As String = Nothing
        Dim ad As AttData = Nothing
        Dim adDouble As AttData_Ex_Double = Nothing
        Dim adString As AttData_Ex_String = Nothing
        GetCellAttData(cell, ad, adDouble, adString)
        If adDouble IsNot Nothing Then
            BeginEditSpecial(adDouble, Nothing, e)
        End If
        If ad.AllowedValues IsNot Nothing AndAlso ad.AllowedValues.Count > 0 Then
            e.Cancel = True
            Dim selectDialog As New Toolbox.SelectObjectsDialog()
            selectDialog.Title = ResourceStrings.AllowedValuesTitle()
            selectDialog.PopulateItems(ad.AllowedValues, Nothing, Nothing, 0.9)
            selectDialog.MultiSelect = False
            selectDialog.SelectItem = ad.Value
            If selectDialog.MyForm.ShowDialog(Me.DataGridView.FindForm()) = DialogResult.OK Then
                cell.Value = selectDialog.SelectItem
            End If
            Me.DataGridView.ContextMenuStrip.Enabled = True
            Return
        End If
        cellIsFieldedOrFormat(cell, special)
        If special IsNot Nothing Then
            e.Cancel = True
            Dim textDialog As New AttributeEditor.AttributeTextDialog()
            If textDialog.ShowEditor(special, ad, Me.DataGridView.FindForm()) = DialogResult.OK Then
                Dim text As String = textDialog.GetText().Replace(ResourceStrings.LineBreakA(), ResourceStrings.LineBreakPlain())
                text = text.Replace(ResourceStrings.LineBreakB(), ResourceStrings.LineBreakPlain())
                text = text.Replace(ResourceStrings.LineBreakPlain(), ResourceStrings.MTextLineBreak())
                SetCellText(text, cell)
                FormatRow(cell.OwningRow)
            End If
            Me.DataGridView.ContextMenuStrip.Enabled = True
        End If
    End Sub

    Private Sub BeginEditSpecial(adDouble As AttData_Ex_Double, adString As AttData_Ex_String, e As DataGridViewCellCancelEventArgs)
    End Sub

    ''' <summary>
    ''' Fielded text keeps the raw code and shows its evaluated value. Text with formatting only
    ''' keeps and shows the raw code. Plain text clears the stored code and goes back to the zebra
    ''' style. Fields are checked first, so text with both counts as fielded.
    ''' </summary>
    Private Sub SetCellText(text As String, cell As DataGridViewCell)
        Dim ad As AttData = CType(cell.Tag, AttData)
        If AcadAttributeCommons.TextStringHasFields(text) Then
            ad.editedmtextcode = text
            cell.Value = ad.Evaluate(text)
            Return
        End If
        If AcadAttributeCommons.TextStringHasFormat(text) Then
            ad.editedmtextcode = text
            cell.Value = text
            Return
        End If
        cell.Value = text
        ad.editedmtextcode = Nothing
        ZebraThis(cell)
    End Sub

    ''' <summary>
    ''' Copies value and edit code from cell to cell. A source with an AttData passes on its stored
    ''' code, and the special style when that code has fields or formatting. Any other source passes
    ''' its value as the code, or Nothing when the value is not a string. The target cell must carry
    ''' an AttData.
    ''' </summary>
    Protected Overrides Sub cell_copy_to_cell(sourcecell As DataGridViewCell, targetcell As DataGridViewCell)
        Dim sourceAd As AttData = Nothing
        Try
            sourceAd = CType(sourcecell.Tag, AttData)
        Catch
        End Try
        Dim targetAd As AttData = CType(targetcell.Tag, AttData)
        targetcell.Value = sourcecell.Value
        If sourceAd IsNot Nothing Then
            targetAd.editedmtextcode = sourceAd.editedmtextcode
            If AcadAttributeCommons.TextStringHasFields(targetAd.editedmtextcode) OrElse AcadAttributeCommons.TextStringHasFormat(targetAd.editedmtextcode) Then
                targetcell.Style = style_cellhasformatorfield
            End If
        Else
            targetAd.editedmtextcode = TryCast(sourcecell.Value, String)
        End If
        ZebraThis(targetcell)
    End Sub

    ''' <summary>
    ''' Reloads the active drawing restricted to the selected block references, with multileader
    ''' search on, and appends its rows to the grid.
    ''' </summary>
    Public Sub LoadSelection(ssBrefs As Autodesk.AutoCAD.EditorInput.SelectionSet)
        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Commons1.ThisDocument()
        Dim dwgPath As String = doc.Name
        RemoveIndividual(dwgPath, False)
        DwgData.LoadDrawing(dwgPath, New String() {ResourceStrings.WildcardAll()}, False, True, False, ssBrefs.GetObjectIds(), Nothing)
        Load(ResourceStrings.WildcardAll(), New List(Of String) From {dwgPath}, True, False, False, True, False, False)
    End Sub

    ''' <summary>
    ''' Each data row lists handle at 0, drawing path at 2 and block name at 4, with attribute
    ''' values from index 5 lining up with headers. Drawings are loaded without filling the grid.
    ''' Each row then needs a loaded drawing, a reference with that handle, and a case-insensitive
    ''' name match. Only references that pass get values and rows.
    ''' </summary>
    Public Sub ImportData(dwgPaths As List(Of String), data As List(Of List(Of String)), headers As List(Of String))
        Clear(True)
        Load(ResourceStrings.WildcardAll(), dwgPaths, False, True, False, True, False, False)
        RaiseEvent Log(ResourceStrings.Blank(), True)
        RaiseEvent Log(ResourceStrings.ImportStarted(), True)
        Dim rowNumber As Integer = 1
        Dim failedRows As New List(Of Integer)
        Dim nameMismatches As New List(Of String)
        Dim missingTags As New List(Of String)
        Dim importedBrefs As New List(Of BrefData)
        For Each rowData As List(Of String) In data
            Dim handle As String = rowData(0)
            Dim blockName As String
            Dim dwgPath As String = rowData(2)
            blockName = rowData(4).ToUpper()
            Dim isLeader As Boolean = False
            Try
                ' Names shorter than ten characters throw in Substring. The exception is
                ' swallowed, and the name is treated as an ordinary block.
                If blockName.Substring(0, 10) = ResourceStrings.MLeaderPrefix() Then
                    isLeader = True
                    blockName = blockName.Substring(10)
                End If
            Catch
            End Try
            Try
                ' A path that is not loaded throws here, and the row is counted as failed by the
                ' Catch below.
                Dim dd As DwgData = DwgData.DwgDataCollection(dwgPath)
                If dd.errorOpen Then
                    failedRows.Add(rowNumber)
                    RaiseEvent Log(ResourceStrings.ImportDwgError() & dwgPath, True)
                ElseIf isLeader AndAlso Not dd._searchMleader Then
                    RaiseEvent Log(ResourceStrings.MLeaderNotSearched(), True)
                Else
                    Dim br As BrefData = dd.GetBrefData(handle)
                    If br Is Nothing Then
                        failedRows.Add(rowNumber)
                        RaiseEvent Log(ResourceStrings.ImportRowPrefix() & (rowNumber + 1).ToString() & ResourceStrings.ImportHandleNotFound() & handle, True)
                    ElseIf br.EffectiveName.ToUpper() <> blockName Then
                        nameMismatches.Add(blockName & ResourceStrings.ImportNameMismatch() & rowNumber.ToString())
                    Else
                        importedBrefs.Add(br)
                        Dim colIndex As Integer = 0
                        For Each value As String In rowData
                            Dim found As Boolean
                            Dim tagName As String = ResourceStrings.Blank()
                            found = False
                            ' Placeholder cells are skipped. A header is cut at its line break and
                            ' upper-cased, and headers that start with the match-all or digit
                            ' marker get the position/dynamic prefix put back so they match
                            ' TagFull.
                            If colIndex > 4 AndAlso value <> ResourceStrings.NoMatchValue() Then
                                tagName = headers(colIndex)
                                If tagName.IndexOf(ResourceStrings.LineBreakB()) >= 0 Then
                                    tagName = tagName.Substring(0, tagName.IndexOf(ResourceStrings.LineBreakB()))
                                End If
                                tagName = tagName.Trim().ToUpper()
                                If tagName.StartsWith(ResourceStrings.WildcardAll()) OrElse tagName.StartsWith(ResourceStrings.FormatDigit()) Then
                                    tagName = ResourceStrings.PosDynPropPrefix() & tagName
                                End If
                                Dim attLists As New List(Of List(Of AttData))
                                attLists.Add(br.attDatas)
                                attLists.Add(br.attDatasSynced)
                                ' The value goes to every matching entry in both the raw and the
                                ' synced attribute lists, so the import holds whichever mode is
                                ' active.
                                For Each attList As List(Of AttData) In attLists
                                    For Each ad As AttData In attList
                                        If ad.TagFull().ToUpper() = tagName Then
                                            found = True
                                            If value Is Nothing Then
                                                ad.SetValue(ResourceStrings.Blank(), Nothing)
                                            Else
                                                ad.SetValue(value, Nothing)
                                            End If
                                        End If
                                    Next
                                Next
                                If Not found AndAlso Not missingTags.Contains(tagName) Then
                                    RaiseEvent Log(ResourceStrings.ImportTagNotFound() & tagName, True)
                                    missingTags.Add(tagName)
                                End If
                            End If
                            colIndex += 1
                        Next
                    End If
                End If
            Catch ex As Exception
                failedRows.Add(rowNumber)
                RaiseEvent Log(ResourceStrings.ImportDwgError() & dwgPath, True)
                RaiseEvent Log(ResourceStrings.ExceptionError() & ex.Message, True)
            End Try
            rowNumber += 1
        Next
        RaiseEvent Log(importedBrefs.Count.ToString() & ResourceStrings.ImportRowsLoaded(), True)
        LoadImportedBrefs(importedBrefs)
        ' Flags the grid as changed whenever at least one reference was imported, even if no value
        ' differed.
        m_GeometryChangedOnDwgS = importedBrefs.Count > 0
        ReportImportErrors(failedRows, nameMismatches, missingTags)
        If m_GeometryChangedOnDwgS Then
            HighlightModifiedCells_All()
        End If
    End Sub

    ''' <summary>
    ''' Columns come only from the imported references, their rows are appended, and the filter row
    ''' is rebuilt, with the same freezing and empty-column hiding as Load.
    ''' </summary>
    Private Sub LoadImportedBrefs(brefs As List(Of BrefData))
        EndUndoList()
        Dim tags As List(Of String) = Nothing
        Dim prompts As List(Of String) = Nothing
        DwgData.GetColumnNames(tags, prompts, brefs)
        AddNewColumns(tags, prompts)
        ApplySavedColWidths(False)
        For Each br As BrefData In brefs
            LoadAttributeZeroRowValues(br, -1)
        Next
        ZebraThis(True)
        SetFilter(True)
        Me.DataGridView.Columns(3).Frozen = True
        FilterNAColumns()
        UpdateSumStatus()
        StartUndoList()
    End Sub

    ''' <summary>
    ''' Adds a section only for each non-empty list, then logs and shows the whole report when
    ''' anything was added. Failed rows are shown one higher than their count, so the first data row
    ''' appears as 2. The return value is always Nothing.
    ''' </summary>
    Private Function ReportImportErrors(failedRows As List(Of Integer), nameMismatches As List(Of String), missingTags As List(Of String)) As String
        Dim report As New System.Text.StringBuilder()
        If failedRows.Count > 0 Then
            report.Append(Environment.NewLine)
            report.Append(ResourceStrings.ImportFailedRowsHeader() & Environment.NewLine)
            report.Append(ResourceStrings.ReportSeparatorLine() & Environment.NewLine)
            For Each rowNumber As Integer In failedRows
                report.Append((rowNumber + 1).ToString() & ResourceStrings.ReportRowSeparator())
            Next
            report.Append(Environment.NewLine)
            report.Append(Environment.NewLine)
        End If
        If nameMismatches.Count > 0 Then
            report.Append(Environment.NewLine)
            report.Append(ResourceStrings.ImportMismatchHeader() & Environment.NewLine)
            report.Append(ResourceStrings.ReportSeparatorLine() & Environment.NewLine)
            For Each mismatch As String In nameMismatches
                report.Append(mismatch)
            Next
            report.Append(Environment.NewLine)
            report.Append(Environment.NewLine)
        End If
        If missingTags.Count > 0 Then
            report.Append(Environment.NewLine)
            report.Append(ResourceStrings.ImportMissingTagsHeader() & Environment.NewLine)
            report.Append(ResourceStrings.ReportSeparatorLine() & Environment.NewLine)
            For Each tagName As String In missingTags
                report.Append(tagName & ResourceStrings.ReportListSeparator())
            Next
        End If
        If report.Length > 0 Then
            RaiseEvent Log(report.ToString(), True)
            MessageBox.Show(report.ToString(), MessageBoxTitle())
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the shared activation flag only on a matching pass value and activates the toolbox as
    ''' well. The constructor skips all setup while the flag is False.
    ''' </summary>
    Public Shared Sub Activate(pass As String)
        If pass = ResourceStrings.ActivationKey() Then
            _activated = True
            Toolbox.Commons2.Activate(pass)
        End If
    End Sub

    Private Shared Function MessageBoxTitle() As String
        Return AcadAttributeCommons.MessageBoxTitle
    End Function


    ''' <summary>
    ''' Shared text precision read by ValueToString, which may reset it to zero.
    ''' </summary>
    Public Shared Precision As String = ResourceStrings.DefaultPrecision()
    Friend Shared _activated As Boolean = False
    ''' <summary>
    ''' Shared across instances. It holds SemiColon-terminated entries of column name and width, and
    ''' a negative width marks a column hidden by the user.
    ''' </summary>
    Public Shared columnWidths As String = ResourceStrings.Blank()
    Public Shared prefix_for_clonedBrefData As String = ResourceStrings.ClonedBrefPrefix()



    ''' <summary>
    ''' Changing this switch reloads every loaded drawing into an emptied grid, because raw and
    ''' synced attribute lists give different rows and columns. Setting the current value again does
    ''' nothing.
    ''' </summary>
    Public Property ATTSYNC As Boolean
        Get
            Return mATTSYNC
        End Get
        Set(value As Boolean)
            If mATTSYNC = value Then Return
            mATTSYNC = value
            Load(mWildCards, DwgData.GetDwgPaths(), False, False, True, False, False, False)

        End Set
    End Property

    Public Delegate Sub LogSumOnDwg(dwgpath As String, msg As String)
    Public Delegate Sub Logging(logtext As String, critical As Boolean)
End Class
End Namespace
