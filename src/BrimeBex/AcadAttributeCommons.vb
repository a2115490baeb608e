Option Compare Text
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace BrimeBex
Public Class AcadAttributeCommons
     Public Shared MessageBoxTitle As String = "AutoCAD 2013 Attribute Editor"
     Shared formatlist As List(Of String)
    ''' <summary>
    ''' Tests to see if text string contains any fields
    ''' </summary>
     Public Shared Function TextStringHasFields(textstring As String) As Boolean
        If textstring Is Nothing Then Return False
        ' Option Compare Text makes this Like match case-insensitive. It looks for a "%<" with a
        ' later ">%".
        Return textstring Like "*%<*>%*"
    End Function
    ''' <summary>
    ''' Tests to see if text string contains any formatting
    ''' </summary>
    Public Shared Function TextStringHasFormat(textstring As String) As Boolean
        If textstring Is Nothing Then Return False
        ' The list of MText format codes is built once, on the first call, and reused afterwards.
        If AcadAttributeCommons.formatlist Is Nothing Then
            AcadAttributeCommons.formatlist = New List(Of String) From {MText.StackStart, MText.FontChange, MText.ObliqueChange, _
                                             MText.WidthChange, MText.HeightChange, MText.ColorChange, MText.UnderlineOn, MText.AlignChange, _
                                             MText.OverlineOn, MText.NonBreakSpace}
            AcadAttributeCommons.formatlist.Add(MText.StrikethroughOn)
        End If
        For Each formatstring As String In AcadAttributeCommons.formatlist
            If textstring.Contains(formatstring) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Backslashes become spaces, so the length is kept. Example: "a\Pb" becomes "a Pb", and a
    ''' trailing "\" becomes " ". Under Option Compare Text the check for N is case-insensitive, so
    ''' "\n" is kept as well as "\N".
    ''' </summary>
    Friend Shared Function SanitizeEscapeSequences(ByVal s As String) As String
        '<This function strips out any backslashes except for the backslash followed by capital N>
        Dim k As Integer = 0
        If s Is Nothing Then Return s
        ' Returning here keeps Substring(0, 1) from running on an empty string.
        If s = vbNullString Then Return s
        Do
            If s.Substring(k, 1) = "\" Then
                If k + 1 >= s.Length Then
                    s = s.Substring(0, k) & " "
                    k += 1
                Else
                    If s.Substring(k + 1, 1) <> "N" Then
                        s = s.Substring(0, k) & " " & s.Substring(k + 1)
                        ' The extra step skips the character after the replaced backslash, so it
                        ' is never examined as an escape start.
                        k += 1
                    End If
                End If
            End If
            k += 1
        Loop Until k > s.Length - 1
        Return s
    End Function

    Public Shared Function MAttributeText(ByVal attref As AttributeReference) As String
        '<In case attref is an MTextattribute, this function strips out any backslashes and all formatting -- for matching to an attributedefinition text>
        Dim s As String = attref.MTextAttribute.Text
        Return SanitizeEscapeSequences(s)
    End Function

    ''' <summary>
    ''' The match is by position among repeated tags, not by tag alone. index is how many references
    ''' up to and including attref carry its tag. The definition returned is the non-constant one
    ''' where that tag appears for the index-th time. Example: reference tags A, B, A with attref
    ''' third give index 2, so for definition tags A, C, A the second A is returned. If attref is
    ''' not in the collection, index stays 0 and Nothing is returned.
    ''' </summary>
    Public Shared Function FindAttributeDef(ByVal attref As AttributeReference, _
                                            ByVal bref As BlockReference, _
                                            ByVal mDwg As AcadDrawing) As AttributeDefinition
        Dim bt As BlockTableRecord
        Dim tran As Transaction = mDwg.Transaction
        bt = DirectCast(tran.GetObject(mDwg.Blocks(OpenMode.ForRead)(bref.Name), OpenMode.ForRead), BlockTableRecord)
        Dim atts As AttributeCollection = bref.AttributeCollection
        Dim foundtaglist As New List(Of String)
        Dim deftaglist As New List(Of String)
        '<The index will be incremented by 1 for every reference found which matching the tag>
        Dim index As Integer = 0
        Dim reftag As String
        Dim refcontrol As AttributeReference
        '<The index will also be incremented by 1 for every definition encountered that matched the tag>
        For Each aId As ObjectId In atts
            If aId.IsErased Then Continue For
            refcontrol = DirectCast(tran.GetObject(aId, OpenMode.ForRead), AttributeReference)
            reftag = refcontrol.Tag.ToUpper
            foundtaglist.Add(reftag)
            If refcontrol = attref Then
                For Each foundstring As String In foundtaglist
                    If foundstring = reftag Then index += 1
                Next
                Exit For
            End If
            '<For every reference found, the index will be increased to match the number
            'of times the tag has appeared in the reference list -- i.e. if this is the
            'third reference contining the specific tag, the index will be 3

        Next
        '<Now interrogate entities and find the same tag. When we encounter it, it will be the same
        'index-th time this tag has been encountered in the block.
        'in order to avoid duplicates. Example, if this is the second ATT encountered in the block bearing tag >"
        Dim defcontrol As AttributeDefinition
        Dim deftag As String
        Dim entity As DBObject

        For Each objId As ObjectId In bt
            defcontrol = Nothing
            Try
                entity = tran.GetObject(objId, OpenMode.ForRead)
                defcontrol = TryCast(entity, AttributeDefinition)
                If defcontrol Is Nothing Then Continue For

                ' Constant definitions have no references, so counting them would throw the
                ' occurrence numbers out of step with the references.
                If defcontrol.Constant Then Continue For

                deftag = defcontrol.Tag.ToUpper
                deftaglist.Add(deftag)
                If deftag = attref.Tag.ToUpper Then
                    '<now we know we have found the attref tag>
                    Dim defcounter As Integer = 0
                    For Each founddeftag As String In deftaglist
                        If founddeftag = deftag Then defcounter += 1
                    Next
                    '<now we know how many times this tag has turned up in the definition list. If that is equal to the previously
                    'estimated index meaning if this is the second reference of tag > to appear in the list of references and if this
                    'is the second reference we come across in the list of definitiions, then we know we have found the correct one (#2)>
                    If defcounter = index Then Return defcontrol
                End If
            Catch
            End Try

        Next

        Return Nothing
    End Function

    Public Shared Sub AttributesSYNC(btr As BlockTableRecord, _
                                   bref As BlockReference, _
                                   tran As Transaction, _
                                   Optional ByVal keepExistingFound As Boolean = False)

        Dim unlocker As New UnlockLayer
        Dim db As Database = HostApplicationServices.WorkingDatabase
        ' The working database is switched to the block's database here. Every exit must put back
        ' the saved db, as both exits below do.
        HostApplicationServices.WorkingDatabase = btr.Database
        Try
            unlocker.Unlock(bref, tran)
            ' Layers are unlocked before UpgradeOpen. If opening for write still fails, the sub
            ' returns with nothing changed.
            btr.UpgradeOpen()
            bref.UpgradeOpen()
            ''<This is a catch-all, mainly for multisheet or annotative drawings where a dynamic block (alias) is shared or linked between
            ''the drawing and a block table definition>
        Catch
            HostApplicationServices.WorkingDatabase = db
            unlocker.Restore()
            Exit Sub
        End Try
        Dim atts As AttributeCollection = bref.AttributeCollection
        Dim foundtaglist As New List(Of String)
        Dim deftaglist As New List(Of String)
        Dim attreflist As New List(Of AttributeReference)
        Dim attdeflist As New List(Of AttributeDefinition)
        Dim reftag As String
        Dim deftag As String
        Dim attref As AttributeReference
        For Each objId As ObjectId In btr
            Dim definition As AttributeDefinition = Nothing
            Try
                Dim entity As Autodesk.AutoCAD.DatabaseServices.Entity = DirectCast(tran.GetObject(objId, OpenMode.ForRead, True), Autodesk.AutoCAD.DatabaseServices.Entity)
                definition = TryCast(entity, AttributeDefinition)
                If definition Is Nothing Then Continue For
                If definition.Constant Then Continue For
                deftag = definition.Tag.ToUpper
                ' indexdef is the occurrence number of this tag among the non-constant definitions
                ' seen so far. The loop below picks the reference with the same occurrence number,
                ' so repeated tags pair up in order instead of all binding to the first match.
                Dim indexdef As Integer = 0
                deftaglist.Add(deftag)
                Dim isfound As Boolean
                For Each defstring As String In deftaglist
                    If defstring = deftag Then indexdef += 1

                Next

                ' attdeflist and attreflist are meant to stay index-aligned. Each definition gets
                ' either its matched reference or Nothing, and the loop further down relies on this
                ' pairing.
                attdeflist.Add(definition)
                isfound = False
                foundtaglist.Clear()
                For Each refId As ObjectId In atts
                    If refId.IsErased Then Continue For
                    attref = DirectCast(tran.GetObject(refId, OpenMode.ForRead), AttributeReference)
                    reftag = attref.Tag.ToUpper
                    Dim counter As Integer = 0
                    If reftag = deftag Then foundtaglist.Add(reftag)
                    counter = foundtaglist.Count
                    ''<This bit is important because otherwise it will pick up on two or more tags which have a same tag, which can happen
                    'with old drawings before 2010>
                    If reftag = deftag AndAlso indexdef = counter Then
                        attreflist.Add(attref)
                        isfound = True
                        Exit For
                    End If

                Next
                If isfound = False Then attreflist.Add(Nothing)
            Catch
            End Try
        Next
        '<erase extra attreferences which aren't in the dynamic block>
        For Each refId As ObjectId In atts
            If refId.IsErased Then Continue For
            attref = TryCast(tran.GetObject(refId, OpenMode.ForRead, True), AttributeReference)
            If attreflist.Contains(attref) Then Continue For
            Try
                unlocker.Unlock(attref, tran)
                attref.UpgradeOpen()
                attref.Erase(True)
            Catch
            End Try

        Next
        '<Now build references from a definitionslist>
        Dim manager As ObjectContextManager = btr.Database.ObjectContextManager
        Dim contextColl As ObjectContextCollection = manager.GetContextCollection("ACDB_ANNOTATIONSCALES")
        Dim indexreference As Integer = -1
        ' For a non-annotative block, every scale context except the current one is removed. The
        ' reference setup below then copies only the contexts the block still has.
        If bref.Annotative = AnnotativeStates.False Then
            Try
                bref.UpgradeOpen()
            Catch
            End Try
            For Each scale As AnnotationScale In contextColl
                If Not bref.HasContext(scale) Then Continue For
                If scale.Name <> contextColl.CurrentContext.Name Then bref.RemoveContext(scale)

            Next

        End If
        For Each definition As AttributeDefinition In attdeflist
            indexreference += 1
            attref = attreflist(indexreference)
            ' With keepExistingFound, matched references are left as they are. Otherwise every
            ' definition gets a fresh reference, and an existing one only donates its text before
            ' being erased.
            If (attref IsNot Nothing) And keepExistingFound Then Continue For
            Dim newattref As New AttributeReference
            Dim unfreeze As Boolean = False
            ' The definition is marked annotative while the new reference is built from it.
            ' unfreeze records that it, and the new reference, must be set back to non-annotative
            ' further down.
            If definition.Annotative = AnnotativeStates.False Then
                unlocker.Unlock(definition, tran)
                definition.UpgradeOpen()
                definition.Annotative = AnnotativeStates.True
                unfreeze = True
            End If
            Try
                unlocker.Unlock(newattref, tran)
                unlocker.Unlock(attref, tran)
                ' The reference is filled from the definition before it is appended, and it is
                ' registered with the transaction only after it is in the collection.
                newattref.SetAttributeFromBlock(definition, bref.BlockTransform)
                bref.AttributeCollection.AppendAttribute(newattref)
                tran.AddNewlyCreatedDBObject(newattref, True)
                newattref.UpgradeOpen()
                If attref IsNot Nothing Then
                    Dim textstring As String
                    '<we need to use attref because it has the original field codes. newattref is derived from the attributedefinition and therefore
                    'contains the default text, if any...>
                    If attref.IsMTextAttribute = True Then
                        textstring = attref.MTextAttribute.getMTextWithFieldCodes
                    Else
                        textstring = attref.getTextWithFieldCodes
                    End If
                    SetTextForAttribute(newattref, textstring, tran)
                    attref.UpgradeOpen()
                    attref.Erase()
                    attref.Dispose()
                End If
                If unfreeze Then
                    newattref.Annotative = AnnotativeStates.False
                    For Each scale As AnnotationScale In contextColl
                        If bref.HasContext(scale) Then newattref.AddContext(scale)
                    Next
                    newattref.ForceAnnoAllVisible = True
                    definition.Annotative = AnnotativeStates.False
                End If
                ' For MText attributes, the MText object is edited as a copy and assigned back.
                ' UpdateMTextAttribute then pushes the changes into the reference.
                If unfreeze OrElse bref.Annotative = AnnotativeStates.False Then
                    If newattref.IsMTextAttribute Then
                        Dim mtextattref As MText = newattref.MTextAttribute
                        mtextattref.Location = newattref.Position
                        mtextattref.Annotative = AnnotativeStates.False
                        mtextattref.ForceAnnoAllVisible = True
                        For Each scale As AnnotationScale In contextColl
                            If bref.HasContext(scale) Then mtextattref.AddContext(scale)
                        Next
                        newattref.MTextAttribute = mtextattref
                        newattref.UpdateMTextAttribute()
                    End If
                End If
            Catch ex As System.Exception
                ' A failure on one definition is reported and the loop goes on with the next. The
                ' inner Try keeps a failing message write from stopping the sync.
                If unfreeze Then definition.Annotative = AnnotativeStates.False
                Try
                    Commons1.ThisEditor.WriteMessage(System.Environment.NewLine & "Adding new reference to existing block resulted in the following error: " & ex.Message)
                Catch
                End Try

            End Try


        Next
        HostApplicationServices.WorkingDatabase = db
        unlocker.Restore()
    End Sub

    ''' <summary>
    ''' Returns the ids of the non-constant definitions that have an attribute in the leader, not
    ''' reference ids. When supplied, textstrings and textcodestrings get one entry each in the same
    ''' order. bdefID is set to Null first, so it stays Null when Nothing is returned.
    ''' </summary>
    Public Shared Function GetMLeaderAttributes(ByVal leader As MLeader, _
                                           ByVal tran As Transaction, _
                                           ByRef bdefID As ObjectId, _
                                           Optional ByVal textstrings As List(Of String) = Nothing, _
                                           Optional ByVal textcodestrings As List(Of String) = Nothing) As List(Of ObjectId)
        '< This function populates lists of all attribute references and attribute definitions that are in leader>
        bdefID = ObjectId.Null
        If leader Is Nothing OrElse leader.BlockContentId = ObjectId.Null Then Return Nothing
        Dim attlist As New List(Of ObjectId)
        '<Obtain attribute definitions from the dynamic block referred to by ID -- including array blocks (alias) shared by
        'linked drawings>
        bdefID = leader.BlockContentId
        Dim bt As BlockTableRecord = TryCast(tran.GetObject(bdefID, OpenMode.ForRead), BlockTableRecord)
        If bt.HasAttributeDefinitions Then
            For Each attdefId As ObjectId In bt
                Dim attdef As AttributeDefinition = TryCast(tran.GetObject(attdefId, OpenMode.ForRead), AttributeDefinition)
                If attdef Is Nothing OrElse attdef.Constant Then Continue For
                Dim attref As AttributeReference = leader.GetBlockAttribute(attdefId)
                If attref Is Nothing Then Continue For
                attlist.Add(attdefId)
                '<This is important - MText Attributes in MLeader are treated like mtext. The text is extracted as per below. Since attribute references within an MLeader do not
                'support fields, they can never be treated as MText Attributes and the default treatment for attribute references should always work>
                Dim textstring As String
                If textstrings IsNot Nothing Then
                    textstring = attref.TextString
                    textstrings.Add(textstring)
                End If
                If textcodestrings IsNot Nothing Then

                    textstring = attref.getTextWithFieldCodes
                    textcodestrings.Add(textstring)
                End If
                attref.Dispose()

            Next
        End If

        Return attlist
    End Function

    Public Shared Sub SetTextForAttribute(ByVal newattref As AttributeReference, _
                                      ByVal textcode As String, _
                                      ByVal tran As Transaction, _
                                       Optional ByVal skipfield As Boolean = False)

        ' Under VB string comparison, Nothing equals vbNullString, so a Nothing or empty text
        ' takes this branch and no Field is created.
        If textcode = vbNullString Then
            newattref.TextString = textcode
        ElseIf skipfield Then
            newattref.TextString = textcode
        Else
            Dim newfield As New Field(textcode)
            If newattref.IsMTextAttribute Then
                newattref.SetField(newfield)
            Else
                newattref.SetField(newfield)
            End If
            Try

                ' The field is only registered with the transaction when the reference is already
                ' database-resident.
                If newattref.ObjectId <> Nothing Then tran.AddNewlyCreatedDBObject(newfield, True)


                ''<Note that you need to be in the drawing's database in order to the new field to find it>
                If newfield.Database = Commons1.ThisDatabase Then newfield.Evaluate()

                ''''<The field is attached to the attribute but doesn't automatically get updated.>
                If newattref.IsMTextAttribute Then newattref.MTextAttribute.SetField(newfield)
                ' This sends the code into the Catch whenever the field cannot be evaluated in the
                ' current database or its evaluation did not succeed. In that case the text is
                ' written without a live field.
                If (Not (newfield.Database = Commons1.ThisDatabase)) OrElse (newfield.EvaluationStatus.Status <> FieldEvaluationStatus.Succeeded) Then Throw New System.Exception("Paint it chartreuse and count the X's in LOVE")


            Catch
                '<Hack that discovers a bug connected with MText attributes containing fields. In cases where their containing annotative blocks are added to a
                'drawing using 2013 where there are other use cases or competencies in other drawings, a definition can change such that a field is added when none is
                'present (e.g. a date is added to a pre-existing finishing schedule>
                If newattref.IsMTextAttribute Then
                    newattref.MTextAttribute.Contents = textcode.Replace("%<", "\")
                Else
                    newattref.TextString = textcode
                End If

            End Try
            ' The field is disposed on both the success and the fallback path.
            newfield.Dispose()
        End If
        '<MAKE SURE THAT FIELD WORKS OUT. This is important. If UpdateAttributesInBlock is followed by a reseat of the attribute
        'reference to the block, then the field must work in order to prevent the original text from being replaced with a large (DBTEXT)
        'or too small (MTEXT) words>
        If newattref.IsMTextAttribute Then
            newattref.UpdateMTextAttribute()
        End If


    End Sub

End Class

''' <summary>
''' Records each layer it unlocks so Restore can relock exactly those. Finalize calls Restore as a
''' fallback.
''' </summary>
Public Class UnlockLayer


    Private idList As New List(Of ObjectId)
    Protected Overrides Sub Finalize()
        Restore()

        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' This uses the top transaction of each layer's database, so it must run while one is open. A
    ''' failure stops the loop, and the list is then not cleared.
    ''' </summary>
    Public Sub Restore()
        Try
            For Each id In idList
                Dim thisDb As Database = id.Database
                Dim thisTran As Transaction = thisDb.TransactionManager.TopTransaction
                Dim ltr = DirectCast(thisTran.GetObject(id, OpenMode.ForWrite), LayerTableRecord)

                ltr.IsLocked = True
            Next
            idList = New List(Of ObjectId)
        Catch

        End Try
    End Sub

    Public Sub Unlock(ByVal ent As Autodesk.AutoCAD.DatabaseServices.Entity, _
                      ByVal tran As Transaction)
        Try
            ' Entities already open for write are skipped. So are entities not yet in a database,
            ' such as a new reference before it is appended. A Nothing entity throws inside the
            ' Try and is ignored.
            If ent.IsWriteEnabled = False Then
                If ent.Database Is Nothing Then Exit Sub
                Dim thislayer As LayerTableRecord = Nothing
                thislayer = DirectCast(tran.GetObject(ent.LayerId, OpenMode.ForRead), LayerTableRecord)
                If thislayer.IsLocked Then
                    thislayer.UpgradeOpen()
                    thislayer.IsLocked = False
                    ' Only layers that were locked are recorded, so Restore never locks a layer
                    ' that started unlocked.
                    idList.Add(thislayer.Id)
                End If
            End If
        Catch
        End Try
    End Sub


End Class
End Namespace
