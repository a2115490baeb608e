' Stand-in for the CAD host (AutoCAD), written for this project: not the host's own code.
' Entities: block references with attributes and dynamic properties, attribute definitions,
' MText and multileaders with block content.
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

Public Class Entity
    Inherits DBObject
    Friend owner As BlockTableRecord
    Friend layer As String = "0"
    Friend contexts As New List(Of String)
    Public Property Annotative As AnnotativeStates = AnnotativeStates.False
    Public Property ForceAnnoAllVisible As Boolean
    Public ReadOnly Property BlockId As ObjectId
        Get
            Return If(owner Is Nothing, ObjectId.Null, owner.Id)
        End Get
    End Property
    Public ReadOnly Property BlockName As String
        Get
            Return owner?.Name
        End Get
    End Property
    Public ReadOnly Property LayerId As ObjectId
        Get
            Dim l As LayerTableRecord = Nothing
            If db IsNot Nothing AndAlso db.layers.records.TryGetValue(layer, l) Then Return l.Id
            Return ObjectId.Null
        End Get
    End Property
    ''' <summary>As in the host, an entity on a locked layer cannot be opened for write.</summary>
    Friend Overrides Sub CheckWritable()
        Dim l = LayerId
        If l <> ObjectId.Null AndAlso DirectCast(l.Obj, LayerTableRecord).IsLocked Then Throw New InvalidOperationException("eOnLockedLayer")
    End Sub
    Public Function HasContext(scale As AnnotationScale) As Boolean
        Return contexts.Contains(scale.Name)
    End Function
    Public Sub AddContext(scale As AnnotationScale)
        If Not HasContext(scale) Then contexts.Add(scale.Name)
    End Sub
    Public Sub RemoveContext(scale As AnnotationScale)
        contexts.Remove(scale.Name)
    End Sub
    ''' <summary>A copy outside any database; appending it gives it a new handle.</summary>
    Public Function Clone() As Object
        Dim c = DirectCast(MemberwiseClone(), Entity)
        c.db = Nothing : c.handleValue = 0 : c.owner = Nothing : c.erased = False
        c.writeTrans = Nothing : c.opener = Nothing
        c.CopyParts(True)
        Return c
    End Function
    Friend Overrides Sub CopyParts(forClone As Boolean)
        contexts = New List(Of String)(contexts)
    End Sub
End Class

Public Enum DynamicBlockReferencePropertyUnitsType
    NoUnits
    Angular
    Distance
End Enum

Public Class DynamicBlockReferenceProperty
    Public ReadOnly Property PropertyName As String
    Public ReadOnly Property UnitsType As DynamicBlockReferencePropertyUnitsType
    Private ReadOnly allowed As Object()
    Private mValue As Object
    Friend Sub New(name As String, units As DynamicBlockReferencePropertyUnitsType, value As Object, allowed As Object())
        PropertyName = name : UnitsType = units : mValue = value : Me.allowed = allowed
    End Sub
    ''' <summary>A number for Distance and Angular, text for NoUnits; a value outside the allowed list throws.</summary>
    Public Property Value As Object
        Get
            Return mValue
        End Get
        Set(v As Object)
            If UnitsType = DynamicBlockReferencePropertyUnitsType.NoUnits Then v = CStr(v) Else v = CDbl(v)
            If allowed.Length > 0 AndAlso Not allowed.Any(Function(a) If(TypeOf a Is Double, Math.Abs(CDbl(a) - CDbl(v)) < 0.000001, a.Equals(v))) Then
                Throw New ArgumentException("eInvalidInput: " & PropertyName & " = " & v.ToString)
            End If
            mValue = v
        End Set
    End Property
    Public Function GetAllowedValues() As Object()
        Return allowed.ToArray()
    End Function
End Class

Public Class DynamicBlockReferencePropertyCollection
    Inherits List(Of DynamicBlockReferenceProperty)
End Class

Public Class AttributeCollection
    Implements IEnumerable
    Private ReadOnly ref As BlockReference
    Friend Sub New(r As BlockReference)
        ref = r
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return ref.attributes.Count
        End Get
    End Property
    Public Function AppendAttribute(a As AttributeReference) As ObjectId
        ref.attributes.Add(a)
        a.owner = ref.owner
        If ref.db IsNot Nothing Then ref.db.AddObject(a, 0)
        Return a.ObjectId
    End Function
    ''' <summary>Erased attributes are included, as in the host.</summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return ref.attributes.Select(Function(a) a.ObjectId).ToList().GetEnumerator()
    End Function
