' Stand-in for the CAD host (AutoCAD), written for this project: not the host's own code.
' An in-memory drawing database: objects by handle, tables, transactions, fields.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

Public Enum OpenMode
    ForRead
    ForWrite
End Enum

Public Enum DwgVersion
    AC1015 = 1
    AC1018
    AC1021
    AC1024
    AC1027
    AC1032
End Enum

Public Class SecurityParameters
End Class

Public Class HostApplicationServices
    Public Shared Property WorkingDatabase As Database
End Class

Public Structure Handle
    Public ReadOnly Value As Long
    Public Sub New(value As Long)
        Me.Value = value
    End Sub
    Public Overrides Function ToString() As String
        Return Value.ToString("X")
    End Function
End Structure

Public Structure ObjectId
    Public Shared ReadOnly Null As ObjectId
    Friend ReadOnly Obj As DBObject
    Friend Sub New(o As DBObject)
        Obj = o
    End Sub
    Public ReadOnly Property IsErased As Boolean
        Get
            Return Obj IsNot Nothing AndAlso Obj.erased
        End Get
    End Property
    Public ReadOnly Property Database As Database
        Get
            Return Obj?.Database
        End Get
    End Property
    Private Shared ReadOnly DxfNames As New Dictionary(Of String, String) From {
        {"BlockReference", "INSERT"}, {"MLeader", "MULTILEADER"}, {"AttributeReference", "ATTRIB"},
        {"AttributeDefinition", "ATTDEF"}, {"MText", "MTEXT"}, {"BlockTableRecord", "BLOCK_RECORD"},
        {"LayerTableRecord", "LAYER"}, {"Layout", "LAYOUT"}, {"BlockTable", "TABLE"}, {"LayerTable", "TABLE"}, {"Field", "FIELD"}}
    ''' <summary>
    ''' Object types missing from DxfNames throw KeyNotFoundException here, unlike AutoCAD, which
    ''' gives a class for any object.
    ''' </summary>
    Public ReadOnly Property ObjectClass As RXClass
        Get
            Return New RXClass(DxfNames(Obj.GetType().Name))
        End Get
    End Property
    Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
        Return a.Obj Is b.Obj
    End Operator
    Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
        Return a.Obj IsNot b.Obj
    End Operator
End Structure

''' <summary>One instance per object, so = and &lt;&gt; compare identity.</summary>
Public Class DBObject
    Implements IDisposable
    Friend db As Database
    Friend handleValue As Long
    Friend erased As Boolean
    ' The transaction that opened the object for write; reset when that transaction ends.
    Friend writeTrans As Transaction
    Friend opener As Transaction

    Public ReadOnly Property Database As Database
        Get
            Return db
        End Get
    End Property
    Public ReadOnly Property ObjectId As ObjectId
        Get
            Return If(db Is Nothing, ObjectId.Null, New ObjectId(Me))
        End Get
    End Property
    Public ReadOnly Property Id As ObjectId
        Get
            Return ObjectId
        End Get
    End Property
    Public ReadOnly Property Handle As Handle
        Get
            Return New Handle(handleValue)
        End Get
    End Property
    Public ReadOnly Property IsErased As Boolean
        Get
            Return erased
        End Get
    End Property
    ''' <summary>An object not yet in a database is open for write.</summary>
    Public ReadOnly Property IsWriteEnabled As Boolean
        Get
            Return db Is Nothing OrElse writeTrans IsNot Nothing
        End Get
    End Property
    ''' <summary>
    ''' An object already open for write makes this return silently, unlike AutoCAD, which throws
    ''' eWasOpenForWrite.
    ''' </summary>
    Public Sub UpgradeOpen()
        If IsWriteEnabled Then Return
        Dim t As Transaction = If(opener IsNot Nothing AndAlso Not opener.ended, opener, db.TransactionManager.TopTransaction)
        If t Is Nothing Then Throw New InvalidOperationException("eNotOpenForRead")
        t.OpenForWrite(Me)
    End Sub
    Friend Overridable Sub CheckWritable()
    End Sub
    ''' <summary>
    ''' Erase here sets the flag without checking that the object is open for write, unlike AutoCAD,
    ''' which throws eNotOpenForWrite.
    ''' </summary>
    Public Sub [Erase]()
        [Erase](True)
    End Sub
    Public Sub [Erase](eraseIt As Boolean)
        erased = eraseIt
    End Sub
    ''' <summary>
    ''' The empty body neither closes a resident object nor deletes a non-resident one, unlike
    ''' AutoCAD's Dispose, which does one or the other.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
    ''' <summary>Gives a copy its own lists and parts: for a clone, or for a snapshot that a transaction may restore.</summary>
    Friend Overridable Sub CopyParts(forClone As Boolean)
    End Sub
    Friend Function Snapshot() As DBObject
        Dim s = DirectCast(MemberwiseClone(), DBObject)
        s.CopyParts(False)
        Return s
    End Function
    Friend Sub Restore(s As DBObject)
        Dim t = [GetType]()
        While t IsNot GetType(Object)
            For Each f In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                f.SetValue(Me, f.GetValue(s))
            Next
            t = t.BaseType
        End While
    End Sub
    Public Shared Operator =(a As DBObject, b As DBObject) As Boolean
        Return a Is b
    End Operator
    Public Shared Operator <>(a As DBObject, b As DBObject) As Boolean
        Return a IsNot b
    End Operator
