' Keeps one DwgData per drawing path in the shared DwgDataCollection and moves attribute data
' between drawings and the spreadsheet grid. LoadDrawing creates or reuses an instance and calls
' LoadBlocks, which opens the drawing, builds definitions through LoadBdefs, fills their
' references and closes again without saving. LoadFromSpreadSheet later copies edited cells into
' each reference's AttData. Apply reopens the drawing, writes those values in one transaction,
' blanks and restores affected attribute texts, then closes, saving hidden databases. bDatabase,
' bDocument and bDocumentLock hold values only between OpenDrawing and CloseDrawing, so
' database-reading methods depend on that pairing.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Text.RegularExpressions
Imports System.IO

Namespace BrimeBex

Partial Public Class DwgData

#Region "public methods"

    ''' <summary>
    ''' The Optional default here is False, so callers that omit it also load hidden rows and
    ''' columns, unlike LoadFromDataGrid's own default of True.
    ''' </summary>
    Public Shared Sub LoadFromSpreadSheet(dgv As dgvAttributesSpreadsheet, Optional visibleonly As Boolean = False)
        For Each iDwgData As DwgData In DwgDataCollection.Values
            iDwgData.LoadFromDataGrid(dgv, visibleonly)
        Next
    End Sub

    ''' <summary>
    ''' For each reference of a matched definition, finds its grid row in mRows and copies each
    ''' attribute cell into the matching AttData of both the plain and synced lists. With
    ''' visibleonly, hidden columns, and references without a visible row, get their values set to
    ''' Nothing instead.
    ''' </summary>
    Private Sub LoadFromDataGrid(ByVal dgv As dgvAttributesSpreadsheet, Optional visibleonly As Boolean = True)

        If errorOpen Then
            Return
        End If

        For Each bdefData As BdefData In BdefDataCollection.Values


            If Not bdefData.matched OrElse bdefData.BrefDatas Is Nothing OrElse bdefData.BrefDatas.Count = 0 Then
                Continue For
            End If
            For Each brefData As BrefData In bdefData.BrefDatas

                Dim matchingrow As DataGridViewRow = Nothing

                For Each row As DataGridViewRow In mRows
                    ' Row index 0 is never treated as a block row.
                    If row.Index < 1 Then
                        Continue For
                    End If

                    'Do not search on thise rows
                    If visibleonly AndAlso Not row.Visible Then
                        Continue For
                    End If

                    Dim cellHandle As String = row.Cells(dgvAttributesSpreadsheet.ColIDs.Handle).Value.ToString
                    If brefData.HasSource() Then

                        ' A reference with a source only gets its own entity in ApplyBrefData. Its
                        ' row is therefore found by the BrefData object kept in the handle cell's
                        ' Tag rather than by handle text.
                        If row.Cells(dgvAttributesSpreadsheet.ColIDs.Handle).Tag IsNot brefData Then
                            Continue For
                        End If
                        matchingrow = row

                    Else
                        If cellHandle = brefData.handle.ToString Then
                            'Also match path in case there are multiple matches of the same handle
                            If row.Cells(dgvAttributesSpreadsheet.ColIDs.Path).Tag.ToString = dwgPath Then

                                matchingrow = row

                            End If
                        End If
                    End If
                    'Only first time
                    If matchingrow IsNot Nothing Then
                        Exit For
                    End If

                Next

                If matchingrow IsNot Nothing Then

                    ' Both lists are visited in turn. They are held as Object and read back as
                    ' List(Of AttData).
                    Dim lists As New List(Of Object)

                    lists.Add(brefData.attDatas)
                    lists.Add(brefData.attDatasSynced)

                    For Each iList As List(Of AttData) In lists

                        For Each attData As AttData In iList
                            Try
                                ' Cells are found by column name, which is the AttData's full tag.
                                ' A tag with no column throws, and the empty Catch skips that
                                ' attribute.
                                Dim cell As DataGridViewCell = matchingrow.Cells(attData.TagFull())
                                ' Cells without a Tag are left out of the copy.
                                If cell.Tag Is Nothing Then Continue For
                                Dim column As DataGridViewColumn = dgv.DataGridView.Columns(cell.ColumnIndex)
                                If Not column.Visible And visibleonly Then
                                    attData.SetValue(Nothing, Nothing)
                                Else
                                    attData.LoadFromCell(cell)
                                End If

                            Catch
                            End Try
                        Next

                    Next

                Else
                    ' With visibleonly, a reference whose row is hidden or missing has all its
                    ' values set to Nothing.
                    If visibleonly Then
                        Dim lists As New List(Of Object)

                        lists.Add(brefData.attDatas)
                        lists.Add(brefData.attDatasSynced)

                        For Each iList As List(Of AttData) In lists
                            For Each attData As AttData In iList
                                attData.SetValue(Nothing, Nothing)
                            Next
                        Next
                    End If
                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Returns True on the first matched reference that either has a source, and so still needs a
    ''' new entity, or holds a modified AttData in the list chosen by ATTSYNC. Returns False when
    ''' the drawing failed to open.
    ''' </summary>
    Public Function IsModified(ATTSYNC As Boolean) As Boolean
        If errorOpen Then
            Return False
        End If

        For Each bdefData As BdefData In BdefDataCollection.Values
            If Not bdefData.matched Then
                Continue For
            End If

            If bdefData.BrefDatas Is Nothing Then
                Continue For
            End If

            For Each iBrefData As BrefData In bdefData.BrefDatas
                If iBrefData.HasSource() Then
                    Return True
                End If

                Dim attDatas As List(Of AttData)
                If ATTSYNC Then
                    attDatas = iBrefData.attDatasSynced
                Else
                    attDatas = iBrefData.attDatas
                End If
                For Each attData As AttData In attDatas
                    If attData.IsModified Then
                        Return True
                    End If
                Next
            Next
        Next


        Return False
    End Function


    ''' <summary>
    ''' Dictionary.Remove returns False for an unknown path, and the empty Catch absorbs any
    ''' exception, such as one for a Nothing key. Unlike Clear, this does not call ClearMemory.
    ''' </summary>
    Public Shared Sub Remove(dwgPath As String)
        Try
            DwgDataCollection.Remove(dwgPath)
        Catch
        End Try

    End Sub

    Public Shared Sub Remove(dwglist As List(Of String))
        For Each iDwg As String In dwglist
            Remove(iDwg)
        Next

    End Sub

    ''' <summary>
    ''' Dropping the entries first makes LoadDrawing build new instances with a Nothing
    ''' BdefDataCollection, so definitions are read again. The defaults apply, so mleader searching
    ''' is off for these reloads.
    ''' </summary>
    Public Shared Sub ReLoadDrawings(dwglist As List(Of String), wcbnames As String())

        Remove(dwglist)

        For Each iDwg As String In dwglist
            LoadDrawing(iDwg, wcbnames, True)
        Next

    End Sub

    ''' <summary>
    ''' Clears each instance's data before emptying the registry, so references still held elsewhere
    ''' see empty collections.
    ''' </summary>
    Public Shared Sub Clear()

        For Each iDwg As DwgData In DwgDataCollection.Values
            iDwg.ClearMemory()
        Next

        DwgDataCollection.Clear()
    End Sub

    Public Shared Function Contains(dwgPath As String) As Boolean
        Return DwgDataCollection.ContainsKey(dwgPath)
    End Function

    ''' <summary>
    ''' An existing instance is reused, but its mleader flags come only from the constructor, so
    ''' searchMleader and MleaderAll take effect only for a new path. quickScan and reuseDwg are
    ''' replaced on every call, and with wcbnames Nothing nothing is loaded. When the spreadsheet is
    ''' not activated, the constructor returns early and the returned object is neither registered
    ''' nor given a path.
    ''' </summary>
    Public Shared Function LoadDrawing(idwgPath As String,
                                       wcbnames As String(),
                                       Optional quickScan As Boolean = True,
                                       Optional searchMleader As Boolean = False,
                                       Optional MleaderAll As Boolean = False,
                                       Optional ss_objIds As ObjectId() = Nothing,
                                       Optional reuseDwg As AcadDrawing = Nothing) As DwgData

        Dim idwgData As DwgData
        If DwgDataCollection.ContainsKey(idwgPath) Then
            idwgData = DwgDataCollection(idwgPath)
        Else
            idwgData = New DwgData(idwgPath, searchMleader, MleaderAll)
        End If
        idwgData._quickScan = quickScan
        idwgData._reuseDwg = reuseDwg

        If wcbnames IsNot Nothing Then
            idwgData.LoadBlocks(wcbnames, ss_objIds)
        End If

        Return idwgData

    End Function

    ''' <summary>
    ''' Grid rows that LoadFromDataGrid searches for this drawing's references. ClearMemory sets it
    ''' to Nothing.
    ''' </summary>
    Public mRows As New List(Of DataGridViewRow)

#End Region

#Region "constructors"

    Private Sub New(dwgPath As String, Optional searchMleader As Boolean = False, Optional MleaderAll As Boolean = False)
        If Not dgvAttributesSpreadsheet._activated Then
            Return
        End If

        Me.dwgPath = dwgPath

        ' Dictionary.Add throws on a path already present, which is why LoadDrawing tests
        ' ContainsKey before constructing.
        DwgDataCollection.Add(dwgPath, Me)

        ' The flag is shared, so the shared events get these handlers once per process, not once
        ' per drawing.
        If Not _handlersAdded Then
            AddHandler Log, AddressOf OnLog
            AddHandler LogSumOnDrawing, AddressOf OnLogSumOnDrawing
            _handlersAdded = True
        End If

        _searchMleader = searchMleader

        _mleaderAll = MleaderAll

    End Sub

#End Region

#Region "shared methods"
    Private Shared Sub OnLog(logtext As String, critical As Boolean)
    End Sub
    Private Shared Sub OnLogSumOnDrawing(dwgpath As String, msg As String)
    End Sub
#End Region

#Region "instance methods"

    ''' <summary>
    ''' Decides whether the drawing must be opened at all. On a re-load, the existing definitions
    ''' are re-matched against the new patterns. The drawing is then opened only when some matched
    ''' definition has no references loaded yet, or when the catch-all case applies.
    ''' </summary>
    Private Sub LoadBlocks(wcbnames As String(),
                  Optional ss_objIds As ObjectId() = Nothing)

        If errorOpen Then
            Return
        End If

        Dim matched As Boolean = False
        Dim completematch As Boolean = False
        If Me.BdefDataCollection IsNot Nothing Then
            For Each kvp As KeyValuePair(Of String, BdefData) In Me.BdefDataCollection
                For Each wcbname As String In wcbnames
                    ' A pattern containing defaultBlock_char becomes a substring test on the
                    ' upper-cased effective name, after that character is replaced with
                    ' defaultBlock. Any other pattern needs an equal name, ignoring case.
                    If wcbname.Contains(cs_DwgData.defaultBlock_char) Then
                        If kvp.Value.EffectiveName.ToUpper.Trim.Contains(wcbname.Replace(cs_DwgData.defaultBlock_char, cs_DwgData.defaultBlock).ToUpper.Trim) Then
                            matched = True
                            kvp.Value.matched = True
                            If kvp.Value.BrefDatas Is Nothing Then
                                completematch = True
                            End If
                            ' The first fitting pattern stops the inner loop, and each non-fitting
                            ' pattern sets False. So a definition ends up matched if any pattern
                            ' fits and unmatched otherwise.
                            Exit For
                        Else
                            kvp.Value.matched = False
                        End If


                    Else
                        If kvp.Value.EffectiveName.Equals(wcbname, StringComparison.InvariantCultureIgnoreCase) Then
                            matched = True
                            kvp.Value.matched = True
                            If kvp.Value.BrefDatas Is Nothing Then
                                completematch = True
                            End If
                            Exit For
                        Else
                            kvp.Value.matched = False
                        End If
                    End If
                Next
            Next

            ' Example: DOOR is already loaded and WINDOW is known but not loaded. Patterns
            ' {WINDOW} leave DOOR unmatched and WINDOW matched with BrefDatas Nothing, so
            ' completematch is True and only WINDOW is read. Patterns {DOOR} give completematch
            ' False and return without opening the drawing.
            If Not matched Then
                ' When nothing fit and the first pattern is exactly defaultBlock_char, every
                ' definition is marked matched and loading goes on even if all were already
                ' loaded.
                If wcbnames.First.Equals(cs_DwgData.defaultBlock_char) Then
                    matched = True

                    For Each kvp As KeyValuePair(Of String, BdefData) In Me.BdefDataCollection
                        kvp.Value.matched = True
                        If kvp.Value.BrefDatas Is Nothing Then
                            completematch = True
                        End If
                    Next
                    'Not match and thiss is not to catch all
                Else
                    Return
                End If
            Else
                If Not completematch Then
                    Return
                End If
            End If
        End If

        OpenDrawing()

        If errorOpen Then
            Return
        End If


        'Only load bdefs first time 
        If Me.BdefDataCollection Is Nothing Then
            LoadBdefs(wcbnames)
        End If

        LogMessage(cs_DwgData.loadingbrefs)

        Dim adoc As AcadDrawing = Nothing

        LogMessage(cs_DwgData.endloadingbrefs)
        LogMessage(cs_DwgData.loadingbrefs)

        ' No Commit is called, so anything changed in this transaction is rolled back when Using
        ' disposes it.
        Dim tx As Transaction = Commons1.NewTrans(bDatabase)
        Using tx
            adoc = New AcadDrawing(bDatabase, tx)

            If _searchMleader Then


                ' MLeader references are gathered once per instance and reused by later loads.
                If _mleaderBrefDatas Is Nothing Then
                    PreloadMleaderBrefs(ss_objIds)
                End If

            End If


            For Each kvp As KeyValuePair(Of String, BdefData) In Me.BdefDataCollection

                If dgvAttributesSpreadsheet.Canceled Then
                    Exit For
                End If

                ' Skips unmatched definitions and those already holding references, so each
                ' definition's references are read once.
                If Not kvp.Value.matched _
                        OrElse kvp.Value.BrefDatas IsNot Nothing Then
                    Continue For
                End If

                Try
                    kvp.Value.InitBrefs(adoc, ss_objIds)
                    If _searchMleader Then

                        ' Preloaded mleader references are attached to the definition they were
                        ' built for, compared by object identity.
                        For Each iPreBrefData As BrefData In _mleaderBrefDatas
                            If iPreBrefData.parent Is kvp.Value Then
                                kvp.Value.AddBref(iPreBrefData)
                            End If
                        Next
                    End If

                Catch
                    ' A failure on one definition is logged, and the loop moves on to the next.
                    LogEvent.Invoke(cs_DwgData.errorProcessingFile & kvp.Value.EffectiveName, False)
                End Try
            Next

        End Using

        ' The drawing is closed without saving. closeMsg only collects messages that CloseDrawing
        ' appends.
        Dim closeMsg As String = cs_DwgData.defaultBlock
        CloseDrawing(closeMsg, False)

    End Sub

    ''' <summary>
    ''' Collects a BrefData for each MLeader carrying block attributes. With selection ids, only
    ''' those objects are examined. Otherwise the entities of every layout are examined, plus, with
    ''' _mleaderAll, those of non-xref, non-overlay definitions whose names do not start with *D.
    ''' </summary>
    Private Sub PreloadMleaderBrefs(Optional ss_objids As ObjectId() = Nothing)

        _mleaderBrefDatas = New List(Of BrefData)

        Dim tx As Transaction = Commons1.NewTrans(bDatabase)
        LogEvent.Invoke(cs_DwgData.addingbrefsclones, True)
        Using tx
            Dim adoc As AcadDrawing = New AcadDrawing(bDatabase, tx)

            Dim table As BlockTable = adoc.Blocks(OpenMode.ForRead)
            If ss_objids IsNot Nothing Then
                For Each iObjId As ObjectId In ss_objids
                    If dgvAttributesSpreadsheet.Canceled Then
                        Exit For
                    End If
                    Dim ob As DBObject = tx.GetObject(iObjId, OpenMode.ForRead)
                    Dim ml As MLeader = TryCast(ob, MLeader)
                    If (ml <> Nothing) Then
                        'Process all the mleaders with blockids and look for the ones
                        'that point to the ones we are interested in
                        AddMleaderBref(ml, tx)
                    End If
                Next
            Else

                'Iterate block table to find all layout blockreferences
                For Each btrId As ObjectId In table
                    If dgvAttributesSpreadsheet.Canceled Then
                        Exit For
                    End If
                    Dim btr As BlockTableRecord = tx.GetObject(btrId, OpenMode.ForRead)
                    Dim includeNonAnonymous As Boolean = False

                    includeNonAnonymous = btr.IsLayout
                    If Not includeNonAnonymous AndAlso Me._mleaderAll Then

                        ' Example: *D12 is skipped, a one-character name is kept because the
                        ' length test runs before Substring(0, 2), and TITLE is kept only with
                        ' _mleaderAll.
                        If Not btr.IsFromExternalReference AndAlso
                            Not btr.IsFromOverlayReference AndAlso
                            (btr.Name.Length = 1 OrElse
                            btr.Name.Substring(0, 2) <> "*D") Then

                            includeNonAnonymous = True

                        End If
                    End If

                    If includeNonAnonymous Then


                        For Each breferenceId As ObjectId In btr
                            If dgvAttributesSpreadsheet.Canceled Then
                                Exit For
                            End If
                            Dim ob As DBObject = tx.GetObject(breferenceId, OpenMode.ForRead)
                            Dim ml As MLeader = TryCast(ob, MLeader)
                            If (ml <> Nothing) Then
                                'Process all the mleaders with blockids and look for the ones
                                'that point to the ones we are interested in
                                AddMleaderBref(ml, tx)
                            End If
                        Next
                    End If
                Next
            End If

        End Using
        LogEvent.Invoke(cs_DwgData.addedbrefsclones, True)
    End Sub

    ''' <summary>
    ''' Asks AcadAttributeCommons for the mleader's attribute definition ids, its content block id
    ''' and the text strings with and without codes, and skips an mleader without attributes. The
    ''' content block is then looked up by name in BdefDataCollection, so LoadBdefs must already
    ''' have added it.
    ''' </summary>
    Private Sub AddMleaderBref(ByVal leader As MLeader, ByVal tx As Transaction)

        Dim attdefIds As List(Of ObjectId)
        Dim textstrings As New List(Of String)
        Dim textcodestrings As New List(Of String)
        Dim blockTableRecordId As ObjectId = ObjectId.Null
        attdefIds = AcadAttributeCommons.GetMLeaderAttributes(leader, tx, blockTableRecordId, textstrings, textcodestrings)
        If attdefIds Is Nothing OrElse attdefIds.Count <= 0 Then
            Return
        End If

        Dim blockTableRecord As BlockTableRecord = TryCast(tx.GetObject(blockTableRecordId, OpenMode.ForRead), BlockTableRecord)
        Dim aBdefData As BdefData = BdefDataCollection(blockTableRecord.Name)
        Dim aBrefData As BrefData = New BrefData(aBdefData,
                                                leader,
                                                attdefIds,
                                                textstrings,
                                                tx,
                                                textcodestrings)
        _mleaderBrefDatas.Add(aBrefData)



    End Sub


    ''' <summary>
    ''' Opens the drawing once per load or apply cycle. A borrowed drawing from _reuseDwg is used
    ''' while its database is alive, and a database already held is kept. Otherwise the file is
    ''' opened as a hidden database, locking the document when one comes back. Any failure sets
    ''' errorOpen and errorOpenMsg instead of throwing.
    ''' </summary>
    Private Sub OpenDrawing()


        If _reuseDwg IsNot Nothing Then

            'Use previous DOC
            bDatabase = _reuseDwg.Database
            bDocument = _reuseDwg.Document

            ' A disposed borrowed database is forgotten, so the file is opened afresh below.
            If bDatabase.IsDisposed Then
                bDatabase = Nothing
                bDocument = Nothing
            End If
        End If

        If bDatabase <> Nothing Then
            Return
        End If

        Try 'For catching openDWGasHiddenDatabase Exception When already open 
            'Just open, lock comes after
            bDatabase = Commons1.OpenDwgAsHiddenDatabase(dwgPath, bDocument)
            bDatabase.RetainOriginalThumbnailBitmap = True
            If bDocument <> Nothing Then
                ' Only a drawing that comes back as a document is locked. CloseDrawing releases
                ' the lock.
                bDocumentLock = bDocument.LockDocument()
                LogEvent.Invoke(cs_DwgData.dwgisopen, True)
            Else
                LogEvent.Invoke(cs_DwgData.dwgnotopen, True)
            End If

            'Make sure we have a database set
            HostApplicationServices.WorkingDatabase = bDatabase
        Catch ex As System.Exception
            errorOpen = True
            errorOpenMsg = ex.Message
        End Try


    End Sub

    ''' <summary>
    ''' Empties BdefDataCollection rather than discarding it, so a later LoadBlocks on this instance
    ''' will not call LoadBdefs again.
    ''' </summary>
    Public Sub ClearMemory()

        mRows = Nothing

        If Me.BdefDataCollection IsNot Nothing Then
            Me.BdefDataCollection.Clear()

        End If

        If _mleaderBrefDatas IsNot Nothing Then
            _mleaderBrefDatas.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Undoes OpenDrawing. A borrowed drawing is only dereferenced and stays open. Otherwise the
    ''' working database goes back to the current one. A hidden database is saved when save is True
    ''' and then disposed. An open document only loses its lock, so nothing is saved to it here.
    ''' Save errors are logged and appended to errMsg rather than thrown.
    ''' </summary>
    Private Sub CloseDrawing(ByRef errMsg As String,
                  Optional save As Boolean = False)

        If bDatabase = Nothing Then
            Return
        End If

        If _reuseDwg IsNot Nothing Then
            'Don't touch if it was open when we started

            'Clear
            bDatabase = Nothing
            bDocument = Nothing
            bDocumentLock = Nothing
            Return
        End If

        Try
            'We are closing after use. We shouldn't be using other dwg
            'db after close.
            HostApplicationServices.WorkingDatabase = Commons1.ThisDatabase()
        Catch
        End Try

        If bDocument = Nothing Then

            Try

                Try
                    If save Then
                        bDatabase.RetainOriginalThumbnailBitmap = True
                        Dim supportedversions As DwgVersion() = bDatabase.GetSupportedSaveVersions
                        ' Example: a file in an older format than the last listed version is
                        ' written in that last version. Otherwise it keeps its original version.
                        Dim listedLastVersion As DwgVersion = supportedversions(supportedversions.Length - 1)

                        If listedLastVersion > bDatabase.OriginalFileVersion Then
                            bDatabase.SaveAs(Me.dwgPath, True, listedLastVersion, bDatabase.SecurityParameters)
                        Else
                            bDatabase.SaveAs(Me.dwgPath, True, bDatabase.OriginalFileVersion, bDatabase.SecurityParameters)
                        End If

                    End If

                Catch ex As AccessViolationException

                    ' Rewrapped so that the outer Catch logs it like any other save failure.
                    Throw New System.Exception(ex.Message)

                End Try


            Catch ex As System.Exception

                'It should raise an excepton when saving and someelse has the file open
                Dim logMsg As String = cs_DwgData.couldntsave & Me.dwgPath & Environment.NewLine & cs_DwgData.exceptionError & ex.Message
                errMsg = errMsg & Environment.NewLine & logMsg
                LogEvent.Invoke(logMsg, True)

            End Try

            ' The database is disposed whether or not the save succeeded.
            bDatabase.Dispose()
            LogEvent.Invoke(cs_DwgData.dwgclosed, True)

        Else
            'retain lock until dispose all stuff

            If bDocumentLock IsNot Nothing Then

                bDocumentLock.Dispose()
                bDocumentLock = Nothing

            End If

        End If

        bDatabase = Nothing
        bDocument = Nothing

    End Sub

    ''' <summary>
    ''' Finds a reference by handle text across all definitions, matched or not. A handle carrying
    ''' the clone prefix is stripped of it, and the found reference's CloneRef() result is returned
    ''' instead of the reference itself.
    ''' </summary>
    Public Function GetBrefData(handle As String) As BrefData

        Dim clone_mode As Boolean = False

        If handle.StartsWith(dgvAttributesSpreadsheet.prefix_for_clonedBrefData) Then
            clone_mode = True
            handle = handle.Substring(dgvAttributesSpreadsheet.prefix_for_clonedBrefData.Length)
        End If

        For Each bdefData As BdefData In Me.BdefDataCollection.Values
            If bdefData.BrefDatas Is Nothing Then
                Continue For
            End If

            For Each brefdata As BrefData In bdefData.BrefDatas

                If brefdata.handle.ToString = handle Then

                    If clone_mode Then Return brefdata.CloneRef()

                    Return brefdata

                End If
            Next
        Next
        'Nothing, it means some value changed and user clicked on cell to change another value.
        'This would mark new value and then click on cell to edit while modified value is yet
        'to be updated due to widgets limitations in datagridview
        Return Nothing

    End Function

    Friend Sub LogMessage(ByVal source As String)

        LogEvent.Invoke(source, True)

    End Sub

    ''' <summary>
    ''' Writes grid edits back to the drawing. With no changes it returns before opening, unless
    ''' ATTSYNC is set, in which case the sync still runs. The ids of modified references are taken
    ''' first. Each matched definition is then reinitialised and its references applied in one
    ''' committed transaction. Attribute texts are blanked and restored for all references when
    ''' fixBlocks or ATTSYNC is set, otherwise only for the modified ones. Finally the drawing is
    ''' closed with saving.
    ''' </summary>
    Public Sub Apply(ByVal ATTSYNC As Boolean,
                     ByRef errMsg As String,
                     Optional fixBlocks As Boolean = False)

        If Not IsModified(ATTSYNC) Then
            'Close DWG File if not modified
            LogEvent.Invoke(cs_DwgData.notmodified & Path.GetFileName(dwgPath), False)

            If ATTSYNC Then
                LogEvent.Invoke(cs_DwgData.checkforattsync, False)
            Else
                Return
            End If

        Else

            LogEvent.Invoke(cs_DwgData.checkingfilemodified & Path.GetFileName(dwgPath) & cs_DwgData.modified, False)

        End If
        OpenDrawing()

        If errorOpen Then
            Return
        End If

        Dim unlocker As UnlockLayer = New UnlockLayer

        'Save attributes state of every block for later fixing out of those modified
        Dim allattributes As List(Of ObjectId) = GetModifiedBlockIds(ATTSYNC)

        Dim tx As Transaction = Commons1.NewTrans(bDatabase)
        Using tx
            Dim adoc As New AcadDrawing(bDatabase, tx)

            For Each iBDef As BdefData In Me.BdefDataCollection.Values

                If Not iBDef.matched OrElse iBDef.BrefDatas Is Nothing OrElse iBDef.BrefDatas.Count = 0 Then
                    Continue For
                End If
                Try
                    Try
                        iBDef.ReInit(adoc)
                    Catch
                        LogEvent.Invoke(cs_DwgData.errorReloadingBref, True)
                        ' A failed ReInit ends the loop over definitions. The transaction is still
                        ' committed with the references written so far.
                        Exit For
                    End Try

                    For Each iBrefData As BrefData In iBDef.BrefDatas

                        ApplyBrefData(iBrefData, ATTSYNC, adoc, tx, unlocker)
                    Next
                Catch
                    LogEvent.Invoke(cs_DwgData.errorUpdatingBref, True)
                End Try
            Next

            ' Layers unlocked while writing are restored before the commit.
            unlocker.Restore()

            tx.Commit()

        End Using

        If fixBlocks Or ATTSYNC Then
            FixAllBlocksAttributes(allattributes)
        Else
            FixModifiedBlocksAttributes(allattributes)
        End If

        ' Zoom extents is queued only for a drawing open as a document.
        If bDocument <> Nothing Then
            'Zoom extents
            bDocument.SendStringToExecute(cs_DwgData.zoomextend, False, True, True)
        End If

        CloseDrawing(errMsg, True)

    End Sub

    ''' <summary>
    ''' Lists every block table record, layouts included. bDatabase must be open.
    ''' </summary>
    Public Function GetAllBlocks() As List(Of ObjectId)

        Dim tx As Transaction = Commons1.NewTrans(bDatabase)
        Dim allblocks As New List(Of ObjectId)

        Using tx

            Dim adoc As AcadDrawing = New AcadDrawing(bDatabase, tx)

            Dim table As BlockTable = adoc.Blocks(OpenMode.ForRead)

            For Each btrId As ObjectId In table
                allblocks.Add(btrId)
            Next

            tx.Commit()

        End Using

        Return allblocks

    End Function

    ''' <summary>
    ''' Collects the object ids of block references, not mleaders, that have at least one modified
    ''' AttData in the list chosen by ATTSYNC. Each reference is found through its handle text.
    ''' </summary>
    Private Function GetModifiedBlockIds(ByVal ATTSYNC As Boolean) As List(Of ObjectId)

        Dim allattributes As New List(Of ObjectId)
        Dim tx As Transaction = Commons1.NewTrans(bDatabase)
        Using tx

            Dim adoc As AcadDrawing = New AcadDrawing(bDatabase, tx)

            For Each iBDef As BdefData In Me.BdefDataCollection.Values

                If Not iBDef.matched OrElse iBDef.BrefDatas Is Nothing OrElse iBDef.BrefDatas.Count = 0 Then
                    Continue For
                End If

                For Each iBrefData As BrefData In iBDef.BrefDatas

                    Dim attDatas As List(Of AttData)
                    If ATTSYNC Then
                        attDatas = iBrefData.attDatasSynced

                    Else
                        attDatas = iBrefData.attDatas
                    End If

                    If attDatas.Count > 0 Then
                        If attDatas.Any(Function(x) x.IsModified) Then
                            Dim ent As Entity = Nothing
                            ent = TryCast(Commons2.Handent(iBrefData.handle.ToString, adoc), Entity)
                            If ent <> Nothing AndAlso Not iBrefData.isLeader Then
                                allattributes.Add(ent.Id)
                            End If
                        End If
                    End If
                Next
            Next

            tx.Commit()

        End Using

        Return allattributes
    End Function
    ''' <summary>
    ''' Blanks and restores the attribute texts of references in every block table record that are
    ''' in allattributes or hold erased attribute ids.
    ''' </summary>
    Private Sub FixAllBlocksAttributes(ByVal allattributes As List(Of ObjectId))

        Dim allblocks As List(Of ObjectId) = GetAllBlocks()
        Dim blockAttributeInfos As List(Of BlockInfo) = GetBlockAttributeValuesSetTempValues(allblocks, allattributes)
        SetAttributesValues(blockAttributeInfos)

    End Sub
    ''' <summary>
    ''' Does the same only for the listed modified references. An empty list touches nothing.
    ''' </summary>
    Private Sub FixModifiedBlocksAttributes(ByVal allattributes As List(Of ObjectId))

        If (allattributes IsNot Nothing AndAlso allattributes.Count > 0) Then
            Dim blockAttributeInfos As List(Of BlockInfo) = GetBlockAttributeValuesSetTempValuesFromBlockRef(allattributes)
            SetAttributesValues(blockAttributeInfos)
        End If

    End Sub
    ''' <summary>
    ''' For each id that opens as a block reference with attributes, records the Tag and TextString
    ''' of every live, writable attribute without fields or MText in a BlockInfo, and sets that text
    ''' to empty. SetAttributesValues later writes the recorded texts back. If anything throws, the
    ''' uncommitted transaction is disposed so no text stays blank, and the infos gathered so far
    ''' are still returned.
    ''' </summary>
    Public Function GetBlockAttributeValuesSetTempValuesFromBlockRef(blockIds As List(Of ObjectId)) As List(Of BlockInfo)
        Dim blockAttributeInfos As New List(Of BlockInfo)
        Try
            Using tx As Transaction = bDatabase.TransactionManager.StartOpenCloseTransaction()
                For Each blockId As ObjectId In blockIds
                    ' The trailing arguments skip erased objects and force opening on locked
                    ' layers.
                    Dim obj As DBObject = tx.GetObject(blockId, OpenMode.ForWrite, False, True)
                    If TypeOf obj Is BlockReference Then
                        Dim blockAttributeInfo As New BlockInfo
                        blockAttributeInfo.BlockId = blockId
                        Dim blockReference As BlockReference = obj
                        If Not blockReference.AttributeCollection Is Nothing Then
                            If (blockReference.AttributeCollection.Count > 0) Then
                                For Each attributeId As ObjectId In blockReference.AttributeCollection
                                    If attributeId.IsErased Then Continue For
                                    Dim attributeReference As AttributeReference = TryCast(tx.GetObject(attributeId, OpenMode.ForWrite, False, True), AttributeReference)
                                    If (attributeReference = Nothing) Then
                                        Continue For
                                    End If
                                    If (Not HasFieldsOrMText(attributeReference) AndAlso attributeReference.IsWriteEnabled) Then
                                        blockAttributeInfo.Attributes.Add(attributeReference.Tag, attributeReference.TextString)
                                        attributeReference.TextString = String.Empty
                                    End If
                                Next

                                ' A BlockInfo is added even if every attribute was skipped.
                                ' SetAttributesValues ignores infos with no entries.
                                blockAttributeInfos.Add(blockAttributeInfo)
                            End If
                        End If
                    End If
                Next
                tx.Commit()
            End Using
        Catch ex As System.Exception
            LogEvent.Invoke(cs_DwgData.getbrefattributesexception & ex.Message, True)
        End Try

        Return blockAttributeInfos
    End Function

    'Returns a list of blockinfos for of those whose attributes were modified
    Public Function GetBlockAttributeValuesSetTempValues(blockIds As List(Of ObjectId), modifiedBlockIds As List(Of ObjectId)) As List(Of BlockInfo)
        Dim blockAttributeInfos As New List(Of BlockInfo)
        Try
            Using tx As Transaction = bDatabase.TransactionManager.StartOpenCloseTransaction()
                For Each blockId As ObjectId In blockIds
                    Dim blockTableRecord As BlockTableRecord = tx.GetObject(blockId, OpenMode.ForWrite)
                    For Each id As ObjectId In blockTableRecord
                        Dim obj As DBObject = tx.GetObject(id, OpenMode.ForWrite, False, True)
                        If TypeOf obj Is BlockReference Then
                            Dim blockAttributeInfo As New BlockInfo
                            blockAttributeInfo.BlockId = id
                            Dim blockReference As BlockReference = obj
                            If Not blockReference.AttributeCollection Is Nothing Then
                                If (blockReference.AttributeCollection.Count > 0) Then


                                    ' A reference qualifies when any of its attribute ids is
                                    ' erased or it is in modifiedBlockIds. Other references are
                                    ' left untouched.
                                    If (HasErasedAttributes(blockReference.AttributeCollection) OrElse modifiedBlockIds.Contains(id)) Then


                                        For Each attributeId As ObjectId In blockReference.AttributeCollection
                                            If attributeId.IsErased Then Continue For
                                            Dim attributeReference As AttributeReference = TryCast(tx.GetObject(attributeId, OpenMode.ForWrite, False, True), AttributeReference)
                                            If (attributeReference = Nothing) Then

                                                Continue For
                                            End If

                                            If (Not HasFieldsOrMText(attributeReference) AndAlso attributeReference.IsWriteEnabled) Then

                                                blockAttributeInfo.Attributes.Add(attributeReference.Tag, attributeReference.TextString)
                                                attributeReference.TextString = String.Empty

                                            End If
                                        Next

                                        blockAttributeInfos.Add(blockAttributeInfo)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                tx.Commit()
            End Using
        Catch ex As System.Exception
            LogEvent.Invoke(cs_DwgData.getbrefattributesexception & ex.Message, True)
        End Try

        Return blockAttributeInfos
    End Function

    ''' <summary>
    ''' True on the first erased id. An empty collection gives False.
    ''' </summary>
    Private Function HasErasedAttributes(attCollection As AttributeCollection) As Boolean
        Dim hasErased As Boolean = False

        For Each id As ObjectId In attCollection


            If id.IsErased Then

                hasErased = True
                Exit For
            End If
        Next

        Return hasErased
    End Function

    ''' <summary>
    ''' Every MText attribute counts as True. A single-line attribute counts only when its text with
    ''' field codes contains a field according to TextStringHasFields. Such attributes are never
    ''' blanked.
    ''' </summary>
    Private Function HasFieldsOrMText(attributeReference As AttributeReference) As Boolean
        Dim s As String = String.Empty
        Dim mtextfound As Boolean = False
        If attributeReference.IsMTextAttribute Then
            s = attributeReference.MTextAttribute.getMTextWithFieldCodes
            mtextfound = True
        Else
            s = attributeReference.getTextWithFieldCodes
        End If

        Return AcadAttributeCommons.TextStringHasFields(s) Or mtextfound
    End Function

    ''' <summary>
    ''' Writes each recorded text back by tag in a regular transaction. Attributes whose tag was not
    ''' recorded keep their current text. Errors are logged, and the transaction is then left
    ''' uncommitted.
    ''' </summary>
    Public Sub SetAttributesValues(blockInfos As List(Of BlockInfo))
        Try
            Using tx As Transaction = bDatabase.TransactionManager.StartTransaction()
                For Each blockInfo As BlockInfo In blockInfos
                    Dim blockReference As BlockReference = tx.GetObject(blockInfo.BlockId, OpenMode.ForWrite, False, True)
                    If blockInfo.Attributes.Count > 0 Then
                        For Each id As ObjectId In blockReference.AttributeCollection
                            If id.IsErased Then
                                Continue For
                            End If
                            Dim attributeReference As AttributeReference = TryCast(tx.GetObject(id, OpenMode.ForWrite, False, True), AttributeReference)
                            If attributeReference = Nothing Then

                                Continue For
                            End If
                            If (blockInfo.Attributes.ContainsKey(attributeReference.Tag)) Then
                                attributeReference.TextString = blockInfo.Attributes(attributeReference.Tag)

                            End If
                        Next
                    End If
                Next
                tx.Commit()
            End Using
        Catch ex As System.Exception
            LogEvent.Invoke(cs_DwgData.getbrefattributesexception & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Applies one reference's AttData list to the drawing. A reference with a source is first
    ''' realised as a clone of the source entity in the same owner record and takes the clone's
    ''' handle, after which every AttData is applied, modified or not. Block references are matched
    ''' against freshly read attributes, while mleaders have their block attributes written
    ''' directly.
    ''' </summary>
    Private Sub ApplyBrefData(ByVal brefdata As BrefData,
                  ByVal ATTSYNC As Boolean,
                  ByVal adoc As AcadDrawing,
                  ByVal tx As Transaction,
                  ByVal unlocker As UnlockLayer)

        Dim bdefData As BdefData = brefdata.parent

        Dim attDatas As List(Of AttData)
        If ATTSYNC Then
            attDatas = brefdata.attDatasSynced

        Else
            attDatas = brefdata.attDatas
        End If

        Dim blockreference As BlockReference = Nothing
        Dim leader As MLeader = Nothing

        Dim wasCloned As Boolean = False

        If attDatas.Count > 0 Then

            'Modify original bref or clones?
            Try
                Dim ent As Entity = Nothing
                If brefdata.HasSource() Then
                    wasCloned = True
                    ent = TryCast(Commons2.Handent(brefdata.GetSource().handle.ToString, adoc), Entity)
                    Dim aBlockTableRecord As BlockTableRecord = TryCast(adoc.Transaction.GetObject(ent.BlockId, OpenMode.ForWrite), BlockTableRecord)
                    ent = TryCast(ent.Clone(), Entity)
                    aBlockTableRecord.AppendEntity(ent)
                    adoc.Transaction.AddNewlyCreatedDBObject(ent, True)
                    brefdata.AssignHandle(ent.Handle)
                Else
                    ent = TryCast(Commons2.Handent(brefdata.handle.ToString, adoc), Entity)
                End If
                ' The entity is assigned by kind. A lookup or cast failure lands in the Catch and
                ' is logged, leaving both variables Nothing.
                If brefdata.isLeader Then
                    leader = ent
                Else
                    blockreference = ent
                End If


            Catch
                LogEvent.Invoke(cs_DwgData.ent_does_not_exist_in_dwg, True)
            End Try
        End If

        If blockreference <> Nothing Then
            'Property updates
            Dim acadbref As AcadBlockReference = New AcadBlockReference(blockreference, adoc)
            ' Reads the entity's current attributes, so each edited AttData can be matched to its
            ' live counterpart by full tag.
            Dim currentBrefData As New BrefData(bdefData, acadbref, True)
            If ATTSYNC Then

                ' With ATTSYNC, the definition is looked up by the reference's Name and synced.
                ' The current attributes are then read again so they reflect the synced
                ' definition.
                Dim brid As ObjectId = adoc.Blocks(OpenMode.ForRead)(blockreference.Name)

                Dim btr As BlockTableRecord = tx.GetObject(brid, OpenMode.ForWrite)

                'Apply Attsync to block
                AcadAttributeCommons.AttributesSYNC(btr, blockreference, tx, False)

                currentBrefData = New BrefData(bdefData, New AcadBlockReference(blockreference, adoc), True)


            End If
            Dim updated_dyn_properties As Boolean = False

            For Each attData As AttData In attDatas

                If attData.IsModified Or wasCloned Then
                    For Each currentAttData As AttData In currentBrefData.attDatas

                        If currentAttData.TagFull() = attData.TagFull() Then

                            attData.Apply(currentAttData, adoc, unlocker, acadbref)

                            If attData.IsPositionOrDynProp AndAlso BrefData.IsDynPropTag(attData.tag) Then
                                updated_dyn_properties = True
                            End If

                            Exit For

                        End If
                    Next
                End If
            Next

            ' After any dynamic property was applied, all dynamic-property AttDatas are reloaded
            ' from the reference, so the list matches the reference after the change. String-type
            ' ones also update their grid cell.
            If updated_dyn_properties Then

                For Each attData As AttData In attDatas


                    If attData.IsPositionOrDynProp AndAlso BrefData.IsDynPropTag(attData.tag) Then

                        attData.SetValue(acadbref.GetDynProp(BrefData.TagFromDynamicProp(attData.tag), Nothing).ToString, Nothing)
                        If attData.GetType Is GetType(AttData_Ex_String) Then
                            If attData.mCell IsNot Nothing Then
                                attData.mCell.Value = attData.Value
                            End If
                        End If
                    End If

                Next
            End If


        ElseIf leader <> Nothing Then

            ' The leader's layer is unlocked through unlocker, which Apply restores before
            ' committing.
            unlocker.Unlock(leader, tx)

            For Each attData As AttData In attDatas

                'Modify the attref on the call, not on the previously updated
                'entity or the updates will be overwritten
                If Not attData.IsModified Then
                    Continue For
                End If

                'find attdef
                Dim attDef As AttributeDefinition = Commons2.Handent(attData.handle.ToString, adoc)
                'Get the secondary btr
                leader = tx.GetObject(leader.ObjectId, OpenMode.ForWrite)

                Dim attRef As AttributeReference = leader.GetBlockAttribute(attDef.ObjectId)
                AcadAttributeCommons.SetTextForAttribute(attRef, attData.Value, tx, True)

                leader.SetBlockAttribute(attDef.ObjectId, attRef)
                attRef.Dispose()

                attData.ChangeApplied()

            Next

        Else
            ' Reached when neither a block reference nor a leader was found, which includes an
            ' empty AttData list.
            LogEvent.Invoke(cs_DwgData.ent_does_not_exist_in_dwg, True)
        End If


    End Sub

    'Return the total number of blocks existing in the drawing
    Public Function BdefCount() As Integer
        ' Counts matched definitions, leaving out names that start with defaultBlock_char. Returns
        ' 0 when the drawing failed to open.
        If errorOpen Then Return 0
        Dim count As Integer = 0

        For Each bdefdata As BdefData In BdefDataCollection.Values
            If Not bdefdata.matched OrElse bdefdata.BlockName.Substring(0, 1) = cs_DwgData.defaultBlock_char Then
                Continue For
            End If
            count += 1
        Next

        Return count
    End Function

    'Return the total number of BrefDatas existing in the drawing
    Public Function BrefCount(ByVal ATTSYNC As Boolean) As Integer
        If errorOpen Then
            Return 0
        End If

        Dim count As Integer = 0

        For Each bdefdata As BdefData In BdefDataCollection.Values
            If Not bdefdata.matched Then
                Continue For
            End If

            If bdefdata.BrefDatas Is Nothing Then
                Continue For
            End If

            For Each brefData As BrefData In bdefdata.BrefDatas

                ' With ATTSYNC, a reference counts when its synced list is non-empty, except
                ' references with a source, which are judged by attDatas. References with empty
                ' lists are not counted.
                If ATTSYNC AndAlso Not brefData.HasSource() Then
                    If brefData.attDatasSynced.Count > 0 Then
                        count += 1
                    End If
                Else
                    If brefData.attDatas.Count > 0 Then
                        count += 1
                    End If
                End If
            Next
        Next

        Return count
    End Function

    ''' <summary>
    ''' Returns the distinct upper-cased effective names of matched definitions across all drawings,
    ''' in first-seen order, skipping drawings that failed to open.
    ''' </summary>
    Public Shared Function AllMatchedBdefNames() As List(Of String)
        AllMatchedBdefNames = New List(Of String)
        For Each iDwgdata As DwgData In DwgDataCollection.Values
            If iDwgdata.errorOpen Then Continue For
            For Each kvp As KeyValuePair(Of String, BdefData) In iDwgdata.BdefDataCollection
                If Not kvp.Value.matched OrElse kvp.Value.BlockName.Substring(0, 1) = cs_DwgData.defaultBlock_char Then
                    Continue For
                End If

                Dim blockn As String = kvp.Value.EffectiveName.ToUpper
                If Not AllMatchedBdefNames.Contains(blockn) Then
                    AllMatchedBdefNames.Add(blockn)
                End If

            Next
        Next
    End Function

    Public Shared Function GetDwgPaths() As List(Of String)
        GetDwgPaths = New List(Of String)
        For Each iDwgData As DwgData In DwgDataCollection.Values
            GetDwgPaths.Add(iDwgData.dwgPath)
        Next
    End Function

    ''' <summary>
    ''' Both lists start with the block-name column, so real tags follow from index 1.
    ''' </summary>
    Private Shared Sub InitColumnNames(ByRef tags As List(Of String), ByRef prompts As List(Of String))
        tags = New List(Of String) From {cs_DwgData.blockNameColumn}
        prompts = New List(Of String) From {cs_DwgData.defaultBlock}
    End Sub

    ''' <summary>
    ''' Builds the union of tags over all matched, loaded definitions in first-seen order, pairing
    ''' each new tag with the prompt at the same index. A repeated tag keeps its first prompt.
    ''' arPrompts must be at least as long as arTags.
    ''' </summary>
    Public Shared Sub GetColumnNames(ByRef tags As List(Of String), ByRef prompts As List(Of String), ATTSYNC As Boolean)

        InitColumnNames(tags, prompts)

        For Each iDwgData As DwgData In DwgDataCollection.Values

            If iDwgData.errorOpen Then
                Continue For
            End If

            For Each bdefdata As BdefData In iDwgData.BdefDataCollection.Values

                If Not bdefdata.matched OrElse bdefdata.BrefDatas Is Nothing Then
                    Continue For
                End If

                Dim arTags As List(Of String)
                If ATTSYNC Then
                    arTags = bdefdata.arTags_Synced

                Else
                    arTags = bdefdata.arTags
                End If

                Dim arPrompts As List(Of String)
                If ATTSYNC Then
                    arPrompts = bdefdata.arPrompts_Synced
                Else
                    arPrompts = bdefdata.arPrompts
                End If

                Dim i As Integer = 0
                For Each tag As String In arTags

                    Dim prompt As String = arPrompts(i)

                    If Not tags.Contains(tag) Then
                        tags.Add(tag)
                        prompts.Add(prompt)
                    End If

                    i += 1
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Builds the same union, but from the given references' full tags and prompts. Only attDatas
    ''' is read, never the synced list.
    ''' </summary>
    Public Shared Sub GetColumnNames(ByRef tags As List(Of String),
                                     ByRef prompts As List(Of String),
                                     brefDatas As List(Of BrefData))

        InitColumnNames(tags, prompts)

        For Each iBrefData As BrefData In brefDatas
            Dim iAttDatas As List(Of AttData) = iBrefData.attDatas
            If iAttDatas IsNot Nothing Then
                For Each attData As AttData In iAttDatas
                    If Not tags.Contains(attData.TagFull()) Then
                        tags.Add(attData.TagFull())
                        prompts.Add(attData.prompt)
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' BdefDataCollection is Nothing until the first LoadBdefs, so enumeration needs a loaded
    ''' drawing.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.BdefDataCollection.Values.GetEnumerator
    End Function

#End Region

#Region "Friends"

    ''' <summary>
    ''' Keyed by path with the default ordinal string comparer, so paths that differ only in letter
    ''' case are separate entries.
    ''' </summary>
    Public Shared DwgDataCollection As New Dictionary(Of String, DwgData)

#End Region

End Class

End Namespace
