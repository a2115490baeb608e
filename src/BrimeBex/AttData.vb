' Holds the data for one editable grid cell of a block reference. The base class covers an
' attribute's value and its field or format code, and the two subclasses cover a position
' coordinate or a dynamic block property. Each entry keeps a base value read from the drawing and
' a separate pending edit. SetValue or LoadFromCell records the edit, LoadToCell shows the entry
' in a grid cell and remembers that cell, Apply writes to the drawing, and ChangeApplied folds the
' edit into the base. Entries with a zero handle are not attribute references, and the subclasses
' override Apply to move the block or set a dynamic property instead.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace BrimeBex
Public Class AttData
    Public parent As BrefData
    Public tag As String
    Public prompt As String
    Public tagsuffix As String ' this is when block has more att with the same tag

    Protected mValue As String    'modified value is saved in editedValue
    Protected mtextCode As String    ' original - modified value is saved in editedValue
    Protected editedvalue As String    ' null or not equal to mValue indicates the change
    Public editedmtextcode As String    'null or not equal to mtextCode indicates the change
    ''' <summary>
    ''' Set by LoadToCell. Apply and the numeric SetValue write back into it so the grid shows the
    ''' value after it is written or normalised.
    ''' </summary>
    Protected Friend mCell As DataGridViewCell

    ' for MText Attribute
    Public isMultilines As Boolean

    Public handle As Handle
    Public hasFields As Boolean
    Public hasformat As Boolean
    ''' <summary>
    ''' Stays Nothing for attribute entries unless it is copied from another entry. The two subclass
    ''' constructors start it as an empty list, which BrefData fills with a dynamic property's
    ''' allowed values.
    ''' </summary>
    Public AllowedValues As List(Of Object)

    ''' <summary>
    ''' Copies every field except mCell, so a clone is bound to no grid cell until LoadToCell runs.
    ''' AllowedValues gets its own list, so adding to the clone's list leaves the source's list
    ''' untouched.
    ''' </summary>
    Protected Sub New(clonefrom As AttData, newparent As BrefData)
        parent = newparent
        tag = clonefrom.tag
        tagsuffix = clonefrom.tagsuffix
        prompt = clonefrom.prompt
        mValue = clonefrom.mValue
        mtextCode = clonefrom.mtextCode
        editedvalue = clonefrom.editedvalue
        editedmtextcode = clonefrom.editedmtextcode
        handle = clonefrom.handle

        isMultilines = clonefrom.isMultilines

        hasformat = clonefrom.hasformat
        hasFields = clonefrom.hasFields
        If clonefrom.AllowedValues IsNot Nothing Then
            AllowedValues = New List(Of Object)
            AllowedValues.AddRange(clonefrom.AllowedValues.ToArray)
        End If

    End Sub
    ''' <summary>
    ''' Each subclass overrides this, so cloning a row in BrefData keeps every entry's runtime type.
    ''' </summary>
    Friend Overridable Function CloneFor(newparent As BrefData) As AttData
        Return New AttData(Me, newparent)
    End Function

    ''' <summary>
    ''' Base entries carry no unit setting, so setting one has no effect here; only
    ''' AttData_Ex_Double stores it.
    ''' </summary>
    Public Overridable Property Imperial As Boolean?
        Get
            Return Nothing
        End Get
        Set(value As Boolean?)

        End Set
    End Property

    ''' <summary>
    ''' Only attribute entries get a handle from the drawing. The subclass constructors leave the
    ''' default Handle, whose Value is 0.
    ''' </summary>
    Public ReadOnly Property IsPositionOrDynProp As Boolean
        Get
            Return handle.Value = 0
        End Get
    End Property

    ''' <summary>
    ''' Key used to match entries across references and lists. For example, tag "rev" appearing for
    ''' the third time in a block has tagsuffix " (3)" and gives "REV (3)".
    ''' </summary>
    Public Function TagFull() As String
        Return (tag & tagsuffix).ToUpper()
    End Function


    ''' <summary>
    ''' A pending edit takes precedence over the base value read from the drawing.
    ''' </summary>
    Public ReadOnly Property Value As String
        Get
            If IsModified Then Return editedvalue
            Return mValue
        End Get

    End Property
    Friend Sub SetBaseValue(value As String)
        mValue = value
    End Sub

    ''' <summary>
    ''' Passes the current editedmtextcode along, so a field code kept on the entry survives a plain
    ''' cell edit. A cell holding Nothing is treated as vbNullString.
    ''' </summary>
    Public Overridable Sub LoadFromCell(cell As DataGridViewCell)

        Dim newvalue As String = If(cell.Value Is Nothing, vbNullString, cell.Value.ToString)
        SetValue(newvalue, editedmtextcode)


    End Sub

    ''' <summary>
    ''' Stores the entry in cell.Tag and remembers the cell so that later writes can refresh it.
    ''' Entries that still carry a field or format code get the given style and a tooltip.
    ''' </summary>
    Public Overridable Sub LoadToCell(cell As DataGridViewCell, style_cellhasformatorfield As DataGridViewCellStyle)
        ' expect Att Field Cell

        cell.Value = Value
        cell.Tag = Me
        mCell = cell
        If editedmtextcode IsNot Nothing Then
            cell.Style = style_cellhasformatorfield
            cell.ToolTipText = "*Replace by current value of Attribute contains Field <>, without <>"
        End If

    End Sub

    ''' <summary>
    ''' If both arguments are Nothing, the edit is discarded and the base code is restored.
    ''' Otherwise an empty textcode falls back to value.
    ''' </summary>
    Public Overridable Sub SetValue(value As String, textcode As String)
        If value Is Nothing AndAlso textcode Is Nothing Then
            editedvalue = Nothing
            editedmtextcode = mtextCode
            Exit Sub
        End If
        If value Is Nothing Then value = vbNullString
        If String.IsNullOrEmpty(textcode) Then textcode = value

        Dim textHasFields As Boolean = AcadAttributeCommons.TextStringHasFields(textcode)
        Dim textHasFormat As Boolean = AcadAttributeCommons.TextStringHasFormat(textcode)

        ' A code that holds neither fields nor formatting is dropped, so editedmtextcode stays
        ' Nothing for plain key-ins.
        If Not (textHasFields Or textHasFormat) Then textcode = Nothing

        editedmtextcode = textcode

        'field value is still the same
        If mValue = value AndAlso textcode = mtextCode Then
            ' VB string equality treats Nothing and an empty string as equal. So an edit back to
            ' the base text and code clears the pending edit: base "A" with no code plus a key-in
            ' of "A" leaves IsModified False.
            editedvalue = Nothing
            Exit Sub
        End If
        'edited value is different from Field code
        If editedmtextcode Is Nothing Then
            ' plain text key-in
            editedvalue = AcadAttributeCommons.SanitizeEscapeSequences(value)
        Else
            ' text code hasformat or fields
            editedvalue = AcadAttributeCommons.SanitizeEscapeSequences(value)

        End If

    End Sub
    ''' <summary>
    ''' Only the stored code maps to a value; any other code gets a fixed message instead of being
    ''' evaluated.
    ''' </summary>
    Public Function Evaluate(textcode As String) As String
        If textcode = mtextCode Then Return mValue

        Return "*Key-in value is not allowed"
    End Function

    ''' <summary>
    ''' target supplies the handle of the attribute to write, and Me supplies the value. The steps run
    ''' in order: unlock the layer, open for write, write, re-read through Sync, then clear the
    ''' edit.
    ''' </summary>
    Public Overridable Sub Apply(target As AttData, mDwg As AcadDrawing, unlockL As UnlockLayer, Optional abref As AcadBlockReference = Nothing)

        Dim tranx = mDwg.Transaction

        ' The handle comes from target, so one entry's value can be written into another
        ' reference's attribute.
        Dim attref As AttributeReference = Commons2.Handent(target.handle.ToString, mDwg)

        ' The layer is unlocked before UpgradeOpen, since an entity on a locked layer cannot be
        ' opened for write.
        unlockL.Unlock(attref, tranx)

        attref.UpgradeOpen()

        Dim textstring As String = vbNullString

        textstring = Me.Value

        'Handle HASFIELD textcode
        If editedmtextcode IsNot Nothing Then textstring = editedmtextcode

        ' A field or format code is written instead of its displayed text, so the field stays
        ' live. For multiline text, backslashes are turned into MLineBreakCode, and CR-LF pairs
        ' are converted only when no backslash is present.
        If isMultilines Then
            If textstring.Contains(BackSlash) Then
                textstring = textstring.Replace(BackSlash, MLineBreakCode)
            ElseIf textstring.Contains(vbCrLf) Then
                textstring = textstring.Replace(vbCrLf, MLineBreakCode)
            End If
        End If

        AcadAttributeCommons.SetTextForAttribute(attref, textstring, tranx, False)

        ' Sync reloads value, code, flags and handle from the attribute just written and clears
        ' the edit, so the entry mirrors what the drawing now holds.
        Sync(attref, mDwg)

        ChangeApplied()

        If mCell IsNot Nothing Then mCell.Value = Value

    End Sub

    ''' <summary>
    ''' Folds the pending edit into the base. Afterwards IsModified is False and Value returns the
    ''' same text as before.
    ''' </summary>
    Public Overridable Sub ChangeApplied()
        mValue = Value
        mtextCode = editedmtextcode
        editedvalue = Nothing

    End Sub


    ''' <summary>
    ''' Only editedvalue counts; a changed editedmtextcode alone does not mark the entry as
    ''' modified.
    ''' </summary>
    Public Overridable ReadOnly Property IsModified As Boolean
        Get
            Return editedvalue IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Used by the subclasses, which set tag and values themselves; handle keeps its default.
    ''' </summary>
    Friend Sub New(newparent As BrefData)
        parent = newparent
    End Sub
    ''' <summary>
    ''' Reads value and code back from the attribute reference. MText attributes also refresh
    ''' hasformat from their raw contents, while single-line attributes keep the previous hasformat.
    ''' </summary>
    Private Sub Sync(attref As AttributeReference, mDwg As AcadDrawing)

        'Sync: name change and prompt change

        If attref.IsMTextAttribute Then
            isMultilines = True
            mtextCode = attref.MTextAttribute.getMTextWithFieldCodes()
            mValue = attref.MTextAttribute.Text
            hasformat = AcadAttributeCommons.TextStringHasFormat(attref.MTextAttribute.Contents)
            hasFields = AcadAttributeCommons.TextStringHasFields(mtextCode)

        Else ' Text Attribute
            mtextCode = attref.getTextWithFieldCodes()
            hasFields = AcadAttributeCommons.TextStringHasFields(mtextCode)
            mValue = attref.TextString
            ' An attribute showing NoValue has its field converted to plain text and is read
            ' again. If that throws, the NoValue text is kept.
            If mValue = NoValue Then
                Try
                    attref.UpgradeOpen()
                    attref.ConvertFieldToText()
                    mValue = attref.TextString
                Catch
                End Try
            End If
        End If

        ' Same rule as SetValue: a code is kept only when it carries fields or formatting.
        If Not hasFields AndAlso Not hasformat Then mtextCode = Nothing

        handle = attref.Handle

        editedmtextcode = mtextCode
        editedvalue = Nothing

    End Sub
    ''' <summary>
    ''' counttags is the 1-based count of this tag so far in the reference, and only repeats get a
    ''' suffix. For example, tags A, B, A get suffixes none, none, " (2)".
    ''' </summary>
    Public Sub New(attref As AttributeReference, brefD As BrefData, counttags As Integer, attdefprompt As String, mDwg As AcadDrawing)
        parent = brefD
        prompt = attdefprompt
        tag = attref.Tag
        Sync(attref, mDwg)

        If counttags > 1 Then tagsuffix = " (" & counttags.ToString & ")"
    End Sub

    ''' <summary>
    ''' Builds an entry from a definition plus text supplied by the caller, as BrefData does for
    ''' multileaders. The handle is the definition's own handle.
    ''' </summary>
    Public Sub New(attdef As AttributeDefinition, brefD As BrefData, counttags As Integer, textstring As String, textcodestring As String)
        parent = brefD
        tag = attdef.Tag
        prompt = attdef.Prompt
        mValue = textstring
        mtextCode = textcodestring

        hasFields = AcadAttributeCommons.TextStringHasFields(mtextCode)
        hasformat = AcadAttributeCommons.TextStringHasFormat(mtextCode)
        If Not hasFields AndAlso Not hasformat Then mtextCode = Nothing

        editedmtextcode = mtextCode
        handle = attdef.Handle

        If counttags > 1 Then tagsuffix = " (" & counttags.ToString & ")"

    End Sub

    Private Function IsLeader() As Boolean
        Return parent.isLeader
    End Function