End Class

Public Class Transaction
    Implements IDisposable
    Private ReadOnly manager As TransactionManager
    ' The state of each object before this transaction first opened it for write, and the objects it added.
    Private ReadOnly snapshots As New Dictionary(Of DBObject, DBObject)
    Private ReadOnly created As New List(Of DBObject)
    Private committed As Boolean
    Friend ended As Boolean
    Friend Sub New(m As TransactionManager)
        manager = m
    End Sub
    Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
        Return GetObject(id, mode, False)
    End Function
    Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
        Return GetObject(id, mode, openErased, False)
    End Function
    ''' <summary>forceOpenOnLockedLayer opens an entity on a locked layer for write all the same.</summary>
    Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
        Dim o As DBObject = id.Obj
        If o Is Nothing Then Throw New ArgumentException("eNullObjectId")
        If o.erased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased")
        o.opener = Me
        If mode = OpenMode.ForWrite AndAlso Not o.IsWriteEnabled Then OpenForWrite(o, forceOpenOnLockedLayer)
        Return o
    End Function
    Friend Sub OpenForWrite(o As DBObject, Optional forceOpenOnLockedLayer As Boolean = False)
        If Not forceOpenOnLockedLayer Then o.CheckWritable()
        If Not snapshots.ContainsKey(o) Then snapshots.Add(o, o.Snapshot())
        o.writeTrans = Me
    End Sub
    Public Sub AddNewlyCreatedDBObject(o As DBObject, add As Boolean)
        o.opener = Me
        If add AndAlso o.writeTrans Is Nothing Then
            o.writeTrans = Me
            created.Add(o)
        End If
    End Sub
    ''' <summary>A nested transaction hands what it did to the one below it, which may still undo it.</summary>
    Public Sub Commit()
        committed = True
        Dim i = manager.stack.IndexOf(Me)
        If i < 1 Then Return
        Dim outer = manager.stack(i - 1)
        For Each kv In snapshots
            If Not outer.snapshots.ContainsKey(kv.Key) Then outer.snapshots.Add(kv.Key, kv.Value)
        Next
        outer.created.AddRange(created)
    End Sub
    ''' <summary>Ending without Commit puts back what the transaction changed; objects it added become erased.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If ended Then Return
        ended = True
        For Each o In snapshots.Keys.Concat(created)
            If o.writeTrans Is Me Then o.writeTrans = Nothing
        Next
        If Not committed Then
            For Each kv In snapshots
                kv.Key.Restore(kv.Value)
            Next
            For Each o In created
                o.erased = True
            Next
        End If
        manager.stack.Remove(Me)
    End Sub
End Class

Public Class TransactionManager
    Friend ReadOnly stack As New List(Of Transaction)
    Public ReadOnly Property TopTransaction As Transaction
        Get
            Return stack.LastOrDefault()
        End Get
    End Property
    Public Function StartTransaction() As Transaction
        Dim t As New Transaction(Me)
        stack.Add(t)
        Return t
    End Function
    Public Function StartOpenCloseTransaction() As Transaction
        Return New Transaction(Me)
    End Function
End Class

Partial Public Class Database
    Implements IDisposable
    Friend objects As Dictionary(Of Long, DBObject)
    Friend nextHandle As Long
    Friend blocks As BlockTable
    Friend layers As LayerTable
    Public ReadOnly Property TransactionManager As New TransactionManager
    Public ReadOnly Property ObjectContextManager As New ObjectContextManager
    Public ReadOnly Property Filename As String
    Public ReadOnly Property OriginalFileVersion As DwgVersion = DwgVersion.AC1032
    Public ReadOnly Property IsDisposed As Boolean
    Public ReadOnly Property SecurityParameters As SecurityParameters
    Public Property RetainOriginalThumbnailBitmap As Boolean

    ''' <summary>
    ''' A default drawing here has only layer 0, model space and one paper space with its layout,
    ''' unlike AutoCAD, which also builds linetype, text style and other tables.
    ''' </summary>
    Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
        Reset(1)
        If buildDefaultDrawing Then
            AddLayer("0", False, 0)
            AddBlock("*Model_Space", "Model", 0, 0)
            AddBlock("*Paper_Space", "Layout1", 1, 0)
        End If
    End Sub
    Private Sub Reset(firstHandle As Long)
        objects = New Dictionary(Of Long, DBObject)
        nextHandle = firstHandle
        blocks = New BlockTable
        AddObject(blocks, 0)
        layers = New LayerTable
        AddObject(layers, 0)
    End Sub
    ''' <summary>Makes the object resident; handle 0 takes the next free one.</summary>
    Friend Sub AddObject(o As DBObject, handle As Long)
        If handle = 0 Then handle = nextHandle
        nextHandle = Math.Max(nextHandle, handle + 1)
        objects.Add(handle, o)
        o.handleValue = handle
        o.db = Me
        If TransactionManager.TopTransaction IsNot Nothing Then TransactionManager.TopTransaction.AddNewlyCreatedDBObject(o, True)
    End Sub
    Friend Function AddLayer(name As String, locked As Boolean, handle As Long) As LayerTableRecord
        Dim l As New LayerTableRecord With {.Name = name, .IsLocked = locked}
        AddObject(l, handle)
        layers.records.Add(name, l)
        Return l
    End Function
    Friend Function AddBlock(name As String, layoutName As String, tab As Integer, handle As Long) As BlockTableRecord
        Dim b As New BlockTableRecord With {.Name = name}
        AddObject(b, handle)
        blocks.records.Add(b)
        If layoutName IsNot Nothing Then
            b.layout = New Layout With {.LayoutName = layoutName, .TabOrder = tab}
            AddObject(b.layout, 0)
        End If
        Return b
    End Function
    Public ReadOnly Property BlockTableId As ObjectId
        Get
            Return blocks.Id
        End Get
    End Property
    ''' <summary>
    ''' createIfNotFound and identifier are ignored, so an unknown handle always gives
    ''' ObjectId.Null, unlike AutoCAD, which can create an id when createIfNotFound is True.
    ''' </summary>
    Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
        Dim o As DBObject = Nothing
        If objects.TryGetValue(objHandle.Value, o) Then Return o.ObjectId
        Return ObjectId.Null
    End Function
    Public Function GetSupportedSaveVersions() As DwgVersion()
        Return CType([Enum].GetValues(GetType(DwgVersion)), DwgVersion())
    End Function
    ''' <summary>
    ''' Only the flag is set; no file handle or object is released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _IsDisposed = True
    End Sub
    Public Shared Operator =(a As Database, b As Database) As Boolean
        Return a Is b
    End Operator
    Public Shared Operator <>(a As Database, b As Database) As Boolean
        Return a IsNot b
    End Operator
