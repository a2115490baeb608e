Imports System.Xml.Linq
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports BrimeBex

' Load and Apply through dgvAttributesSpreadsheet, on drawings made for each test; Apply saves those
' that are not the active one, and the tests read the saved files back.
Public Class LoadApplyTests
    Implements IDisposable
    ''' <summary>
    ''' DOOR defines NO, FILE and a multiline DESC, in that order.
    ''' </summary>
    Private Const DoorDef As String = "<Block name=""DOOR""><AttDef handle=""30"" tag=""NO"" prompt=""Number"" text=""0""/>" &
        "<AttDef handle=""31"" tag=""FILE"" prompt=""File"" text=""""/><AttDef handle=""32"" tag=""DESC"" prompt=""Description"" text="""" mtext=""true""/></Block>"
    ''' <summary>
    ''' Reference 100 has two NO attributes, shown as NO and NO (2). It also has a FILE field, a
    ''' DESC with colour and paragraph codes, and two dynamic properties: Width, a distance with
    ''' allowed values, and Kind, a plain string.
    ''' </summary>
    Private Const Door100 As String = "<Insert handle=""100"" block=""DOOR"" x=""1"" y=""2"">" &
        "<Attribute handle=""101"" tag=""NO"" text=""D-1""/><Attribute handle=""102"" tag=""NO"" text=""D-1b""/>" &
        "<Attribute handle=""103"" tag=""FILE"" field=""%&lt;\AcVar Filename&gt;%""/><Attribute handle=""104"" tag=""DESC"" mtext=""true"" text=""{\C1;red}\Psecond""/>" &
        "<Property name=""Width"" units=""Distance"" value=""10"" allowed=""10;20;30""/><Property name=""Kind"" units=""NoUnits"" value=""A"" allowed=""A;B""/></Insert>"
    ''' <summary>
    ''' Reference 110 has one NO and a plain DESC, with no FILE and no dynamic properties.
    ''' </summary>
    Private Const Door110 As String = "<Insert handle=""110"" block=""DOOR"" x=""5""><Attribute handle=""111"" tag=""NO"" text=""D-2""/>" &
        "<Attribute handle=""114"" tag=""DESC"" mtext=""true"" text=""one""/></Insert>"

    ''' <summary>
    ''' Texts raised through Log.
    ''' </summary>
    Private ReadOnly log As New List(Of String)
    ''' <summary>
    ''' Per-drawing summaries from LogSumOnDrawing, each stored as "file name: message".
    ''' </summary>
    Private ReadOnly sums As New List(Of String)

    ''' <summary>Loads the drawings with another drawing active, as the caller's window does.</summary>
    Private Function Loaded(wcard As String, dwgs As String(), Optional edit As Boolean = True, Optional active As String = Nothing) As dgvAttributesSpreadsheet
        Reset(edit)
        ' When active is given, that drawing becomes the active one instead, so its changes stay
        ' unsaved until the test saves it itself.
        Application.DocumentManager.Open(If(active, MakeDrawing("active", "", "")))
        Dim sheet = NewSheet()
        AddHandler sheet.Log, Sub(t, c) log.Add(t)
        AddHandler sheet.LogSumOnDrawing, Sub(p, m) sums.Add(Path.GetFileName(p) & ": " & m)
        sheet.Load(wcard, dwgs.ToList())
        Return sheet
    End Function

    ' Widths are shared by all grids: a column hidden here is not left hidden for the next test.
    Public Sub Dispose() Implements IDisposable.Dispose
        Reset()
    End Sub

    Private Shared Function Row(sheet As dgvAttributesSpreadsheet, dwg As String, handle As String) As DataGridViewRow
        ' Row 0 carries no reference, so it is skipped. The Drawing cell's Tag holds the full
        ' path, because its value shows only the name. A missing row gives Nothing.
        Return sheet.DataGridView.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(
            Function(r) r.Index > 0 AndAlso CStr(r.Cells("Handle").Value) = handle AndAlso CStr(r.Cells("Drawing").Tag) = dwg)
    End Function

    Private Shared Function Saved(dwg As String, handle As String) As XElement
        ' The test drawings are XML, so the saved file is read as an XDocument and the first
        ' element with that handle is returned.
        Return XDocument.Load(dwg).Descendants().First(Function(e) e.@handle = handle)
    End Function

    <Theory, InlineData(True), InlineData(False)>
    Public Sub LoadShowsARowPerReferenceAndAppendKeepsTheOtherDrawings(edit As Boolean)
        Dim a = MakeDrawing("load-a", DoorDef, Door100 & Door110)
        Dim b = MakeDrawing("load-b", DoorDef & "<Block name=""POST""/>", Door110 & "<Insert handle=""120"" block=""POST""/>")
        Dim sheet = Loaded("*", {a}, edit)
        Dim grid = sheet.DataGridView
        ' Two references plus row 0 make three rows.
        Assert.Equal(3, grid.Rows.Count)
        Dim r = Row(sheet, a, "100")
        ' The second NO attribute becomes "NO (2)". Position columns are prefixed ~# and dynamic
        ' property columns ~*, with the property name in upper case.
        Assert.Equal({"load-a", "Layout (Model)", "DOOR", "D-1", "D-1b", "1", "2", "10", "A"},
                     {"Drawing", "Layout", "Block Name", "NO", "NO (2)", "~#POSITION X", "~#POSITION Y", "~*WIDTH", "~*KIND"}.Select(Function(c) CStr(r.Cells(c).Value)))
        ' The FILE field evaluates to the drawing's file name. Cells with a field and cells with a
        ' format share one style object.
        Assert.Equal("load-a.dwg", r.Cells("FILE").Value)
        Assert.Same(sheet.style_cellhasformatorfield, r.Cells("FILE").Style)
        Assert.Same(sheet.style_cellhasformatorfield, r.Cells("DESC").Style)
        ' Reference 110 has no second NO, so its NO (2) cell shows the no-match value.
        Assert.Equal(ResourceStrings.NoMatchValue(), Row(sheet, a, "110").Cells("NO (2)").Value)
        Assert.Equal("POSITION X", grid.Columns("~#POSITION X").HeaderText)
        ' The Z position and Width columns are visible only when edit is True.
        Assert.Equal(edit, grid.Columns("~#POSITION Z").Visible)
        Assert.Equal(edit, grid.Columns("~*WIDTH").Visible)

        ' The second Load adds b's rows and keeps a's, so 3 + 2 = 5. POST has no attribute
        ' definitions but still gets a row.
        sheet.Load("*", New List(Of String) From {b})
        Assert.Equal(5, grid.Rows.Count)
        Assert.NotNull(Row(sheet, a, "100"))
        Assert.NotNull(Row(sheet, b, "110"))
        Assert.Equal("Layout (Model)", Row(sheet, b, "120").Cells("Layout").Value)
    End Sub

    <Theory, InlineData("<Sheet/>", "not loaded"), InlineData(Nothing, "file not found")>
    Public Sub LoadReportsADrawingThatCannotBeOpened(content As String, summary As String)
        Dim good = MakeDrawing("open-good", DoorDef, Door110)
        Dim bad = Path.Combine(Path.GetDirectoryName(good), "open-bad.dwg")
        ' Deleted first so that the Nothing case really finds no file.
        File.Delete(bad)
        ' "<Sheet/>" makes a file that exists but is not read as a drawing.
        If content IsNot Nothing Then File.WriteAllText(bad, content)
        Dim caption As String = Nothing
        Dim sheet As dgvAttributesSpreadsheet = Nothing
        ' The bad drawing raises a message box; the handler records its caption and closes it so
        ' loading can go on.
        Answering(Sub(f)
                      caption = f.Text
                      f.Close()
                  End Sub, Sub() sheet = Loaded("*", {bad, good}))
        Assert.Equal(AcadAttributeCommons.MessageBoxTitle, caption)
        ' The log entry starts with the error text followed by the path. The summary tells "not
        ' loaded" apart from "file not found".
        Assert.Contains(log, Function(t) t.StartsWith(ResourceStrings.ErrorOpeningDwg() & bad))
        Assert.Contains("open-bad.dwg: " & summary, sums)
        ' The bad drawing still gets an entry, with no block definitions, and the good drawing
        ' listed after it is loaded.
        Assert.Equal(0, DwgData.DwgDataCollection(bad).BdefCount())
        Assert.NotNull(Row(sheet, good, "110"))
    End Sub

    <Fact>
    Public Sub CancelStopsLoading()
        Dim dwgs = {"cancel-1", "cancel-2", "cancel-3"}.Select(Function(n) MakeDrawing(n, DoorDef, Door110)).ToArray()
        Reset()
        Dim sheet = NewSheet()
        ' Cancel is clicked when the second drawing's path is logged, which stops loading during
        ' that drawing.
        AddHandler sheet.Log, Sub(t, c)
                                  log.Add(t)
                                  If t = dwgs(1) Then sheet.cmdCancel.PerformClick()
                              End Sub
        sheet.Load("*", dwgs.ToList())
        ' Cancelling drops every row, the first drawing's too, and the third drawing is never
        ' read.
        Assert.Equal(0, sheet.DataGridView.Rows.Count)
        Assert.False(DwgData.Contains(dwgs(2)))
        Assert.Contains(ResourceStrings.Cancelled(), log)
    End Sub

    <Fact>
    Public Sub ApplyWritesAttributeValuesKeepingCodesAndSavesOnlyChangedDrawings()
        Dim a = MakeDrawing("apply-a", DoorDef, Door100)
        Dim b = MakeDrawing("apply-b", DoorDef, Door110)
        Dim c = MakeDrawing("apply-c", DoorDef, Door110)
        ' c's text is kept to show that Apply leaves an unchanged drawing as it was.
        Dim untouched = File.ReadAllText(c)
        ' a is active, so Apply leaves saving it to the test.
        Dim sheet = Loaded("*", {a, b, c}, active:=a)
        Row(sheet, a, "100").Cells("FILE").Value = "typed"
        Row(sheet, a, "100").Cells("DESC").Value = "typed"
        Row(sheet, b, "110").Cells("NO").Value = "D-9"
        Row(sheet, b, "110").Cells("DESC").Value = "x" & vbCrLf & "y"
        Assert.True(sheet.Apply())
        ' After Apply, the field cell shows its evaluated value again instead of what was typed.
        Assert.Equal("apply-a.dwg", Row(sheet, a, "100").Cells("FILE").Value)
        Dim db = Application.DocumentManager.MdiActiveDocument.Database
        db.SaveAs(a, True, db.OriginalFileVersion, db.SecurityParameters)
        ' The field code is kept, with its evaluated text. DESC keeps its colour code even though
        ' "typed" was entered.
        Assert.Equal({"apply-a.dwg", "%<\AcVar Filename>%"}, {Saved(a, "103").@text, Saved(a, "103").@field})
        Assert.Equal("{\C1;red}\Psecond", Saved(a, "104").@text)
        ' In b, the line break typed into DESC is stored as \P.
        Assert.Equal({"D-9", "x\Py"}, {Saved(b, "111").@text, Saved(b, "114").@text})
        Assert.Equal(untouched, File.ReadAllText(c))
    End Sub

    <Fact>
    Public Sub ApplyMovesTheBlockAndSetsItsDynamicProperties()
        Dim a = MakeDrawing("move", DoorDef, Door100)
        Dim sheet = Loaded("*", {a})
        Dim r = Row(sheet, a, "100")
        ' Y is left at 2 while X and Z change.
        r.Cells("~#POSITION X").Value = "3"
        r.Cells("~#POSITION Z").Value = "4"
        r.Cells("~*WIDTH").Value = "20"
        r.Cells("~*KIND").Value = "B"
        Assert.True(sheet.Apply())
        Dim ins = Saved(a, "100")
        Assert.Equal({"3", "2", "4"}, {ins.@x, ins.@y, ins.@z})
        ' Attribute 101 ends up at the reference's new position.
        Assert.Equal({"3", "2", "4"}, {Saved(a, "101").@x, Saved(a, "101").@y, Saved(a, "101").@z})
        Assert.Equal({"20", "B"}, ins.<Property>.Select(Function(p) p.@value))
        Assert.Equal({"20", "B"}, {r.Cells("~*WIDTH").Value, r.Cells("~*KIND").Value})
        ' After a successful Apply the new values become the originals, so nothing counts as
        ' modified.
        Assert.False(sheet.IsModified())
    End Sub

    <Theory>
    <InlineData("Yes", False, "N1,M1,D-2")>
    <InlineData("No", False, "N1,M1,N2")>
    <InlineData("Cancel", False, "D-1,D-1b,D-2")>
    <InlineData("Yes", True, "N1,D-1b,N2")>
    Public Sub ApplyWithHiddenRowsOrColumnsAsksFirst(answer As String, hideColumn As Boolean, expected As String)
        Dim a = MakeDrawing("confirm", DoorDef, Door100 & Door110)
        Dim sheet = Loaded("*", {a})
        Row(sheet, a, "100").Cells("NO").Value = "N1"
        Row(sheet, a, "100").Cells("NO (2)").Value = "M1"
        Row(sheet, a, "110").Cells("NO").Value = "N2"
        ' Either a row or a column is hidden before Apply, depending on hideColumn.
        If hideColumn Then sheet.DataGridView.Columns("NO (2)").Visible = False Else Row(sheet, a, "110").Visible = False
        ' Maps each answer to the Name of its button in the confirmation window, which the handler
        ' clicks.
        Dim buttons As New Dictionary(Of String, String) From {{"Yes", ResourceStrings.Bm()}, {"No", ResourceStrings.BS()}, {"Cancel", ResourceStrings.Bl()}}
        Dim result As Boolean
        Answering(Sub(f) CType(f.Controls(buttons(answer)), Button).PerformClick(), Sub() result = sheet.Apply())
        ' Apply returns False only for Cancel, which writes nothing.
        Assert.Equal(answer <> "Cancel", result)
        ' "Yes" leaves hidden cells unwritten: hidden row 110 keeps D-2, and hidden column NO (2)
        ' keeps D-1b. "No" writes the hidden cells as well.
        Assert.Equal(expected, String.Join(",", {"101", "102", "111"}.Select(Function(h) Saved(a, h).@text)))
    End Sub

    <Fact>
    Public Sub ApplyWithoutActiveDrawingShowsItsMessageAndReturnsFalse()
        Dim a = MakeDrawing("noactive", DoorDef, Door110)
        Dim sheet = Loaded("*", {a})
        ' Closing the active document without saving leaves Apply with no active drawing.
        Application.DocumentManager.MdiActiveDocument.CloseAndDiscard()
        Row(sheet, a, "110").Cells("NO").Value = "N2"
        Dim result = True, caption As String = Nothing
        Answering(Sub(f)
                      caption = f.Text
                      f.Close()
                  End Sub, Sub() result = sheet.Apply())
        Assert.False(result)
        Assert.Equal(AcadAttributeCommons.MessageBoxTitle, caption)
        Assert.Contains(ResourceStrings.NoDrawingActive(), log)
        ' The file itself is left unwritten.
        Assert.Equal("D-2", Saved(a, "111").@text)
    End Sub

    <Fact>
    Public Sub AnswersWhatTheCallerAsks()
        Dim a = MakeDrawing("query", DoorDef & "<Block name=""WINDOW""><AttDef handle=""40"" tag=""W"" text=""""/></Block>",
                            Door100 & Door110 & "<Insert handle=""120"" block=""WINDOW""><Attribute handle=""121"" tag=""W"" text=""w""/></Insert>")
        Dim bad = Path.Combine(Path.GetDirectoryName(a), "query-bad.dwg")
        File.WriteAllText(bad, "<Sheet/>")
        Dim sheet As dgvAttributesSpreadsheet = Nothing
        ' Only blocks matching "door" are loaded, and the bad file's message is closed.
        Answering(Sub(f) f.Close(), Sub() sheet = Loaded("door", {a, bad}))
        Dim r = Row(sheet, a, "100")
        Assert.Equal("door", sheet.WildCards)
        ' BlockNames() lists the matched blocks; BlockNames(True) lists every block the drawing
        ' defines. "door" matches DOOR whatever the case.
        Assert.Equal({"DOOR"}, sheet.BlockNames())
        Assert.Equal({"DOOR", "WINDOW"}, sheet.BlockNames(True))
        Assert.Equal({"DOOR"}, sheet.AllMatchedBdefNames())
        Assert.Contains(a, log)
        ' The summary counts the two DOOR references loaded.
        Assert.Contains("query.dwg: 2" & ResourceStrings.LoadedBrefs(), sums)

        Dim name As String = Nothing, dwgPath As String = Nothing, handle As String = Nothing
        ' GetRowProperties gives the drawing name without extension, plus the full path.
        sheet.GetRowProperties(r, name, dwgPath)
        Assert.Equal({"query", a}, {name, dwgPath})
        sheet.GetBrefOnRow(r, dwgPath, handle)
        Assert.Equal({a, "100"}, {dwgPath, handle})
        Assert.Equal("100", sheet.GetBrefDataOnRow(r).handle.ToString())
        ' Row 0 has no reference behind it.
        Assert.Null(sheet.GetBrefDataOnRow(sheet.DataGridView.Rows(0)))
        ' Selecting one cell is enough for its drawing to count in SelectedDwgPaths.
        r.Cells("NO").Selected = True
        Assert.Equal({a}, sheet.SelectedDwgPaths())

        Dim db = Application.DocumentManager.Open(a).Database
        Using tr = db.TransactionManager.StartTransaction()
            ' Handles are hexadecimal, so &H100 is the reference listed as "100".
            Dim bref = CType(tr.GetObject(db.GetObjectId(False, New Handle(&H100), 0), OpenMode.ForRead), BlockReference)
            ' FindRow maps a reference opened from the drawing back to its grid row.
            Assert.Same(r, sheet.FindRow(a, bref))
        End Using

        Assert.False(sheet.IsModified())
        Assert.False(sheet.IsModified_Primary())
        ' One edited cell makes both IsModified and IsModified_Primary True.
        r.Cells("NO").Value = "D-5"
        Assert.True(sheet.IsModified())
        Assert.True(sheet.IsModified_Primary())
    End Sub

    <Theory>
    <InlineData("*", "DOOR,WINDOW,WINDOW2")>
    <InlineData("win*", "WINDOW,WINDOW2")>
    <InlineData("DOOR;WINDOW?", "DOOR,WINDOW2")>
    <InlineData("window", "WINDOW")>
    Public Sub PatternsChooseTheBlocks(wcard As String, names As String)
        ' Each block has one attribute definition, T, and one reference.
        Dim blocks = String.Concat({"DOOR", "WINDOW", "WINDOW2"}.Select(Function(n) "<Block name=""" & n & """><AttDef tag=""T"" text=""""/></Block>"))
        Dim model = String.Concat({"DOOR", "WINDOW", "WINDOW2"}.Select(Function(n) "<Insert block=""" & n & """><Attribute tag=""T"" text=""t""/></Insert>"))
        Dim sheet = Loaded(wcard, {MakeDrawing("patterns", blocks, model)})
        ' ";" separates patterns, "?" matches one character and case is ignored, so "WINDOW?"
        ' takes WINDOW2 but not WINDOW. Names are sorted before comparing.
        Assert.Equal(names.Split(","c), sheet.BlockNames().OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub RepeatedTagsArePairedInOrder()
        Dim a = MakeDrawing("repeated", DoorDef, Door100)
        Dim sheet = Loaded("*", {a})
        ' NO (2) writes to the second NO attribute, 102, while the first keeps D-1.
        Row(sheet, a, "100").Cells("NO (2)").Value = "second"
        sheet.Apply()
        Assert.Equal({"D-1", "second"}, {Saved(a, "101").@text, Saved(a, "102").@text})
    End Sub

    <Fact>
    Public Sub AttDataSetValueAndChangeApplied()
        Dim a = MakeDrawing("attdata", DoorDef, Door100)
        Dim sheet = Loaded("*", {a})
        Dim atts = sheet.GetBrefDataOnRow(Row(sheet, a, "100")).attDatas
        Dim no = atts.First(Function(d) d.TagFull() = "NO")
        ' Setting the original value leaves the cell unmodified. A backslash becomes a space, and
        ' Nothing restores the original.
        no.SetValue("D-1", Nothing)
        Assert.False(no.IsModified)
        no.SetValue("a\b", Nothing)
        Assert.Equal("a b", no.Value)
        no.SetValue(Nothing, Nothing)
        Assert.Equal("D-1", no.Value)
        ' A value with a format code is kept as the edited code, and a plain value clears that
        ' code again.
        no.SetValue("{\C1;x}", Nothing)
        Assert.Equal("{\C1;x}", no.editedmtextcode)
        no.SetValue("D-7", Nothing)
        Assert.Null(no.editedmtextcode)
        ' ChangeApplied makes the current value the new original.
        no.ChangeApplied()
        Assert.False(no.IsModified)
        Assert.Equal("D-7", no.Value)

        Dim fld = atts.First(Function(d) d.TagFull() = "FILE")
        ' Passing the existing code keeps the field while the value reads "typed", and this counts
        ' as a change.
        fld.SetValue("typed", fld.editedmtextcode)
        Assert.True(fld.IsModified)
        Assert.Equal("%<\AcVar Filename>%", fld.editedmtextcode)
    End Sub

    <Fact>
    Public Sub PositionAndDynamicPropertyValuesSetAndApply()
        ' Precision is Shared and other tests change it, so the default is restored before
        ' formatting.
        dgvAttributesSpreadsheet.Precision = ResourceStrings.DefaultPrecision()
        Dim d As New AttData_Ex_Double(Nothing, 10, PositionX, False)
        Assert.Equal("10", d.Value)
        ' 1'-0 1/2" is 12 + 0.5 = 12.5 inches.
        d.SetValue("1'-0 1/2""", Nothing)
        Assert.Equal("12.5", d.Value)
        ' Setting the original 10 back clears the modified state.
        d.SetValue("10", Nothing)
        Assert.False(d.IsModified)
        d.SetValue("12.5", Nothing)
        d.ChangeApplied()
        Assert.False(d.IsModified)
        Assert.Equal(12.5, d.mDoubleValue)
        ' With Imperial on, 12.5 reads back as 1'-0 1/2".
        d.Imperial = True
        Assert.Equal("1'-0 1/2""", d.Value)

        ' The string counterpart keeps the same original, modified and apply rules, with no unit
        ' conversion.
        Dim s As New AttData_Ex_String(Nothing, "A", "Kind")
        s.SetValue("A", Nothing)
        Assert.False(s.IsModified)
        s.SetValue("B", Nothing)
        Assert.Equal("B", s.Value)
        s.SetValue(Nothing, Nothing)
        Assert.Equal("A", s.Value)
        s.SetValue("B", Nothing)
        s.ChangeApplied()
        Assert.False(s.IsModified)
        Assert.Equal("B", s.Value)
    End Sub
End Class
