' Gathers the references of one block definition into BrefData rows. It also keeps the union of
' their attribute tags and prompts, once as read and once after attribute sync. InitBrefs must run
' first, because it creates the lists and BrefDatas that AddBref, AddToLists and the enumerator
' rely on; BrefData.CloneRef also feeds rows in through AddBref. ReInit refreshes the names from
' the drawing using the stored handle, and BrefLayoutComparer orders the collected rows by layout
' tab.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace BrimeBex
' BdefData stores info of a block base ON THE BASIS OF A SINGLE BLOCK DEFINITION, ONLY!!! as if not exiting brefs
Public Class BdefData
    Implements IEnumerable
    Public parent As DwgData
    Public matched As Boolean
    Public handle As Handle

    Public BlockName As String
    Public EffectiveName As String
    Public BrefDatas As List(Of BrefData)
    Public arTags As List(Of String)
    Public arPrompts As List(Of String)
    Public arTags_Synced As List(Of String)
    Public arPrompts_Synced As List(Of String)
    ''' <summary>
    ''' Finds the definition by its stored handle; when none is found, nothing changes. A name that
    ''' differs is logged before both names are refreshed.
    ''' </summary>
    Public Sub ReInit(mDwg As AcadDrawing)
        'can not find block def by HANDLE (e.g. deleted, etc)
        Dim blockdef As BlockTableRecord = Commons2.Handent(handle.ToString, mDwg)

        If blockdef Is Nothing Then Exit Sub ' need to delete this def

        ' blockname is chnaged, may renamed
        If Me.BlockName <> blockdef.Name Then
            parent.LogMessage("Block Renamed from: " & Me.BlockName & " to: " & blockdef.Name)
        End If

        Dim bdef As New AcadBlock(blockdef, mDwg)

        BlockName = bdef.Block.Name
        EffectiveName = bdef.EffectiveName()

    End Sub


    Public Sub New(bdef As AcadBlock, dwgD As DwgData)
        ' When the spreadsheet is not active, the object stays empty, with no name, parent or
        ' handle.
        If Not dgvAttributesSpreadsheet._activated Then Exit Sub

        BlockName = bdef.Block.Name
        EffectiveName = bdef.EffectiveName()
        parent = dwgD
        handle = bdef.Block.Handle

    End Sub
    ''' <summary>Collecting all block references of the block def</summary>
    Public Sub InitBrefs(mDwg As AcadDrawing, Optional selectedIds As ObjectId() = Nothing)

        ' Fresh lists on every call, so a rescan keeps no tags or rows from the previous one.
        arTags = New List(Of String)
        arTags_Synced = New List(Of String)
        arPrompts = New List(Of String)
        arPrompts_Synced = New List(Of String)

        BrefDatas = New List(Of BrefData)

        Dim tranx = mDwg.Transaction
        Dim lockDoc As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        ' The lock is taken only when the drawing has an open document, and it is released after
        ' sorting, or when the loop fails.
        If mDwg.Document <> Nothing Then lockDoc = mDwg.Document.LockDocument
        Try
        Dim blocks As BlockTable = mDwg.Blocks(OpenMode.ForWrite)
        Dim BlockDef As BlockTableRecord = tranx.GetObject(blocks(BlockName), OpenMode.ForRead)
        Dim brefIds As ObjectIdCollection
        ' Without a selection, the definition's own reference ids are scanned. A selection is used
        ' as given and filtered below by DXF name and by owning definition, so other entities and
        ' other blocks' references are skipped.
        If selectedIds Is Nothing Then
            brefIds = BlockDef.GetBlockReferenceIds(True, True)
        Else
            brefIds = New ObjectIdCollection(selectedIds)
        End If


        Dim noNeedAttSync As Boolean = False
        Dim dotcount As Integer = 0

        For Each objId As ObjectId In brefIds

            If selectedIds IsNot Nothing AndAlso objId.ObjectClass.DxfName <> BlockReferenceDxfName Then Continue For
            ' Cancelling stops the scan but still keeps and sorts the rows collected so far.
            If dgvAttributesSpreadsheet.Canceled Then Exit For

            Dim bref As BlockReference = tranx.GetObject(objId, OpenMode.ForRead)

            Dim abref As New AcadBlockReference(bref, mDwg)

            Dim brefd As BrefData = Nothing

            If selectedIds IsNot Nothing Then
                If bref.BlockTableRecord = BlockDef.Id Then
                    brefd = New BrefData(Me, abref, noNeedAttSync)
                End If
            Else
                brefd = New BrefData(Me, abref, noNeedAttSync)
            End If

            If brefd Is Nothing Then Continue For

            ' Once a reference has no synced attributes, noNeedAttSync stays True and is passed
            ' into every later reference, so those skip the sync pass.
            If brefd.attDatasSynced.Count = 0 Then noNeedAttSync = True

            ' While references arrive with no unsynced attributes and sync is off, up to nine are
            ' added and the tenth ends the scan with a log; 25 ids, for example, report 16
            ' ignored. The first reference that does not fit sets dotcount to -1, which turns the
            ' limit off for the rest of the loop.
            If parent._quickScan Then
                If (brefd.attDatas.Count = 0 AndAlso Not dotcount < 0) And noNeedAttSync Then
                    dotcount = dotcount + 1

                    If dotcount < 10 Then
                        Me.AddBref(brefd)
                        Continue For
                    Else
                        parent.LogMessage("More than 10 block references: " & BlockName)
                        parent.LogMessage((brefIds.Count - 9).ToString & " object(s) ignored")
                        parent.LogMessage("Numbers of object msg is limited to 10.")
                        Exit For
                    End If
                End If
                dotcount = -1
            End If

            Me.AddBref(brefd)

        Next

        ' Rows on layout tabs come first in tab order, followed by rows with tab -1.
        BrefDatas.Sort(New AttributeEditor.BrefLayoutComparer)
        Finally
        If lockDoc IsNot Nothing Then lockDoc.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' References with no entries in either list are dropped.
    ''' </summary>
    Friend Sub AddBref(brefd As BrefData)
        If brefd.attDatas.Count > 0 OrElse brefd.attDatasSynced.Count > 0 Then
            BrefDatas.Add(brefd)
            AddToLists(brefd)

        End If

    End Sub
    ''' <summary>
    ''' Tags are kept in first-seen order, with each prompt at the same index, so a tag's prompt
    ''' comes from the first reference that had it.
    ''' </summary>
    Private Sub AddToLists(brefd As BrefData)

        Dim attdatas_tmp As List(Of AttData)

        attdatas_tmp = brefd.attDatas

        If attdatas_tmp IsNot Nothing Then

            For Each att In attdatas_tmp
                If Not arTags.Contains(att.TagFull) Then
                    arTags.Add(att.TagFull)
                    arPrompts.Add(att.prompt)
                End If
            Next
        End If

        attdatas_tmp = brefd.attDatasSynced

        If attdatas_tmp IsNot Nothing Then

            For Each att In attdatas_tmp
                If Not arTags_Synced.Contains(att.TagFull) Then
                    arTags_Synced.Add(att.TagFull)
                    arPrompts_Synced.Add(att.prompt)
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Walks BrefDatas, which is Nothing until InitBrefs runs.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator _
       Implements System.Collections.IEnumerable.GetEnumerator
        Return BrefDatas.GetEnumerator()
    End Function

End Class

End Namespace

Namespace AttributeEditor
''' <summary>
''' Orders rows by layoutTab with -1 last, and equal tabs compare as 0. For example, tabs 2, -1, 1
''' sort as 1, 2, -1.
''' </summary>
Friend Class BrefLayoutComparer
    Inherits Comparer(Of BrimeBex.BrefData)
    Public Overrides Function Compare(ByVal x As BrimeBex.BrefData, ByVal y As BrimeBex.BrefData) _
    As Integer
        If x.layoutTab = y.layoutTab Then Return 0
        If x.layoutTab = -1 Then Return 1
        If y.layoutTab = -1 Then Return -1

        If x.layoutTab < y.layoutTab Then
            Return -1
        Else
            Return 1
        End If
    End Function
End Class

End Namespace
