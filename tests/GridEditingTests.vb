Imports System.Drawing
Imports BrimeBex

' Grid editing through dgvAttributesSpreadsheet: the filter row, the context menu, the dialogs,
' units and column widths.
Public Class GridEditingTests
    Implements IDisposable
    ''' <summary>
    ''' Collects the text argument of every Log event raised by the sheet; the tests look for
    ''' resource strings in it.
    ''' </summary>
    Private ReadOnly log As New List(Of String)
    ''' <summary>
    ''' Hosts the grid. It is shown before loading and disposed with the test class.
    ''' </summary>
    Private ReadOnly form As New Form With {.Width = 900, .Height = 500}
    ''' <summary>
    ''' Set only by Start, so it stays Nothing in the tests that never call Start.
    ''' </summary>
    Private sheet As dgvAttributesSpreadsheet

    ' Two DOOR references (a field, a multiline format, a constant column "*NOTE", a dynamic
    ' property with allowed values) and a WIN reference whose only column is W.
    Private Function Start(name As String) As DataGridView
        Reset()
        ' DOOR defines only NO and WIN only W. The references also carry FILE, DESC and *NOTE, and
        ' the tests still expect a column for each of them.
        Dim blocks = <x>
                         <Block name="DOOR"><AttDef handle="30" tag="NO" prompt="Number" text="0"/></Block>
                         <Block name="WIN"><AttDef handle="40" tag="W" prompt="Width" text=""/></Block>
                     </x>
        ' Reference 100 sits at x=30 and 110 at x=1.27. The units test formats exactly these two X
        ' values, and the filter test relies on NO being 1 and 2.
        Dim model = <x>
                        <Insert handle="100" block="DOOR" x="30">
                            <Attribute tag="NO" text="1"/>
                            <Attribute tag="FILE" field="%&lt;\AcVar Filename&gt;%"/>
                            <Attribute tag="DESC" mtext="true" text="\Lfirst\Psecond"/>
                            <Attribute tag="*NOTE" text="c"/>
                        </Insert>
                        <Insert handle="110" block="DOOR" x="1.27">
                            <Attribute tag="NO" text="2"/>
                            <Attribute tag="FILE" text="plain"/>
                            <Attribute tag="*NOTE" text="c"/>
                            <Property name="Kind" units="NoUnits" value="A" allowed="A;B"/>
                        </Insert>
                        <Insert handle="120" block="WIN"><Attribute tag="W" text="w1"/></Insert>
                    </x>
        Dim file = MakeDrawing(name, String.Concat(blocks.Nodes), String.Concat(model.Nodes))
        sheet = NewSheet(form)
        sheet.lbFilterStatus = New Label
        ' Only the text argument of the event is kept.
        AddHandler sheet.Log, Sub(t, c) log.Add(t)
        form.Show()
        ' "*" loads every block of the drawing, so DOOR and WIN both give rows.
        sheet.Load("*", New List(Of String) From {file}, False)
        Return sheet.DataGridView
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The ?. is needed because sheet is Nothing when Start was never called.
        sheet?.Dispose()
        form.Dispose()
        Reset(False)
    End Sub

    Private Function Row(handle As String) As DataGridViewRow
        ' Column 0 holds the handle. First throws when no row carries the handle, so a mistyped
        ' handle fails the test at once.
        Return sheet.DataGridView.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells(0).Value.ToString() = handle)
    End Function

    Private Sub Menu(name As String)
        ' Items are looked up by their Name in the sheet's context menu and clicked as the user
        ' would click them.
        sheet.cmenu.Items(name).PerformClick()
    End Sub

    Private Sub Filter(col As String, pattern As String)
        ' The pattern goes into the filter row cell of the named column. RunFilter then recomputes
        ' row and column visibility and the status label.
        sheet.filterrow.Cells(col).Value = pattern
        sheet.RunFilter(Nothing)
    End Sub

    <Fact>
    Public Sub FilterRowHidesRowsAndEmptyColumnsAndCountsThem()
        Dim g = Start("grid-filter")
        ' Only reference 100 has NO = 1, so rows 110 and 120 are hidden. W is set only on 120 and
        ' ~*KIND only on 110, so with no visible value left both columns are hidden too.
        Filter("NO", "1")
        Assert.Equal({True, False, False}, {Row("100").Visible, Row("110").Visible, Row("120").Visible})
        Assert.False(g.Columns("W").Visible)
        Assert.False(g.Columns("~*KIND").Visible)
        ' FilterStatus(0, 0) must give the same text the label shows. That text begins with the
        ' visible count and the total, "1 of 3".
        Assert.Equal(sheet.FilterStatus(0, 0), sheet.lbFilterStatus.Text)
        Assert.StartsWith("1 of 3", sheet.lbFilterStatus.Text)
        Assert.True(sheet.cmenu.Enabled)
        ' "x*" matches no value, so no row is left. The status reads 0 of 3, and the context menu
        ' is disabled until a row shows again.
        Filter("NO", "x*")
        Assert.StartsWith("0 of 3", sheet.lbFilterStatus.Text)
        Assert.False(sheet.cmenu.Enabled)
        ' "*" matches every value, so all rows come back, along with the columns that were hidden
        ' as empty.
        Filter("NO", "*")
        Assert.True(Row("120").Visible)
        Assert.True(g.Columns("W").Visible AndAlso g.Columns("~*KIND").Visible)
        Assert.True(sheet.cmenu.Enabled)
    End Sub

    Private Sub Pick(ParamArray cells As DataGridViewCell())
        ' The selection is cleared so that only the given cells end up selected. CurrentCell is
        ' set before the loop because setting it can change the selection.
        sheet.DataGridView.ClearSelection()
        sheet.DataGridView.CurrentCell = cells(0)
        For Each c In cells
            c.Selected = True
        Next
    End Sub

    <Fact>
    Public Sub ContextMenuHidesColumnsAndRowsRestoresValuesAndListsColumns()
        Dim g = Start("grid-menu")
        Dim r100 = Row("100")
        ' Selecting DESC and *NOTE together means one Hide Columns click covers both columns.
        Pick(r100.Cells("DESC"), r100.Cells("*NOTE"))
        Menu("HideColumnsMenuItem")
        ' DESC is hidden, but the constant column *NOTE stays visible and the refusal is reported
        ' through Log.
        Assert.False(g.Columns("DESC").Visible)
        Assert.True(g.Columns("*NOTE").Visible)
        Assert.Contains(ResourceStrings.ConstColumnNotHidable(), log)
        ' A row hidden by hand counts against the total the same way a filtered row does: 2 of 3.
        Pick(Row("110").Cells("NO"))
        Menu("HideRowsMenuItem")
        Assert.False(Row("110").Visible)
        Assert.StartsWith("2 of 3", sheet.lbFilterStatus.Text)
        ' The value is changed directly in the cell. Restore Originals then puts back "1", the
        ' value loaded from the drawing.
        r100.Cells("NO").Value = "9"
        Pick(r100.Cells("NO"))
        Menu("RestoreOriginalsMenuItem")
        Assert.Equal("1", r100.Cells("NO").Value)
        Dim listed As String() = Nothing
        ' The column dialog holds one CheckedListBox. The handler reads its items, checks DESC,
        ' unchecks FILE and accepts.
        Answering(Sub(f)
                      Dim list = f.Controls.OfType(Of CheckedListBox).Single()
                      listed = list.Items.Cast(Of String).ToArray()
                      list.SetItemChecked(Array.IndexOf(listed, "DESC"), True)
                      list.SetItemChecked(Array.IndexOf(listed, "FILE"), False)
                      f.AcceptButton.PerformClick()
                  End Sub, Sub() Menu("ShowHideColumns"))
        ' The three position columns come first, then NO, FILE, DESC, NOTE and W. *NOTE is listed
        ' without its star, and the ~*KIND column is not offered.
        Assert.Equal({"POSITION X", "POSITION Y", "POSITION Z", "NO", "FILE", "DESC", "NOTE", "W"}, listed)
        ' Checking DESC shows the column hidden earlier; unchecking FILE hides it.
        Assert.True(g.Columns("DESC").Visible)
        Assert.False(g.Columns("FILE").Visible)
    End Sub

    ' Begins editing cell and answers the dialog that opens; returns that dialog.
    Private Function EditWith(cell As DataGridViewCell, answer As Action(Of Form)) As Form
        ' Captured so the caller can check the dialog's size, labels and title after it has
        ' closed.
        Dim shown As Form = Nothing
        Answering(Sub(f)
                      shown = f
                      answer(f)
                  End Sub, Sub()
                               ' For the cells used here (a field, a multiline format, allowed
                               ' values), BeginEdit opens a dialog instead of the in-place editor,
                               ' and the handler answers it.
                               Pick(cell)
                               sheet.DataGridView.BeginEdit(True)
                           End Sub)
        Return shown
    End Function

    <Fact>
    Public Sub TextDialogEditsTheCodeOfCellsWithFieldsOrFormat()
        Dim g = Start("grid-text")
        ' FILE on reference 100 holds a field and DESC a multiline format, so both open the text
        ' dialog.
        Dim file = Row("100").Cells("FILE"), desc = Row("100").Cells("DESC")
        Dim code As String = Nothing
        Dim dlg = EditWith(file, Sub(f)
                                     Dim box = f.Controls.OfType(Of RichTextBox).Single()
                                     ' The dialog shows the field code, not its evaluated value.
                                     code = box.Text
                                     ' The new text mixes a CR LF and a bare LF; both must end up
                                     ' as \N in the stored code.
                                     box.Text = "A" & vbCrLf & "%<\AcVar Filename>%" & vbLf & "B"
                                     f.AcceptButton.PerformClick()
                                 End Sub)
        Assert.Equal("%<\AcVar Filename>%", code)
        ' The dialog is 280 high for a field cell and 430 for a multiline format, and each kind
        ' carries its own label.
        Assert.Equal(280, dlg.Height)
        Assert.Contains(ResourceStrings.BJ(), Labels(dlg))
        ' The cell's Tag holds its AttData. The edited code keeps the field, and the cell shows
        ' that code evaluated.
        Dim ad = CType(file.Tag, AttData)
        Assert.Equal("A\N%<\AcVar Filename>%\NB", ad.editedmtextcode)
        Assert.Equal(ad.Evaluate(ad.editedmtextcode), file.Value)
        ' Cancel leaves both the shown value and the code as loaded: \P shows as a line break and
        ' the \L code is not shown.
        dlg = EditWith(desc, Sub(f)
                                 f.Controls.OfType(Of RichTextBox).Single().Text = "changed"
                                 f.CancelButton.PerformClick()
                             End Sub)
        Assert.Equal(430, dlg.Height)
        Assert.Contains(ResourceStrings.BK(), Labels(dlg))
        Assert.Equal("first" & vbCrLf & "second", desc.Value)
        Assert.Equal("\Lfirst\Psecond", CType(desc.Tag, AttData).editedmtextcode)
    End Sub

    Private Function Labels(f As Form) As String()
        ' Reads only the form's direct Label controls; labels inside containers are not included.
        Return f.Controls.OfType(Of Label).Select(Function(l) l.Text).ToArray()
    End Function

    <Fact>
    Public Sub AllowedValuesArePickedFromAList()
        Dim g = Start("grid-pick")
        ' ~*KIND is reference 110's dynamic property Kind, with allowed values A and B and current
        ' value A.
        Dim kind = Row("110").Cells("~*KIND")
        Dim items As String() = Nothing
        Dim dlg = EditWith(kind, Sub(f)
                                     Dim list = f.Controls.OfType(Of ListBox).Single()
                                     items = list.Items.Cast(Of String).ToArray()
                                     ' The list opens on the current value, A at index 0, and
                                     ' choosing index 1 picks B.
                                     Assert.Equal(0, list.SelectedIndex)
                                     list.SelectedIndex = 1
                                     f.AcceptButton.PerformClick()
                                 End Sub)
        Assert.Equal({"A", "B"}, items)
        Assert.Equal(ResourceStrings.AllowedValuesTitle(), dlg.Text)
        Assert.Equal("B", kind.Value)
        ' After the pick, the cell holds B and the grid has left edit mode.
        Assert.False(g.IsCurrentCellInEditMode)
    End Sub

    <Fact>
    Public Sub PasteCarriesCodesUndoPutsBackAndEditsAreHighlighted()
        Dim g = Start("grid-paste")
        ' source is reference 100's FILE field, target is 110's plain FILE, and no is 110's NO.
        Dim source = Row("100").Cells("FILE"), target = Row("110").Cells("FILE"), no = Row("110").Cells("NO")
        Pick(source)
        Menu("Copy")
        Pick(target)
        ' Paste carries the field code as well, so target shows the same evaluated value as
        ' source.
        Menu("Paste")
        Assert.Equal(source.Value, target.Value)
        Assert.Equal("%<\AcVar Filename>%", CType(target.Tag, AttData).editedmtextcode)
        no.Value = "7"
        ' Highlighting is refreshed by hand after each change; Lit then reads the yellow back
        ' colour.
        sheet.HighlightModifiedCells()
        Assert.True(Lit(no) AndAlso Lit(target))
        Assert.False(Lit(source))
        ' Undo steps back one change at a time, newest first. The first undo puts NO back to 2,
        ' and the second takes back the paste.
        Menu("Undo")
        Assert.Equal("2", no.Value)
        Menu("Undo")
        Assert.Equal("plain", target.Value)
        sheet.HighlightModifiedCells()
        Assert.False(Lit(no))
        Pick(Row("120").Cells("W"))
        ' With 120 selected, the test takes the row just after 120's as its copy.
        sheet.CloneSelectedRows()
        Dim clone = g.Rows(Row("120").Index + 1)
        sheet.HighlightThis(clone, False)
        ' Once these calls run, every cell of the copy is lit, position included, while the
        ' original row stays plain.
        sheet.HighlightModifiedCells_All()
        Assert.True(Lit(clone.Cells("W")) AndAlso Lit(clone.Cells("~#POSITION X")))
        Assert.False(Lit(Row("120").Cells("W")))
    End Sub

    Private Function Lit(cell As DataGridViewCell) As Boolean
        ' HasStyle is checked first because reading Style on a cell that has none creates a style
        ' for it.
        Return cell.HasStyle AndAlso cell.Style.BackColor = Color.Yellow
    End Function

    <Fact>
    Public Sub EditOptionsShowColumnsAndConvertUnits()
        Dim g = Start("grid-units")
        ' With (False, True) the position columns are hidden and the dynamic property column
        ' shown; (True, False) does the opposite.
        sheet.UpdateEditOptions(False, True)
        Assert.False(g.Columns("~#POSITION X").Visible)
        Assert.True(g.Columns("~*KIND").Visible)
        sheet.UpdateEditOptions(True, False)
        Assert.True(g.Columns("~#POSITION Z").Visible)
        Assert.False(g.Columns("~*KIND").Visible)
        Dim x100 = Row("100").Cells("~#POSITION X"), x110 = Row("110").Cells("~#POSITION X")
        ' Imperial is a Shared setting, so it is set back to False before the metric part.
        dgvAttributesSpreadsheet.Imperial = True
        sheet.UpdateEditOptions(True, False, False)
        ' X is in inches. 30 is 2 ft 6 in. 1.27 is 1 in plus 0.27, and 0.27 × 128 = 34.56, which
        ' rounds to 35/128.
        Assert.Equal({"2'-6""", "0'-1 35/128"""}, {x100.Value, x110.Value})
        dgvAttributesSpreadsheet.Imperial = False
        dgvAttributesSpreadsheet.Precision = "0.1"
        sheet.UpdateEditOptions(True, False, False)
        ' At precision 0.1, 30 prints as "30" with no trailing zero and 1.27 as "1.3". The string
        ' property Kind keeps "A".
        Assert.Equal({"30", "1.3"}, {x100.Value, x110.Value})
        Assert.Equal("A", Row("110").Cells("~*KIND").Value)
    End Sub

    ''' <summary>
    ''' Precision "0" and "-1" both round to whole units, so 1.6 gives 2. Imperial 123.5 is 10 ft
    ''' 3.5 in, shown as 3 1/2. 0.3 in is 19.2/64 or 76.8/256, so 0.01 yields 19/64 and 0.001 yields
    ''' 77/256.
    ''' </summary>
    <Theory>
    <InlineData(0, "0.01", False, "0")>
    <InlineData(1.2345, "0.01", False, "1.23")>
    <InlineData(1.6, "0", False, "2")>
    <InlineData(1.6, "-1", False, "2")>
    <InlineData(123.5, "0.1", True, "10'-3 1/2""")>
    <InlineData(0.3, "0.01", True, "0'-0 19/64""")>
    <InlineData(0.3, "0.001", True, "0'-0 77/256""")>
    Public Sub ValueToStringFollowsPrecisionAndUnits(value As Double, precision As String, imperial As Boolean, expected As String)
        ' Precision is Shared, so each case sets it before converting.
        dgvAttributesSpreadsheet.Precision = precision
        Assert.Equal(expected, dgvAttributesSpreadsheet.ValueToString(value, imperial))
    End Sub

    <Fact>
    Public Sub ValXReadsWhatLengthToArchitectureWrites()
        Dim valid As Boolean
        ' Each length is a whole multiple of 1/16, the denominator passed below, so the text holds
        ' it exactly and ValX must return the very same Double. For example, -30.25 is 30 4/16 and
        ' 1000.125 is 1000 2/16.
        For Each length In {0.0, 6.0, 60.0, 123.5, -30.25, 0.0625, 1000.125}
            For Each feet In {True, False}
                Dim text = Toolbox.Commons4.LengthToArchitecture(length, feet, True, 16, True, False)
                Assert.Equal(length, Toolbox.Commons4.ValX(text, valid))
                Assert.True(valid, text)
            Next
        Next
        ' In feet, 123.5 in is 10'-3 1/2". Without feet and with the fifth argument False, the
        ' same length stays 123 8/16".
        Assert.Equal("10'-3 1/2""", Toolbox.Commons4.LengthToArchitecture(123.5, True, True, 16, True, False))
        Assert.Equal("123 8/16""", Toolbox.Commons4.LengthToArchitecture(123.5, False, True, 16, False, False))
        ' 60 in is exactly 5 ft and comes out as "5'" with no inch part. 6 in, with the last
        ' argument True, comes out with no feet part.
        Assert.Equal("5'", Toolbox.Commons4.LengthToArchitecture(60, True, False, 16, True, False))
        Assert.Equal("6""", Toolbox.Commons4.LengthToArchitecture(6, True, True, 16, True, True))
        ' ValX also reads a plain decimal written by ToString.
        Assert.Equal(2.5, Toolbox.Commons4.ValX((2.5).ToString(), valid))
        ' Empty, non-numeric or malformed text returns 0 with valid False, so only valid tells
        ' such a result from a real zero.
        For Each bad In {"", "abc", "5'-x""", "1/0x"}
            Assert.Equal(0.0, Toolbox.Commons4.ValX(bad, valid))
            Assert.False(valid, bad)
        Next
    End Sub

    <Fact>
    Public Sub ColumnWidthsAreKeptAndAppliedOnTheNextLoad()
        Dim g = Start("grid-widths")
        ' The width and the DESC hiding are set by hand and must survive; W is hidden only by the
        ' filter.
        g.Columns("NO").Width = 77
        g.Columns("DESC").Visible = False
        Filter("NO", "1")
        Assert.False(g.Columns("W").Visible)
        Dim names As List(Of String) = Nothing
        Dim saved = sheet.CurrentColWidths(names)
        Assert.Contains(";NO:77;", saved)
        ' A column hidden by hand is saved with a negative width. W, hidden only by the filter,
        ' keeps a positive width, so the next load shows it again.
        Assert.Matches(";DESC:-\d+;", saved)
        Assert.Matches(";W:\d+;", saved)
        ' columnWidths is Shared. An entry for a column missing from saved must be kept after the
        ' entries that are loaded.
        dgvAttributesSpreadsheet.columnWidths = "OTHER:5;"
        dgvAttributesSpreadsheet.LoadSavedColWidths(saved)
        Assert.Equal(saved & "OTHER:5;", dgvAttributesSpreadsheet.columnWidths)
        ' GetDwgPaths gives the drawings already loaded, so the same drawing is read again and the
        ' saved widths are applied to it.
        sheet.Load("*", DwgData.GetDwgPaths(), False)
        Assert.Equal(77, g.Columns("NO").Width)
        Assert.False(g.Columns("DESC").Visible)
        Assert.True(g.Columns("W").Visible)
    End Sub
End Class
