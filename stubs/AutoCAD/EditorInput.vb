' Stand-in for the CAD host (AutoCAD), written for this project: not the host's own code.
' The editor prints to standard output and reads its answers from standard input.
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.EditorInput

Public Enum PromptStatus
    None = 5000
    OK = 5100
End Enum

Public Class PromptEntityOptions
    Friend ReadOnly message As String
    Friend rejectMessage As String
    Friend ReadOnly allowed As New List(Of Tuple(Of Type, Boolean))
    Public Property AllowNone As Boolean
    Public Sub New(message As String)
        Me.message = message
    End Sub
    Public Sub SetRejectMessage(message As String)
        rejectMessage = message
    End Sub
    Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
        allowed.Add(Tuple.Create(type, exactMatch))
    End Sub
End Class

Public Class PromptEntityResult
    Public ReadOnly Property Status As PromptStatus
    Public ReadOnly Property ObjectId As ObjectId
    Friend Sub New(status As PromptStatus, id As ObjectId)
        Me.Status = status
        ObjectId = id
    End Sub
End Class

Public Class Editor
    Private ReadOnly doc As Document
    Friend Sub New(d As Document)
        doc = d
    End Sub
    Public Sub WriteMessage(message As String)
        Console.Write(message)
    End Sub
    ''' <summary>
    ''' Reads a hex handle of an entity in the document's drawing. An empty line or the end of input
    ''' answers None; an unknown handle or a class not allowed gets the reject message and a new prompt.
    ''' </summary>
    Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
        Do
            WriteMessage(options.message)
            Dim line = Console.ReadLine()
            If String.IsNullOrWhiteSpace(line) Then Return New PromptEntityResult(PromptStatus.None, ObjectId.Null)
            Dim h As Long
            Dim id = ObjectId.Null
            If Long.TryParse(line.Trim(), NumberStyles.HexNumber, CultureInfo.InvariantCulture, h) Then id = doc.Database.GetObjectId(False, New Handle(h), 0)
            Dim ent = If(id.IsErased, Nothing, TryCast(id.Obj, Entity))
            If ent IsNot Nothing AndAlso (options.allowed.Count = 0 OrElse options.allowed.Any(
                    Function(a) If(a.Item2, ent.GetType() Is a.Item1, a.Item1.IsInstanceOfType(ent)))) Then
                Return New PromptEntityResult(PromptStatus.OK, id)
            End If
            WriteMessage(vbLf & options.rejectMessage & vbLf)
        Loop
    End Function
End Class

Public Class SelectionSet
    Private ReadOnly ids As ObjectId()
    Private Sub New(ids As ObjectId())
        Me.ids = ids
    End Sub
    Public Shared Function FromObjectIds(ids As ObjectId()) As SelectionSet
        Return New SelectionSet(ids.ToArray())
    End Function
    Public Function GetObjectIds() As ObjectId()
        Return ids.ToArray()
    End Function
End Class

End Namespace