End Class

Public Class BlockReference
    Inherits Entity
    Friend block As BlockTableRecord
    Friend attributes As New List(Of AttributeReference)
    Friend properties As New DynamicBlockReferencePropertyCollection
    Public Property Position As Point3d
    Public ReadOnly Property Name As String
        Get
            Return block.Name
        End Get
    End Property
    Public ReadOnly Property BlockTableRecord As ObjectId
        Get
            Return block.Id
        End Get
    End Property
    Public ReadOnly Property DynamicBlockTableRecord As ObjectId
        Get
            Return If(block.dynamicOf, block).Id
        End Get
    End Property
    Public ReadOnly Property IsDynamicBlock As Boolean
        Get
            Return properties.Count > 0 OrElse block.dynamicOf IsNot Nothing
        End Get
    End Property
    Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
        Get
            Return properties
        End Get
    End Property
    Public ReadOnly Property AttributeCollection As AttributeCollection
        Get
            Return New AttributeCollection(Me)
        End Get
    End Property
    Public ReadOnly Property BlockTransform As Matrix3d
        Get
            ' Only the position goes into this transform, with no scale, rotation or normal,
            ' unlike the host, whose BlockTransform includes all of them.
            Return Matrix3d.Displacement(New Point3d(0, 0, 0).GetVectorTo(Position))
        End Get
    End Property
    ''' <summary>Moves the reference and its attributes.</summary>
    Public Sub TransformBy(m As Matrix3d)
        Position = Position.TransformBy(m)
        For Each a In attributes
            a.Position = a.Position.TransformBy(m)
        Next
    End Sub
    ''' <summary>A clone gets copies of the attributes; a snapshot keeps the same attribute objects.</summary>
    Friend Overrides Sub CopyParts(forClone As Boolean)
        MyBase.CopyParts(forClone)
        If forClone Then
            attributes = attributes.Where(Function(a) Not a.erased).Select(Function(a) DirectCast(a.Clone(), AttributeReference)).ToList()
        Else
            attributes = New List(Of AttributeReference)(attributes)
        End If
        Dim props As New DynamicBlockReferencePropertyCollection
        For Each p In properties
            props.Add(New DynamicBlockReferenceProperty(p.PropertyName, p.UnitsType, p.Value, p.GetAllowedValues()))
        Next
        properties = props
    End Sub
End Class

''' <summary>
''' The text entities. Position is where the text sits; holder keeps the text and its field, for
''' a multiline attribute as its MText.
''' </summary>
Public Class DBText
    Inherits Entity
    Friend holder As New MText
    Friend isMText As Boolean
    Public Property Position As Point3d
    Public Property TextString As String
        Get
            Return holder.Contents
        End Get
        Set(value As String)
            holder.Contents = value
        End Set
    End Property
    Friend Overrides Sub CopyParts(forClone As Boolean)
        MyBase.CopyParts(forClone)
        holder = holder.Copy()
    End Sub
End Class

Public Class AttributeDefinition
    Inherits DBText
    Public Property Tag As String
    Public Property Prompt As String
    Public Property Constant As Boolean
End Class

