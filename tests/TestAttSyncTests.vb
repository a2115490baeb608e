Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports BrimeBex

' TestAttSync (TestCommands) and the rules of AcadAttributeCommons it rests on.
Public Class TestAttSyncTests
    ' A door on a locked layer: NO is missing, FILE holds a field, WIDTH is not in the definition.
    Private Function DoorDrawing(name As String) As Database
        ' Handle 30 names the NO definition for the prompt test; MAKER is constant, so the sync
        ' expects no MAKER on the reference, WIDTH dropped and NO added with the definition's text
        ' 0.
        Return Open(name, "<AttDef handle=""30"" tag=""NO"" text=""0""/><AttDef tag=""FILE"" text=""-""/><AttDef tag=""MAKER"" text=""ACME"" constant=""true""/>",
            "<Insert handle=""100"" block=""DOOR"" layer=""LOCKED""><Attribute tag=""FILE"" field=""%&lt;\AcVar Filename&gt;%""/><Attribute tag=""WIDTH"" text=""900""/></Insert>",
            "<Layer name=""LOCKED"" locked=""true""/>")
    End Function

    <Fact>
    Public Sub TestAttSyncRebuildsThePickedReferenceFromItsDefinition()
        Dim db = DoorDrawing("attsync-job")
        Pick("100")
        ' Attributes come out in definition order. FILE keeps its field, whose displayed text is
        ' the drawing's file name, so Atts prints both the text and the code.
        Assert.Equal("NO=0;FILE=attsync-job.dwg %<\AcVar Filename>%", Atts(db, &H100))
        ' The command does its work on the locked layer and leaves that layer locked afterwards.
        Assert.True(Locked(db, &H100))
    End Sub

    <Fact>
    Public Sub AnEmptyAnswerChangesNothing()
        Dim db = DoorDrawing("attsync-none")
        Dim before = Atts(db, &H100)
        ' The definition 30 is no block reference: it is refused and the prompt asks again.
        Pick("30" & vbLf)
        Assert.Equal(before, Atts(db, &H100))
    End Sub

    <Fact>
    Public Sub RepeatedTagsPairInOrder()
        Dim db = Open("attsync-repeated", "<AttDef tag=""NO"" text=""n1""/><AttDef tag=""NO"" text=""n2""/>",
            "<Insert handle=""100"" block=""DOOR""><Attribute tag=""NO"" text=""a""/><Attribute tag=""NO"" text=""b""/><Attribute tag=""NO"" text=""c""/></Insert>" &
            "<Insert handle=""110"" block=""DOOR""><Attribute tag=""NO"" text=""x""/></Insert>")
        Sync(db, &H100)
        Sync(db, &H110)
        ' Repeated tags pair by occurrence: the two definitions take a and b, and the third NO (c)
        ' has no definition left, so it is removed.
        Assert.Equal("NO=a;NO=b", Atts(db, &H100))
        ' Reference 110 has only one NO. The first definition pairs with x, and the second is
        ' added with its own text n2.
        Assert.Equal("NO=x;NO=n2", Atts(db, &H110))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub KeepExistingFoundKeepsTheMatchedAttributeElseRebuildsItWithItsText(keep As Boolean)
        Dim db = Open("attsync-keep", "<AttDef tag=""NO"" text=""0""/><AttDef tag=""FILE"" text=""-""/>",
            "<Insert handle=""100"" block=""DOOR""><Attribute handle=""101"" tag=""NO"" text=""a""/></Insert>")
        Sync(db, &H100, keep)
        ' The text is the same either way: a kept attribute keeps a, and a rebuilt one copies a;
        ' the missing FILE is added with "-".
        Assert.Equal("NO=a;FILE=-", Atts(db, &H100))
        ' Only keep decides whether the matched attribute 101 survives or is erased and replaced.
        Assert.Equal(keep, Not Id(db, &H101).IsErased)
    End Sub

    <Fact>
    Public Sub ConstantDefinitionsAreSkipped()
        Dim db = Open("attsync-constant", "<AttDef tag=""MAKER"" text=""ACME"" constant=""true""/><AttDef tag=""NO"" text=""0""/>",
            "<Insert handle=""100"" block=""DOOR""><Attribute tag=""MAKER"" text=""old""/><Attribute tag=""NO"" text=""a""/></Insert>")
        Sync(db, &H100)
        ' The constant MAKER definition is skipped, so the reference's MAKER attribute, holding
        ' "old", is not kept.
        Assert.Equal("NO=a", Atts(db, &H100))
    End Sub

    <Fact>
    Public Sub LockedLayersAreUnlockedForTheWorkAndLockedAgain()
        ' The reference's layer L1 and an extra attribute's layer L2 are locked; the definition's layer 0 is not.
        Dim db = Open("attsync-locked", "<AttDef handle=""30"" tag=""NO"" text=""0""/>",
            "<Insert handle=""100"" block=""DOOR"" layer=""L1""><Attribute tag=""NO"" text=""a""/><Attribute handle=""102"" tag=""X"" text=""x"" layer=""L2""/></Insert>",
            "<Layer name=""L1"" locked=""true""/><Layer name=""L2"" locked=""true""/>")
        Sync(db, &H100)
        ' X has no definition and is removed, yet its layer L2 must still be unlocked for that.
        Assert.Equal("NO=a", Atts(db, &H100))
        Assert.True(Locked(db, &H100))
        Assert.True(Locked(db, &H102))
        ' Layer 0 was never locked, so the command does not lock it afterwards.
        Assert.False(Locked(db, &H30))
    End Sub

    <Fact>
    Public Sub FindAttributeDefPairsRepeatedTagsByOccurrence()
        Dim db = Open("attsync-find", "<AttDef handle=""30"" tag=""A"" text=""k"" constant=""true""/><AttDef handle=""31"" tag=""A""/><AttDef tag=""C""/><AttDef handle=""33"" tag=""A""/>",
            "<Insert handle=""100"" block=""DOOR""><Attribute handle=""101"" tag=""A""/><Attribute handle=""102"" tag=""B""/><Attribute handle=""103"" tag=""A""/></Insert>" &
            "<Insert handle=""110"" block=""DOOR""><Attribute handle=""111"" tag=""A""/></Insert>")
        Using tr = db.TransactionManager.StartTransaction()
            Dim bref As BlockReference = tr.GetObject(Id(db, &H100), OpenMode.ForRead)
            ' Every lookup is made against reference 100, whatever attribute is passed.
            Dim find = Function(h As Long) AcadAttributeCommons.FindAttributeDef(tr.GetObject(Id(db, h), OpenMode.ForRead), bref, New Toolbox.AcadDrawing(db, tr))
            ' The first A on the reference maps to 31, not 30, because the constant definition 30
            ' is passed over.
            Assert.Same(tr.GetObject(Id(db, &H31), OpenMode.ForRead), find(&H101))
            ' The second A maps to the second non-constant A definition, 33; definition C in
            ' between does not count.
            Assert.Same(tr.GetObject(Id(db, &H33), OpenMode.ForRead), find(&H103))
            Assert.Null(find(&H102))
            ' Attribute 111 belongs to reference 110, not to bref, so no definition is found for
            ' it.
            Assert.Null(find(&H111))
        End Using
    End Sub

    <Theory>
    <InlineData("a\Pb", "a Pb")>
    <InlineData("end\", "end ")>
    <InlineData("a\\Pb", "a \Pb")>
    <InlineData("x\Ny", "x\Ny")>
    <InlineData("", "")>
    Public Sub SanitizeEscapeSequencesBlanksBackslashesExceptBeforeN(s As String, expected As String)
        Assert.Equal(expected, AcadAttributeCommons.SanitizeEscapeSequences(s))
    End Sub

    <Theory>
    <InlineData("a %<x>% b", True, False)>
    <InlineData(">% before %<", False, False)>
    <InlineData("100% <ok>", False, False)>
    <InlineData("{\FArial;x} %<y>%", True, True)>
    <InlineData("\H2x;big", False, True)>
    <InlineData("a\~b", False, True)>
    <InlineData("\Kgone", False, True)>
    <InlineData("first\Psecond", False, False)>
    <InlineData(Nothing, False, False)>
    Public Sub TextStringHasFieldsAndHasFormat(text As String, fields As Boolean, format As Boolean)
        Assert.Equal(fields, AcadAttributeCommons.TextStringHasFields(text))
        Assert.Equal(format, AcadAttributeCommons.TextStringHasFormat(text))
    End Sub

    Private Function Open(name As String, defs As String, model As String, Optional layers As String = "") As Database
        Reset()
        Return Application.DocumentManager.Open(MakeDrawing(name, "<Block name=""DOOR"">" & defs & "</Block>", model, layers)).Database
    End Function

    ' Answers the stand-in editor's prompt through standard input.
    Private Sub Pick(answer As String)
        ' Each Pick replaces standard input with a reader holding exactly this answer plus a line
        ' end.
        Console.SetIn(New StringReader(answer & vbLf))
        TestCommands.TestAttSync()
    End Sub

    Private Sub Sync(db As Database, handle As Long, Optional keep As Boolean = False)
        Using tr = db.TransactionManager.StartTransaction()
            Dim bref As BlockReference = tr.GetObject(Id(db, handle), OpenMode.ForRead)
            AcadAttributeCommons.AttributesSYNC(tr.GetObject(bref.BlockTableRecord, OpenMode.ForRead), bref, tr, keep)
            ' Commit is needed because Atts reads in its own transaction, and a transaction
            ' disposed without commit discards the changes.
            tr.Commit()
        End Using
    End Sub

    Private Function Id(db As Database, handle As Long) As ObjectId
        ' The handles in the drawing markup match these hex literals, and no object is created for
        ' a handle that is not there.
        Return db.GetObjectId(False, New Handle(handle), 0)
    End Function

    ' The reference's attributes as TAG=text, with the field code after the text where one is set.
    Private Function Atts(db As Database, handle As Long) As String
        Using tr = db.TransactionManager.StartTransaction()
            Dim bref As BlockReference = tr.GetObject(Id(db, handle), OpenMode.ForRead)
            ' Erased ids are skipped, so attributes the sync removed do not appear. A field code
            ' is appended only when it differs from the displayed text.
            Return String.Join(";", From aId As ObjectId In bref.AttributeCollection Where Not aId.IsErased
                                    Let a = DirectCast(tr.GetObject(aId, OpenMode.ForRead), AttributeReference)
                                    Select a.Tag & "=" & a.TextString & If(a.getTextWithFieldCodes() = a.TextString, "", " " & a.getTextWithFieldCodes()))
        End Using
    End Function

    Private Function Locked(db As Database, handle As Long) As Boolean
        Using tr = db.TransactionManager.StartTransaction()
            ' The open-erased flag lets tests check the layer of an attribute that the sync has
            ' already erased, such as 102.
            Dim ent As Entity = tr.GetObject(Id(db, handle), OpenMode.ForRead, True)
            Return DirectCast(tr.GetObject(ent.LayerId, OpenMode.ForRead), LayerTableRecord).IsLocked
        End Using
    End Function
End Class
