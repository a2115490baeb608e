Imports System.Xml.Linq
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports BrimeBex

' ATTSYNC mode, cloned rows, Reload and Remove, MLeaders, LoadSelection and ImportData, through
' dgvAttributesSpreadsheet and DwgData on drawings made for each test.
Public Class SpreadsheetModesTests
    ''' <summary>
    ''' DOOR defines NO and DESC, and DESC defaults to "-".
    ''' </summary>
    Private Const DoorDef As String = "<Block name=""DOOR""><AttDef handle=""30"" tag=""NO"" prompt=""Number"" text=""0""/>" &
        "<AttDef handle=""31"" tag=""DESC"" prompt=""Description"" text=""-""/></Block>"
    ' TAG is the leaders' content block; BOX holds a leader inside a block.
    Private Const TagDefs As String = "<Block name=""TAG""><AttDef handle=""41"" tag=""LABEL"" prompt=""Label"" text=""?""/></Block>" &
        "<Block name=""BOX""><MLeader handle=""210"" block=""TAG""><Attribute def=""41"" text=""inside""/></MLeader></Block>"
    ' 100 has an attribute its definition lacks (OLD) and lacks one it has (DESC).
    Private Const Door100 As String = "<Insert handle=""100"" block=""DOOR""><Attribute handle=""101"" tag=""NO"" text=""D1""/>" &
        "<Attribute handle=""102"" tag=""OLD"" text=""gone""/></Insert>"
    ''' <summary>
    ''' Reference 110 has both attributes and sits at x=5.
    ''' </summary>
    Private Const Door110 As String = "<Insert handle=""110"" block=""DOOR"" x=""5""><Attribute handle=""111"" tag=""NO"" text=""D2""/>" &
        "<Attribute handle=""112"" tag=""DESC"" text=""second""/></Insert>"
    ''' <summary>
    ''' The leader's attribute refers to definition 41 and has no tag of its own.
    ''' </summary>
    Private Const Leader200 As String = "<MLeader handle=""200"" block=""TAG""><Attribute def=""41"" text=""T1""/></MLeader>"

    Private ReadOnly log As New List(Of String)

    Private Function Started(Optional active As String = Nothing) As dgvAttributesSpreadsheet
        Reset()
        ' No drawing is made active unless one is passed; the Reload and Remove tests run with
        ' none.
        If active IsNot Nothing Then Application.DocumentManager.Open(active)
        Dim sheet = NewSheet()
        AddHandler sheet.Log, Sub(t, c) log.Add(t)
        Return sheet
    End Function

    Private Shared Function Row(sheet As dgvAttributesSpreadsheet, dwg As String, handle As String) As DataGridViewRow
        ' Single fails if the row is missing or duplicated; row 0 is skipped.
        Return sheet.DataGridView.Rows.Cast(Of DataGridViewRow)().Single(
            Function(r) r.Index > 0 AndAlso CStr(r.Cells("Handle").Value) = handle AndAlso CStr(r.Cells("Drawing").Tag) = dwg)
    End Function

    Private Shared Function HandlesOf(sheet As dgvAttributesSpreadsheet, dwg As String) As String()
        ' Handles of the drawing's rows, in grid order.
        Return sheet.DataGridView.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Index > 0 AndAlso CStr(r.Cells("Drawing").Tag) = dwg).
            Select(Function(r) CStr(r.Cells("Handle").Value)).ToArray()
    End Function

    Private Shared Function Lit(cell As DataGridViewCell) As Boolean
        Return cell.HasStyle AndAlso cell.Style.BackColor = System.Drawing.Color.Yellow
    End Function

    ''' <summary>The saved object's attributes as "TAG=text;...": an open drawing is saved first, as its user would.</summary>
    Private Shared Function Saved(dwg As String, handle As String) As String
        Dim doc = Application.DocumentManager.Cast(Of Document)().FirstOrDefault(Function(d) d.Name = dwg)
        If doc IsNot Nothing Then doc.Database.SaveAs(dwg, True, DwgVersion.AC1032, Nothing)
        ' A leader's attribute has no tag, so it reads as "=text".
        Return String.Join(";", XDocument.Load(dwg).Descendants().Single(Function(e) e.@handle = handle).<Attribute>.Select(Function(e) e.@tag & "=" & e.@text))
    End Function

    <Fact>
    Public Sub AttsyncShowsTheSyncedListsAndApplySyncsEveryReference()
        Dim a = MakeDrawing("sync-a", DoorDef, Door100 & Door110)
        Dim b = MakeDrawing("sync-b", DoorDef, Door100)
        Dim sheet = Started(a)
        sheet.Load("DOOR", {a, b}.ToList())
        ' Before the mode is switched on, OLD (present only on reference 100) has a column.
        Assert.True(sheet.DataGridView.Columns.Contains("OLD"))
        ' With ATTSYNC, references are shown as synced with DOOR. OLD goes, the missing DESC shows
        ' its default, and the sheet counts as modified.
        sheet.ATTSYNC = True
        Assert.False(sheet.DataGridView.Columns.Contains("OLD"))
        Assert.Equal("-", Row(sheet, a, "100").Cells("DESC").Value)
        Assert.True(sheet.IsModified_Primary())
        Row(sheet, a, "100").Cells("DESC").Value = "first"
        Assert.True(sheet.Apply())
        ' Every reference is synced, including b's, which had no edits: OLD is removed and DESC is
        ' added as "-".
        Assert.Equal("NO=D1;DESC=first", Saved(a, "100"))
        Assert.Equal("NO=D2;DESC=second", Saved(a, "110"))
        Assert.Equal("NO=D1;DESC=-", Saved(b, "100"))
        Assert.DoesNotContain(log, Function(l) l.StartsWith("Error"))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub ApplyFixesEditedReferencesHoldingErasedAttributesAndSyncsNothingWithoutTheMode(fixBlocks As Boolean)
        ' The reference sits on a locked layer: the fix-up after Apply opens it all the same.
        Dim a = MakeDrawing("fix", DoorDef, Door100.Replace("""DOOR""", """DOOR"" layer=""LOCKED"""), "<Layer name=""LOCKED"" locked=""true""/>")
        Dim sheet = Started(a)
        sheet.Load("DOOR", {a}.ToList())
        Dim db = Application.DocumentManager.MdiActiveDocument.Database
        Using tx = db.TransactionManager.StartTransaction()
            ' The fourth GetObject argument opens the attribute despite the locked layer; OLD
            ' (102) is erased outside the sheet.
            tx.GetObject(db.GetObjectId(False, New Handle(&H102), 0), OpenMode.ForWrite, False, True).Erase()
            tx.Commit()
        End Using
        Row(sheet, a, "100").Cells("NO").Value = "D1 new"
        ' Both settings give the same result: the erased attribute stays gone and only NO is
        ' saved.
        Assert.True(sheet.Apply(fixBlocks))
        Assert.Equal("NO=D1 new", Saved(a, "100"))
        Assert.DoesNotContain(log, Function(l) l.StartsWith("Error"))
    End Sub

    <Fact>
    Public Sub CloneSelectedRowsThenApplyAddsACopyWithTheRowsValues()
        Dim a = MakeDrawing("clone-a", DoorDef, Door110)
        ' b holds its DOOR reference 110 inside a paper space layout block and has nothing in
        ' model space.
        Dim b = MakeDrawing("clone-b", DoorDef & "<Block name=""*Paper_Space"" layout=""Layout1"" tab=""1"">" & Door110 & "</Block>", "")
        Dim sheet = Started(a)
        sheet.Load("DOOR", {a, b}.ToList())
        Dim grid = sheet.DataGridView
        grid.ClearSelection()
        ' One selected cell in each row is enough to clone both rows.
        Row(sheet, a, "110").Cells("NO").Selected = True
        Row(sheet, b, "110").Cells("DESC").Selected = True
        sheet.CloneSelectedRows()
        ' Rows 1 and 2 are the originals, so the copies come after both, at rows 3 and 4.
        Dim copies = {grid.Rows(3), grid.Rows(4)}
        ' A copy has no handle yet, so its Handle cell reads "Copy of 110". Its Drawing tag is its
        ' source's drawing.
        Assert.Equal({"Copy of 110", "Copy of 110"}, copies.Select(Function(r) CStr(r.Cells("Handle").Value)))
        Assert.Equal({a, b}, copies.Select(Function(r) CStr(r.Cells("Drawing").Tag)))
        Assert.All(copies, Sub(r) Assert.True(Lit(r.Cells("NO"))))
        Assert.True(sheet.IsModified())
        copies(0).Cells("NO").Value = "D2 copy"
        copies(1).Cells("DESC").Value = "paper copy"
        Assert.True(sheet.Apply())
        ' The handles are read after Apply, once the copies exist in the drawings and the cells
        ' hold their new handles.
        Dim added = copies.Select(Function(r) CStr(r.Cells("Handle").Value)).ToArray()
        Assert.Equal("NO=D2 copy;DESC=second", Saved(a, added(0)))
        Assert.Equal("NO=D2;DESC=paper copy", Saved(b, added(1)))
        ' b's copy goes into the paper space block of its original, and a's copy keeps the
        ' original's x of 5.
        Assert.Equal("*Paper_Space", XDocument.Load(b).Descendants().Single(Function(e) e.@handle = added(1)).Parent.@name)
        Assert.Equal("5", XDocument.Load(a).Descendants().Single(Function(e) e.@handle = added(0)).@x)
        ' Applied copies lose their highlight.
        Assert.All(copies, Sub(r) Assert.False(Lit(r.Cells("NO"))))
    End Sub

    <Fact>
    Public Sub ACopyOfACopyCopiesTheOriginalAndACopyOfAnErasedReferenceStaysACopy()
        Dim a = MakeDrawing("clone-erased", DoorDef, Door110)
        Dim sheet = Started(a)
        sheet.Load("DOOR", {a}.ToList())
        Dim grid = sheet.DataGridView
        ' On the second pass, row 2 is the copy just made; copying it yields another "Copy of
        ' 110".
        For Each i In {1, 2}
            grid.ClearSelection()
            grid.Rows(i).Cells("NO").Selected = True
            sheet.CloneSelectedRows()
        Next
        Assert.Equal({"110", "Copy of 110", "Copy of 110"}, HandlesOf(sheet, a))
        Dim db = Application.DocumentManager.MdiActiveDocument.Database
        Using tx = db.TransactionManager.StartTransaction()
            ' The original is erased before Apply, so neither copy has anything left to copy from.
            tx.GetObject(db.GetObjectId(False, New Handle(&H110), 0), OpenMode.ForWrite).Erase()
            tx.Commit()
        End Using
        Assert.True(sheet.Apply())
        ' Apply still returns True but logs the missing entity. Both copies stay unapplied and
        ' stay lit.
        Assert.Contains(cs_DwgData.ent_does_not_exist_in_dwg, log)
        Assert.Equal({"110", "Copy of 110", "Copy of 110"}, HandlesOf(sheet, a))
        Assert.True(Lit(grid.Rows(3).Cells("NO")))
    End Sub

    <Fact>
    Public Sub ReloadDropsUnappliedEditsAndReadsTheFilesAgain()
        Dim a = MakeDrawing("reload", DoorDef, Door110)
        Dim sheet = Started()
        sheet.Load("DOOR", {a}.ToList())
        Row(sheet, a, "110").Cells("DESC").Value = "edited"
        ' The drawing is XML text, so replacing D2 changes the value on disk.
        File.WriteAllText(a, File.ReadAllText(a).Replace("D2", "D2 on disk"))
        ' Reload drops the DESC edit and reads the changed file.
        sheet.Reload()
        Dim r = Row(sheet, a, "110")
        Assert.Equal({"D2 on disk", "second"}, {CStr(r.Cells("NO").Value), CStr(r.Cells("DESC").Value)})
        Assert.False(sheet.IsModified())
    End Sub

    <Fact>
    Public Sub ReloadForMLeadersReloadsOnlyTheDrawingsNotYetSearchedThatWay()
        Dim a = MakeDrawing("mlreload-a", DoorDef & TagDefs, Door110 & Leader200)
        Dim b = MakeDrawing("mlreload-b", DoorDef, Door110)
        Dim sheet = Started()
        sheet.Load("*", {a}.ToList())
        ' a was loaded without leader search and b with it.
        sheet.Load("*", {b}.ToList(), mLeaderSearch:=True)
        Row(sheet, a, "110").Cells("NO").Value = "edit a"
        Row(sheet, b, "110").Cells("NO").Value = "edit b"
        ' mLeaderSearchOnly reloads only a, the drawing not yet searched for leaders. a gains 200
        ' and loses its edit, while b's edit is kept.
        sheet.Reload(mLeaderSearchOnly:=True)
        Assert.Equal({"110", "200"}, HandlesOf(sheet, a))
        Assert.Equal("D2", Row(sheet, a, "110").Cells("NO").Value)
        Assert.Equal("edit b", Row(sheet, b, "110").Cells("NO").Value)
        ' mLeaderAll also finds leaders inside blocks, such as 210 in BOX. b has no leaders and
        ' keeps its single row.
        sheet.Reload(mLeaderSearchOnly:=True, mLeaderAll:=True)
        Assert.Equal({"110", "200", "210"}, HandlesOf(sheet, a))
        Assert.Equal({"110"}, HandlesOf(sheet, b))
    End Sub

    <Fact>
    Public Sub RemoveTakesOutTheDrawingsRowsAndData()
        Dim a = MakeDrawing("remove-a", DoorDef, Door110)
        Dim b = MakeDrawing("remove-b", DoorDef, Door100)
        Dim sheet = Started()
        sheet.Load("DOOR", {a, b}.ToList())
        Dim grid = sheet.DataGridView
        ' A path that was never loaded gives -1.
        Assert.Equal(-1, sheet.Remove({"unknown.dwg"}.ToList()))
        ' Removing b drops its data, its rows and the OLD column, which only b's reference used.
        Assert.Equal(2, sheet.Remove({b}.ToList()))
        Assert.False(DwgData.Contains(b))
        Assert.Empty(HandlesOf(sheet, b))
        Assert.False(grid.Columns.Contains("OLD"))
        sheet.Remove({a}.ToList())
        Assert.Equal(0, DwgData.DwgDataCollection.Count)
        ' Once the last drawing is removed, no rows and three columns remain.
        Assert.Equal({0, 3}, {grid.Rows.Count, grid.ColumnCount})
    End Sub

    <Fact>
    Public Sub ReLoadDrawingsDropsTheDataAndReadsTheFilesAgain()
        Reset()
        Dim a = MakeDrawing("reloaddrawings", DoorDef, Door110)
        ' Loaded without the sheet; editing one value marks the drawing's data as modified.
        Dim old = DwgData.LoadDrawing(a, {"DOOR"})
        old.GetBrefData("110").attDatas.Single(Function(d) d.tag = "DESC").SetValue("edited", Nothing)
        Assert.True(old.IsModified(False))
        File.WriteAllText(a, File.ReadAllText(a).Replace("D2", "D2 on disk"))
        ' The collection entry is replaced by a new object read from disk, so the edit is lost and
        ' the new NO value shows.
        DwgData.ReLoadDrawings({a}.ToList(), {"DOOR"})
        Dim dd = DwgData.DwgDataCollection(a)
        Assert.NotSame(old, dd)
        Assert.False(dd.IsModified(False))
        Assert.Equal("D2 on disk", dd.GetBrefData("110").attDatas.Single(Function(d) d.tag = "NO").Value)
    End Sub

    <Fact>
    Public Sub MLeadersLoadAsRowsAndApplyWritesThroughTheLeader()
        Dim a = MakeDrawing("leaders", TagDefs, Leader200)
        Dim sheet = Started(MakeDrawing("leaders-active", "", ""))
        ' mLeaderAll finds both leaders: 200 in model space and 210 inside BOX.
        sheet.Load("TAG", {a}.ToList(), mLeaderSearch:=True, mLeaderAll:=True)
        Assert.Equal({"200", "210"}, HandlesOf(sheet, a))
        Dim r = Row(sheet, a, "210")
        ' A leader row's block name is prefixed "[MLeader]", and its Layout shows the block that
        ' holds it.
        Assert.Equal({"[MLeader] TAG", "BOX", "inside"}, {"Block Name", "Layout", "LABEL"}.Select(Function(c) CStr(r.Cells(c).Value)))
        Row(sheet, a, "200").Cells("LABEL").Value = "T1 new"
        r.Cells("LABEL").Value = "inside new"
        Assert.True(sheet.Apply())
        ' Both writes reach the saved file, including the one inside BOX.
        Assert.Equal({"=T1 new", "=inside new"}, {Saved(a, "200"), Saved(a, "210")})
    End Sub

    <Fact>
    Public Sub LoadSelectionLoadsOnlyTheSelectedObjectsOfTheActiveDrawing()
        Dim a = MakeDrawing("select-a", DoorDef & TagDefs, Door100 & Door110 & Leader200)
        Dim b = MakeDrawing("select-b", DoorDef, Door100 & Door110)
        Dim sheet = Started(a)
        sheet.Load("DOOR", {a, b}.ToList())
        Dim db = Application.DocumentManager.MdiActiveDocument.Database
        ' Selects reference 110 and leader 200 in the active drawing a.
        sheet.LoadSelection(SelectionSet.FromObjectIds({&H110, &H200}.Select(Function(h) db.GetObjectId(False, New Handle(h), 0)).ToArray()))
        ' a's rows become the selected objects, the leader included, even though the pattern was
        ' DOOR; b's rows stay.
        Assert.Equal({"110", "200"}, HandlesOf(sheet, a))
        Assert.Equal({"100", "110"}, HandlesOf(sheet, b))
    End Sub

    <Fact>
    Public Sub ImportDataSetsTheValuesOfMatchedReferencesAndReportsTheRest()
        Dim a = MakeDrawing("import-a", DoorDef & TagDefs, Door110 & Leader200)
        Dim b = MakeDrawing("import-b", DoorDef, Door110)
        Dim gone = Path.Combine(Path.GetDirectoryName(a), "import-gone.dwg")
        Dim sheet = Started(a)
        ' Only b is loaded beforehand; a and gone reach the sheet only through ImportData.
        sheet.Load("DOOR", {b}.ToList())
        ' Columns are matched by header. DESC's header carries a prompt line, "#Position X" sets
        ' the X position, and COLOR matches no tag.
        Dim headers = {"Handle", "Drawing", "Path", "Layout", "Block Name", "NO", "DESC" & vbCrLf & "Prompt: Description", "LABEL", "COLOR", "#Position X"}.ToList()
        ' "N/A" leaves a cell unchanged, and the block name "door" still matches DOOR.
        Dim rows = {
            ({"110", "", a, "", "door", "D2 imp", "N/A", "N/A", "N/A", "7"}),
            ({"200", "", a, "", "[MLeader] TAG", "N/A", "N/A", "L imp", "N/A", "N/A"}),
            ({"110", "", b, "", "DOOR", "N/A", "d imp", "N/A", "red", "N/A"}),
            ({"110", "", gone, "", "DOOR", "x", "x", "N/A", "N/A", "N/A"}),
            ({"999", "", b, "", "DOOR", "x", "x", "N/A", "N/A", "N/A"}),
            ({"110", "", b, "", "WINDOW", "x", "x", "N/A", "N/A", "N/A"}),
            ({"110", "", "other.dwg", "", "DOOR", "x", "x", "N/A", "N/A", "N/A"}),
            ({"210", "", b, "", "[MLeader] TAG", "N/A", "N/A", "x", "N/A", "N/A"})}.Select(Function(r) r.ToList()).ToList()
        ' One window tells that import-gone.dwg could not be opened, the other is the report.
        Assert.Equal(2, Answering(Sub(f) f.Close(), Sub() sheet.ImportData({a, b, gone}.ToList(), rows, headers)))
        ' a is loaded by the import. Its NO takes the imported value and is lit, while DESC stays
        ' "second".
        Assert.Equal({"D2 imp", "second"}, {"NO", "DESC"}.Select(Function(c) CStr(Row(sheet, a, "110").Cells(c).Value)))
        Assert.True(Lit(Row(sheet, a, "110").Cells("NO")))
        ' The X position is set to 7 from the "#Position X" column.
        Assert.Equal("7", Row(sheet, a, "110").Cells("~#POSITION X").Value)
        Assert.Equal("L imp", Row(sheet, a, "200").Cells("LABEL").Value)
        Assert.Equal({"D2", "d imp"}, {"NO", "DESC"}.Select(Function(c) CStr(Row(sheet, b, "110").Cells(c).Value)))
        Assert.True(sheet.IsModified_Primary())
        Assert.Contains(ResourceStrings.ImportDwgError() & gone, log)
        ' The 999 row, fifth in the list, is reported as row 6.
        Assert.Contains(ResourceStrings.ImportRowPrefix() & "6" & ResourceStrings.ImportHandleNotFound() & "999", log)
        Assert.Contains(ResourceStrings.ImportTagNotFound() & "COLOR", log)
        ' The 210 row asks for a leader in b, which was loaded without leader search.
        Assert.Contains(ResourceStrings.MLeaderNotSearched(), log)
        Dim report = log.Single(Function(l) l.Contains(ResourceStrings.ImportFailedRowsHeader()))
        ' The report lists failed rows including 5, 6 and 8. It also names the WINDOW row's block
        ' mismatch and the unknown COLOR column.
        Assert.Contains("5, 6, 8, ", report)
        Assert.Contains("WINDOW" & ResourceStrings.ImportNameMismatch(), report)
        Assert.Contains("COLOR" & ResourceStrings.ReportListSeparator(), report)
    End Sub
End Class