End Class

Public Class BlockTable
    Inherits DBObject
    Implements IEnumerable
    Friend ReadOnly records As New List(Of BlockTableRecord)
    ''' <summary>Block names ignore case; an unknown name throws.</summary>
    Default Public ReadOnly Property Item(name As String) As ObjectId
        Get
            Dim b = records.FirstOrDefault(Function(r) Not r.erased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
            If b Is Nothing Then Throw New KeyNotFoundException("eKeyNotFound: " & name)
            Return b.Id
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return records.Where(Function(r) Not r.erased).Select(Function(r) r.Id).ToList().GetEnumerator()
    End Function
End Class

Public Class BlockTableRecord
    Inherits DBObject
    Implements IEnumerable
    Friend entities As New List(Of Entity)
    Friend layout As Layout
    ' For an anonymous copy of a dynamic block: the dynamic definition.
    Friend dynamicOf As BlockTableRecord
    Public Property Name As String
    Public ReadOnly Property IsLayout As Boolean
        Get
            Return layout IsNot Nothing
        End Get
    End Property
    Public ReadOnly Property LayoutId As ObjectId
        Get
            Return If(layout Is Nothing, ObjectId.Null, layout.Id)
        End Get
    End Property
    Public ReadOnly Property IsAnonymous As Boolean
        Get
            Return Not IsLayout AndAlso Name.StartsWith("*")
        End Get
    End Property
    ''' <summary>
    ''' The fixed False means no block is ever an external reference here, unlike AutoCAD, where
    ''' xref blocks report True.
    ''' </summary>
    Public ReadOnly Property IsFromExternalReference As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property IsFromOverlayReference As Boolean
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property HasAttributeDefinitions As Boolean
        Get
            Return entities.Any(Function(e) TypeOf e Is AttributeDefinition AndAlso Not e.erased)
        End Get
    End Property
    Public ReadOnly Property DynamicBlockTableRecord As ObjectId
        Get
            Return If(dynamicOf Is Nothing, ObjectId.Null, dynamicOf.Id)
        End Get
    End Property
    ''' <summary>Makes the entity, and a block reference's attributes, resident with new handles.</summary>
    Friend Overrides Sub CopyParts(forClone As Boolean)
        entities = New List(Of Entity)(entities)
    End Sub
    Public Function AppendEntity(ent As Entity) As ObjectId
        entities.Add(ent)
        ent.owner = Me
        db.AddObject(ent, 0)
        Dim r = TryCast(ent, BlockReference)
        If r IsNot Nothing Then
            For Each a In r.attributes
                a.owner = Me
                db.AddObject(a, 0)
            Next
        End If
        Return ent.ObjectId
    End Function
    ''' <summary>
    ''' Both arguments are ignored, so nested references are never included, unlike AutoCAD when
    ''' directOnly is False.
    ''' </summary>
    Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
        Return New ObjectIdCollection(db.objects.Values.OfType(Of BlockReference).Where(Function(r) r.block Is Me AndAlso Not r.erased AndAlso r.owner IsNot Nothing).Select(Function(r) r.Id).ToArray())
    End Function
    ''' <summary>Erased entities are left out.</summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return entities.Where(Function(e) Not e.erased).Select(Function(e) e.Id).ToList().GetEnumerator()
    End Function
End Class

Public Class Layout
    Inherits DBObject
    Public Property LayoutName As String
    Public Property TabOrder As Integer
End Class

Public Class LayerTable
    Inherits DBObject
    Friend ReadOnly records As New Dictionary(Of String, LayerTableRecord)(StringComparer.OrdinalIgnoreCase)
End Class

Public Class LayerTableRecord
    Inherits DBObject
    Public Property Name As String
    Public Property IsLocked As Boolean
End Class

Public Class ObjectIdCollection
    Inherits List(Of ObjectId)
    Public Sub New(ids As ObjectId())
        MyBase.New(ids)
    End Sub
End Class

Public Enum FieldEvaluationStatus
    NotYetEvaluated
    Succeeded
    OtherError
End Enum

Public Class FieldEvaluationStatusResult
    Public ReadOnly Property Status As FieldEvaluationStatus
    Friend Sub New(s As FieldEvaluationStatus)
        Status = s
    End Sub
End Class

''' <summary>
''' A text with field codes. Evaluate replaces %&lt;\AcVar Filename&gt;% by the file name of its
''' database; any other code gives "####" and a failed status.
''' </summary>
Public Class Field
    Inherits DBObject
    Friend ReadOnly code As String
    Friend value As String
    Private status As FieldEvaluationStatus
    Public Sub New(code As String)
        Me.code = code
    End Sub
    Public Sub Evaluate()
        status = FieldEvaluationStatus.Succeeded
        value = Regex.Replace(code, "%<(.*?)>%",
            Function(m)
                If Regex.IsMatch(m.Groups(1).Value, "^\\AcVar\s+Filename\b", RegexOptions.IgnoreCase) AndAlso db IsNot Nothing Then
                    Return IO.Path.GetFileName(db.Filename)
                End If
                status = FieldEvaluationStatus.OtherError
                Return "####"
            End Function)
    End Sub
    Public ReadOnly Property EvaluationStatus As FieldEvaluationStatusResult
        Get
            Return New FieldEvaluationStatusResult(status)
        End Get
    End Property
End Class

Public Enum AnnotativeStates
    NotApplicable
    [True]
    [False]
End Enum

Public Class AnnotationScale
    Public ReadOnly Property Name As String
    Friend Sub New(name As String)
        Me.Name = name
    End Sub
End Class

''' <summary>One scale, "1:1", which is the current one.</summary>
Public Class ObjectContextCollection
    Implements IEnumerable
    Public ReadOnly Property CurrentContext As New AnnotationScale("1:1")
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return {CurrentContext}.GetEnumerator()
    End Function
End Class

Public Class ObjectContextManager
    Private ReadOnly scales As New ObjectContextCollection
    Public Function GetContextCollection(name As String) As ObjectContextCollection
        Return If(name = "ACDB_ANNOTATIONSCALES", scales, Nothing)
    End Function
End Class

End Namespace