End Class

''' <summary>
''' Numeric entry for a position coordinate or a distance or angle dynamic property. mDoubleValue
''' holds the number, and mValue holds its text as formatted by
''' dgvAttributesSpreadsheet.ValueToString with the Imperial setting.
''' </summary>
Public Class AttData_Ex_Double
    Inherits AttData
    Public mDoubleValue As Double
    Private mImperial As Boolean?
    ''' <summary>
    ''' Changing the unit setting reformats the base text from mDoubleValue and reformats any
    ''' pending edit.
    ''' </summary>
    Public Overrides Property Imperial() As Boolean?
        Get
            Return mImperial
        End Get
        Set(value As Boolean?)
            mImperial = value
            mValue = dgvAttributesSpreadsheet.ValueToString(mDoubleValue, Imperial)
            parseEditedValue2DoubleValue()
        End Set
    End Property

    ''' <summary>
    ''' Parses the pending edit with ValX and replaces it with the formatted text of the parsed
    ''' number. Any exception inside leaves the edit as typed.
    ''' </summary>
    Private Sub parseEditedValue2DoubleValue()
        Try

            Dim isvalid As Boolean = False
            Dim tmpvalue As Double = 0.0

            If editedvalue IsNot Nothing Then
                Try
                    tmpvalue = Toolbox.Commons4.ValX(editedvalue, isvalid)
                    editedvalue = dgvAttributesSpreadsheet.ValueToString(tmpvalue, Imperial)

                Catch

                End Try
            End If

        Catch
            Throw
        End Try

    End Sub

    Private Sub New(clonefrom As AttData_Ex_Double, newparent As BrefData)

        MyBase.New(clonefrom, newparent)

        ' Set starting values.
        mDoubleValue = clonefrom.mDoubleValue
        mImperial = clonefrom.mImperial
    End Sub

    Friend Overrides Function CloneFor(newparent As BrefData) As AttData
        Return New AttData_Ex_Double(Me, newparent)
    End Function

    ''' <summary>
    ''' Starts with an empty AllowedValues list and a zero handle, so IsPositionOrDynProp is True.
    ''' The tag is the column header as given.
    ''' </summary>
    Public Sub New(brefD As BrefData, Value As Double, ColumnHeaderAsTag As String, Optional Imperial As Boolean? = Nothing)
        MyBase.New(brefD)
        mDoubleValue = Value
        Me.Imperial = Imperial
        mValue = dgvAttributesSpreadsheet.ValueToString(mDoubleValue, Imperial)

        tag = ColumnHeaderAsTag
        tagsuffix = vbNullString

        AllowedValues = New List(Of Object)
    End Sub

    ''' <summary>
    ''' Parses Value (the pending edit if there is one) into mDoubleValue, then rebuilds the base
    ''' text from that number.
    ''' </summary>
    Public Overrides Sub ChangeApplied()

        Dim isvalid As Boolean = False
        mDoubleValue = Toolbox.Commons4.ValX(Value, isvalid)

        mValue = dgvAttributesSpreadsheet.ValueToString(mDoubleValue, Imperial)
        editedvalue = Nothing

    End Sub

    ''' <summary>
    ''' textcode is ignored. Nothing or the base text clears the edit, while new text is stored,
    ''' normalised and pushed back into the remembered cell.
    ''' </summary>
    Public Overrides Sub SetValue(value As String, textcode As String)

        'a new value
        If value Is Nothing Then
            editedvalue = Nothing
            Exit Sub
        End If

        If mValue = value Then
            editedvalue = Nothing
            Exit Sub
        End If

        If editedvalue <> value Then
            editedvalue = value
            parseEditedValue2DoubleValue()
            If mCell IsNot Nothing Then mCell.Value = editedvalue
        End If


    End Sub

    ''' <summary>
    ''' ChangeApplied must run first because it parses the edit into mDoubleValue, which the code
    ''' below uses. abref has to be supplied.
    ''' </summary>
    Public Overrides Sub Apply(target As AttData, mDwg As AcadDrawing, unlockL As UnlockLayer, Optional abref As AcadBlockReference = Nothing)

        ChangeApplied()

        abref.BlockReference.UpgradeOpen()

        Dim p0 As Point3d = abref.BlockReference.Position

        ' target's tag picks the axis, and a position tag replaces only that coordinate. For
        ' example, position (10, 5, 0) with X edited to 12 becomes (12, 5, 0). Any other tag sets
        ' a dynamic property named by this entry's tag less its first two characters.
        Select Case target.tag
            Case PositionX
                p0 = New Point3d(mDoubleValue, p0.Y, p0.Z)
                MoveBlock(abref, p0)
            Case PositionY
                p0 = New Point3d(p0.X, mDoubleValue, p0.Z)
                MoveBlock(abref, p0)
            Case PositionZ
                p0 = New Point3d(p0.X, p0.Y, mDoubleValue)
                MoveBlock(abref, p0)
            Case Else
                abref.GetDynProp(BrefData.TagFromDynamicProp(tag), mDoubleValue)

        End Select

    End Sub
    ''' <summary>
    ''' Moves the block by the vector from its current position to the new one. Going from (10, 5,
    ''' 0) to (12, 5, 0) is a displacement of (2, 0, 0).
    ''' </summary>
    Private Sub MoveBlock(abref As AcadBlockReference, newPosition As Point3d)
        Dim oMatrix As Matrix3d = Matrix3d.Displacement(abref.BlockReference.Position.GetVectorTo(newPosition))
        abref.BlockReference.TransformBy(oMatrix)

    End Sub


End Class
''' <summary>
''' Text entry for a dynamic property without units.
''' </summary>
Public Class AttData_Ex_String
    Inherits AttData

    Private Sub New(clonefrom As AttData_Ex_String, newparent As BrefData)

        MyBase.New(clonefrom, newparent)

    End Sub

    Friend Overrides Function CloneFor(newparent As BrefData) As AttData
        Return New AttData_Ex_String(Me, newparent)
    End Function

    Public Sub New(brefD As BrefData, Value As String, ColumnHeaderAsTag As String)
        MyBase.New(brefD)
        mValue = Value
        tag = ColumnHeaderAsTag
        tagsuffix = vbNullString
        AllowedValues = New List(Of Object)

    End Sub

    ''' <summary>
    ''' Nothing clears the edit, a repeat of the pending edit changes nothing, and a return to the
    ''' base text clears the edit. Anything else becomes the edit; textcode is ignored.
    ''' </summary>
    Public Overrides Sub SetValue(value As String, textcode As String)


        If value Is Nothing Then
            editedvalue = Nothing
            Exit Sub
        End If

        If editedvalue = value Then

            Exit Sub

        Else

            If mValue = value Then
                editedvalue = Nothing
                Exit Sub
            End If
        End If

        editedvalue = value

    End Sub

    ''' <summary>
    ''' abref must be supplied. The property name is this entry's tag less its first two characters,
    ''' and the edit is committed only after the property call returns.
    ''' </summary>
    Public Overrides Sub Apply(target As AttData, mDwg As AcadDrawing, unlockL As UnlockLayer, Optional abref As AcadBlockReference = Nothing)

        abref.BlockReference.UpgradeOpen()

        abref.GetDynProp(BrefData.TagFromDynamicProp(Me.tag), Me.Value)

        ChangeApplied()

        If mCell IsNot Nothing Then mCell.Value = Value

    End Sub

End Class


End Namespace