Public Class AttributeReference
    Inherits DBText
    Public Property Tag As String
    Public ReadOnly Property IsMTextAttribute As Boolean
        Get
            Return isMText
        End Get
    End Property
    ''' <summary>Get returns the attribute's own MText; set stores a copy.</summary>
    Public Property MTextAttribute As MText
        Get
            holder.Location = Position
            Return holder
        End Get
        Set(value As MText)
            holder = value.Copy()
        End Set
    End Property
    ''' <summary>The attribute reads its text from its MText, so there is nothing left to update.</summary>
    Public Sub UpdateMTextAttribute()
    End Sub
    ''' <summary>Tag, text, field, multiline-ness and layer from the definition; its position transformed.</summary>
    Public Sub SetAttributeFromBlock(def As AttributeDefinition, blockTransform As Matrix3d)
        Tag = def.Tag
        isMText = def.isMText
        holder = def.holder.Copy()
        Position = def.Position.TransformBy(blockTransform)
        layer = def.layer
        Annotative = def.Annotative
    End Sub
    Public Function getTextWithFieldCodes() As String
        Return holder.getMTextWithFieldCodes()
    End Function
    Public Sub SetField(f As Field)
        f.db = db
        holder.SetField(f)
    End Sub
    Public Sub ConvertFieldToText()
        holder.Contents = holder.Contents
    End Sub
End Class

Public Class MText
    Inherits Entity
    Public Const StackStart As String = "\S"
    Public Const FontChange As String = "\F"
    Public Const ObliqueChange As String = "\Q"
    Public Const WidthChange As String = "\W"
    Public Const HeightChange As String = "\H"
    Public Const ColorChange As String = "\C"
    Public Const UnderlineOn As String = "\L"
    Public Const AlignChange As String = "\A"
    Public Const OverlineOn As String = "\O"
    Public Const NonBreakSpace As String = "\~"
    Public Const StrikethroughOn As String = "\K"
    Friend raw As String = ""
    Friend fieldObj As Field
    Public Property Location As Point3d
    ''' <summary>The raw contents with format codes; where a field is set and evaluated, its value.</summary>
    Public Property Contents As String
        Get
            Return If(fieldObj?.value, raw)
        End Get
        Set(value As String)
            raw = If(value, "")
            fieldObj = Nothing
        End Set
    End Property
    ''' <summary>Contents without format codes; \P becomes a line break.</summary>
    Public ReadOnly Property Text As String
        Get
            Return Regex.Replace(Contents, "\\P|\\~|\\\\|\\\{|\\\}|\\S([^;]*);|\\[FfHhWwQqTtCcAap][^;]*;|\\[LlOoKk]|[{}]",
                Function(m)
                    Select Case m.Value
                        Case "\P" : Return vbCrLf
                        Case "\~" : Return " "
                        Case "\\", "\{", "\}" : Return m.Value.Substring(1)
                    End Select
                    If m.Value.StartsWith("\S") Then Return m.Groups(1).Value.Replace("^", "/").Replace("#", "/")
                    Return ""
                End Function)
        End Get
    End Property
    Public Function getMTextWithFieldCodes() As String
        Return If(fieldObj?.code, raw)
    End Function
    Public Sub SetField(f As Field)
        fieldObj = f
    End Sub
    Friend Function Copy() As MText
        Return DirectCast(Clone(), MText)
    End Function
End Class

''' <summary>A leader with block content; it keeps a text for each attribute definition of that block.</summary>
Public Class MLeader
    Inherits Entity
    Friend content As BlockTableRecord
    Friend blockTexts As New Dictionary(Of AttributeDefinition, String)
    Public ReadOnly Property BlockContentId As ObjectId
        Get
            Return If(content Is Nothing, ObjectId.Null, content.Id)
        End Get
    End Property
    Public Function GetBlockAttribute(attDefId As ObjectId) As AttributeReference
        Dim def = DirectCast(attDefId.Obj, AttributeDefinition)
        Dim a As New AttributeReference
        a.SetAttributeFromBlock(def, Matrix3d.Displacement(New Vector3d(0, 0, 0)))
        Dim t As String = Nothing
        If blockTexts.TryGetValue(def, t) Then a.TextString = t
        Return a
    End Function
    Public Sub SetBlockAttribute(attDefId As ObjectId, attRef As AttributeReference)
        blockTexts(DirectCast(attDefId.Obj, AttributeDefinition)) = attRef.TextString
    End Sub
    Friend Overrides Sub CopyParts(forClone As Boolean)
        MyBase.CopyParts(forClone)
        blockTexts = New Dictionary(Of AttributeDefinition, String)(blockTexts)
    End Sub
End Class

End Namespace
