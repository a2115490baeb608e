' Stand-in for the CAD host (AutoCAD), written for this project: not the host's own code.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

Public NotInheritable Class Application
    Public Shared ReadOnly Property DocumentManager As New DocumentCollection
End Class

Public Class DocumentCollection
    Implements IEnumerable
    Private ReadOnly docs As New List(Of Document)
    Private active As Document
    ''' <summary>Setting it also makes its database the working database.</summary>
    Public Property MdiActiveDocument As Document
        Get
            Return active
        End Get
        Set(value As Document)
            active = value
            HostApplicationServices.WorkingDatabase = value?.Database
        End Set
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return docs.Count
        End Get
    End Property
    ''' <summary>Reads the drawing file into a new database and makes its document the active one.</summary>
    Public Function Open(fileName As String) As Document
        Dim db As New Database(False, False)
        db.ReadDwgFile(fileName, IO.FileShare.ReadWrite, False, "")
        Dim d As New Document(db)
        docs.Add(d)
        MdiActiveDocument = d
        Return d
    End Function
    Friend Sub Close(d As Document)
        docs.Remove(d)
        If active Is d Then MdiActiveDocument = docs.LastOrDefault()
    End Sub
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return docs.ToList().GetEnumerator()
    End Function
End Class

Public Class Document
    Public ReadOnly Property Database As Database
    Public ReadOnly Property Editor As Editor
    Friend Sub New(db As Database)
        Database = db
        Editor = New Editor(Me)
    End Sub
    ''' <summary>The drawing's full path.</summary>
    Public ReadOnly Property Name As String
        Get
            Return Database.Filename
        End Get
    End Property
    Public Function LockDocument() As DocumentLock
        Return New DocumentLock
    End Function
    ''' <summary>The stand-in runs no command line: it echoes the string as a line.</summary>
    Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
        Console.WriteLine(command.TrimEnd())
    End Sub
    Public Sub CloseAndDiscard()
        Application.DocumentManager.Close(Me)
        Database.Dispose()
    End Sub
    Public Shared Operator =(a As Document, b As Document) As Boolean
        Return a Is b
    End Operator
    Public Shared Operator <>(a As Document, b As Document) As Boolean
        Return a IsNot b
    End Operator
End Class

Public Class DocumentLock
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

End Namespace
