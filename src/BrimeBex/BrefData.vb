' Models one block reference, or a multileader with block attributes, as a row of AttData entries.
' The row holds attributes as read, attributes after syncing with the definition, position X, Y, Z
' and dynamic properties. The public constructors read the drawing through Init, which also
' records the layout and tab order. CloneRef makes a copy with a zero handle that shares the
' parent, points back to the first original row and registers itself with the parent BdefData.
' Dynamic property entries get tags made by DynamicPropTag, and the entry classes strip them back
' for Apply.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry


Namespace BrimeBex

Public Class BrefData
    Implements IEnumerable
    Public ReadOnly Property parent As BdefData
    ''' <summary>
    ''' Set only on clones, and always to the first original, so a clone of a clone still points to
    ''' the row read from the drawing. AssignHandle clears it.
    ''' </summary>
    Private mSource As BrefData
    Private mHandle As Handle

    Friend Function GetSource() As BrefData
        Return mSource
    End Function

    Private Sub SetSource(value As BrefData)
        mSource = value
    End Sub

    Public Property handle As Handle
        Get
            Return mHandle
        End Get
        Private Set(value As Handle)
            mHandle = value
        End Set
    End Property
    ''' <summary>
    ''' Gives a clone a real handle and ends its link to the source row.
    ''' </summary>
    Friend Sub AssignHandle(newHandle As Handle)
        SetSource(Nothing)
        handle = newHandle
    End Sub

    Public ReadOnly Property isLeader As Boolean
    Public attDatas As List(Of AttData)
    Public attDatasSynced As List(Of AttData)
    Public Position As Point3d

    Public Const positionXTag As String = "~*Position X"
    Public Const positionYTag As String = "~*Position Y"
    Public Const positionZTag As String = "~*Position Z"

    Public Shared Function DynamicPropTag(propname As String) As String
        Return ASTERIX & propname
    End Function

    ''' <summary>
    ''' Drops the first two characters, whatever they are; a tag shorter than two characters makes
    ''' Substring throw.
    ''' </summary>
    Public Shared Function TagFromDynamicProp(tag As String) As String
        Return tag.Substring(2)
    End Function

    Public Shared Function IsDynPropTag(tag As String) As Boolean
        Return tag.StartsWith(ASTERIX)
    End Function

    Public ReadOnly Property BlockName As String
        Get
            If parent Is Nothing Then Return vbNullString
            Return parent.BlockName
        End Get
    End Property

    Public ReadOnly Property EffectiveName As String
        Get
            If parent Is Nothing Then Return vbNullString
            Return parent.EffectiveName
        End Get
    End Property
    Friend Function HasSource() As Boolean
        Return GetSource() IsNot Nothing
    End Function
    Public layout As String = vbNullString
    ''' <summary>
    ''' Stays -1 unless Init finds that the owner is a layout; the comparer sorts -1 last.
    ''' </summary>
    Public layoutTab As Integer = -1
    ''' <summary>For clone</summary>
    Private Sub New(brefD As BrefData)
        If Not dgvAttributesSpreadsheet._activated Then Exit Sub
        parent = brefD.parent
        handle = New Handle(0)
        attDatas = New List(Of AttData)
        attDatasSynced = attDatas

        If brefD.HasSource() Then
            SetSource(brefD.GetSource())
        Else
            SetSource(brefD)
        End If
        layout = brefD.layout
        layoutTab = brefD.layoutTab

        Position = brefD.Position

        isLeader = GetSource().isLeader

        For Each att_ As AttData In brefD.attDatas

            attDatas.Add(att_.CloneFor(Me))
        Next

    End Sub

    ''' <summary>
    ''' The clone goes through parent.AddBref, so it is listed only if it has at least one entry.
    ''' </summary>
    Friend Function CloneRef() As BrefData
        Dim newBref = New BrefData(Me)
        parent.AddBref(newBref)
        Return newBref
    End Function

    ''' <summary>
    ''' Reads the reference's entries via Init; an inactive spreadsheet leaves the lists Nothing.
    ''' </summary>
    Public Sub New(iParent As BdefData, abref As AcadBlockReference, Optional noneedAttSync As Boolean = False)
        If Not dgvAttributesSpreadsheet._activated Then Exit Sub
        parent = iParent
        handle = abref.BlockReference.Handle

        attDatas = New List(Of AttData)
        attDatasSynced = New List(Of AttData)

        Init(abref, noneedAttSync)

    End Sub


    ''' <summary>
    ''' attdefs, textstrings and textcodestrings are read in parallel by index, so both text lists
    ''' need at least as many items as attdefs. Each entry goes into both lists, and repeated tags
    ''' are counted as in Init: tags A, B, A give counts 1, 1, 2.
    ''' </summary>
    Public Sub New(iParent As BdefData, leader As MLeader, attdefs As List(Of ObjectId), textstrings As List(Of String), tran As Transaction, textcodestrings As List(Of String))

        parent = iParent
        handle = leader.Handle
        isLeader = True

        attDatas = New List(Of AttData)
        attDatasSynced = New List(Of AttData)

        Dim n As Integer = 0

        Dim aList As New List(Of String)

        Dim tagname As String

        For Each objId As ObjectId In attdefs

            Dim textstring As String = textstrings(n)
            Dim mtextcode As String = textcodestrings(n)

            Dim attdef As AttributeDefinition = TryCast(tran.GetObject(objId, OpenMode.ForRead), AttributeDefinition)

            tagname = attdef.Tag.ToUpper()

            Dim counttags As Integer = 0

            aList.Add(tagname)

            For Each tg As String In aList
                If tg = tagname Then counttags = counttags + 1

            Next
            Dim firstatt As New AttData(attdef, Me, counttags, textstring, mtextcode)

            attDatas.Add(firstatt)
            attDatasSynced.Add(firstatt)
            n = n + 1

        Next
        ' Only the layout is read here, so multileader rows get no position or dynamic property
        ' entries.
        Init(leader, tran)
    End Sub
    ''' <summary>
    ''' Pass 1 reads the attributes as they are into attDatas. Pass 2 syncs them with the definition
    ''' through AttributesSYNC and reads again into attDatasSynced. noNeedAttSync skips pass 2,
    ''' leaving attDatasSynced without attribute entries.
    ''' </summary>
    Private Sub Init(abref As AcadBlockReference, Optional noNeedAttSync As Boolean = False)

        Dim mDwg = abref.Drawing
        Dim tranx = mDwg.Transaction

        Dim blockdef As BlockTableRecord = Nothing
        blockdef = tranx.GetObject(mDwg.Blocks(OpenMode.ForRead)(BlockName), OpenMode.ForRead)

        Dim doubleAtt As AttData_Ex_Double

        For ii As Integer = 1 To 2

            If noNeedAttSync AndAlso ii = 2 Then Exit For
            If ii = 2 Then AcadAttributeCommons.AttributesSYNC(blockdef, abref.BlockReference, tranx, False)

            Dim attColl As AttributeCollection = Nothing

            attColl = abref.BlockReference.AttributeCollection

            Dim aList As New List(Of String)
            Dim tagname As String

            For Each objId As ObjectId In attColl

                If objId.IsErased Then Continue For

                Dim aref As AttributeReference = tranx.GetObject(objId, OpenMode.ForRead)

                Dim attdef As AttributeDefinition = AcadAttributeCommons.FindAttributeDef(aref, abref.BlockReference, mDwg)

                tagname = aref.Tag.ToUpper()

                Dim counttags As Integer = 0
                ' counttags counts this tag among the tags seen so far in the current pass, which
                ' makes repeated tags distinct in TagFull.
                aList.Add(tagname)
                Dim att As AttData
                For Each tg As String In aList
                    If tg = tagname Then counttags = counttags + 1
                Next

                ' Without a matching definition, the prompt is empty.
                If attdef = Nothing Then
                    att = New AttData(aref, Me, counttags, vbNullString, mDwg)
                Else
                    att = New AttData(aref, Me, counttags, attdef.Prompt, mDwg)

                End If
                If ii = 1 Then
                    attDatas.Add(att)
                Else
                    attDatasSynced.Add(att)
                End If

            Next

        Next

        Position = abref.BlockReference.Position

        Init(abref.BlockReference, tranx)
        If attDatas.Count > 0 OrElse attDatasSynced.Count > 0 Then

            ' For each tag whose unsynced entry has fields, the synced entry takes the unsynced
            ' Value as its base. This keeps the field result that was shown before the sync.
            For Each att_s As AttData In attDatasSynced
                For Each att_ As AttData In attDatas
                    If att_s.TagFull = att_.TagFull AndAlso att_.hasFields Then
                        att_s.SetBaseValue(att_.Value)
                    End If
                Next
            Next
        End If

        ' Each position entry is inserted at index 0, so adding Z, then Y, then X leaves X, Y, Z
        ' at indices 0, 1, 2, ahead of the attributes.
        doubleAtt = New AttData_Ex_Double(Me, Position.Z, PositionZ, dgvAttributesSpreadsheet.Imperial)
        Add2Attlist(doubleAtt, True)

        doubleAtt = New AttData_Ex_Double(Me, Position.Y, PositionY, dgvAttributesSpreadsheet.Imperial)
        Add2Attlist(doubleAtt, True)

        doubleAtt = New AttData_Ex_Double(Me, Position.X, PositionX, dgvAttributesSpreadsheet.Imperial)
        Add2Attlist(doubleAtt, True)

        If abref.BlockReference.IsDynamicBlock Then

            ' BlockOrientation is skipped. Distances become numeric entries with the spreadsheet's
            ' unit setting and any allowed values, and angles become numeric entries with no unit
            ' setting. Unitless values become text entries with allowed values, and other unit
            ' types get no entry.
            For Each dynPr As DynamicBlockReferenceProperty In abref.BlockReference.DynamicBlockReferencePropertyCollection
                If dynPr.PropertyName = BlockOrientation Then Continue For
                If dynPr.UnitsType = DynamicBlockReferencePropertyUnitsType.Distance Then
                    doubleAtt = New AttData_Ex_Double(Me, DirectCast(dynPr.Value, Double), dynPr.PropertyName, dgvAttributesSpreadsheet.Imperial)
                    Dim valueList() = dynPr.GetAllowedValues
                    If valueList IsNot Nothing AndAlso valueList.Length <> 0 Then
                        doubleAtt.AllowedValues.AddRange(dynPr.GetAllowedValues)
                    End If
                    Add2Attlist(doubleAtt)

                ElseIf dynPr.UnitsType = DynamicBlockReferencePropertyUnitsType.Angular Then
                    doubleAtt = New AttData_Ex_Double(Me, DirectCast(dynPr.Value, Double), dynPr.PropertyName)

                    Add2Attlist(doubleAtt)

                ElseIf dynPr.UnitsType = DynamicBlockReferencePropertyUnitsType.NoUnits Then
                    Dim stringAtt As New AttData_Ex_String(Me, dynPr.Value.ToString, dynPr.PropertyName)
                    Dim valueList() = dynPr.GetAllowedValues
                    If valueList IsNot Nothing AndAlso valueList.Length <> 0 Then
                        stringAtt.AllowedValues.AddRange(dynPr.GetAllowedValues)
                    End If
                    Add2Attlist(stringAtt)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Dynamic properties get the DynamicPropTag prefix and DynPrPrompt and are appended to both
    ''' lists. Position entries keep their tag and are inserted at the front.
    ''' </summary>
    Private Sub Add2Attlist(att As AttData, Optional isOrdinary As Boolean = False)


        If Not isOrdinary Then
            att.tag = DynamicPropTag(att.tag)
            att.prompt = DynPrPrompt
            attDatas.Add(att)
            attDatasSynced.Add(att)
        Else
            ' Insert Special parameters to 0,1,2 index
            attDatas.Insert(0, att)
            attDatasSynced.Insert(0, att)


        End If

    End Sub

    ''' <summary>
    ''' An entity owned by a layout gets layout text made of LayoutTabPrefix, the layout name and a
    ''' closing parenthesis, plus the tab order. For an entity owned by another block record, layout
    ''' is that owner's block name and layoutTab stays -1.
    ''' </summary>
    Private Sub Init(ent As Entity, tranx As Transaction)
        Dim brefDef As BlockTableRecord = tranx.GetObject(ent.BlockId, OpenMode.ForRead)

        If brefDef.IsLayout Then
            Dim layoutRecord As Layout = tranx.GetObject(brefDef.LayoutId, OpenMode.ForRead)
            layout = LayoutTabPrefix & layoutRecord.LayoutName & ")"
            layoutTab = layoutRecord.TabOrder
        Else
            layout = ent.BlockName
        End If

    End Sub
    ''' <summary>
    ''' Enumerates attDatas only, which holds the entries as read before sync.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator _
   Implements IEnumerable.GetEnumerator

        Return attDatas.GetEnumerator()

    End Function

End Class

End Namespace
