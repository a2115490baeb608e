Imports Autodesk.AutoCAD.DatabaseServices
Imports acApp = Autodesk.AutoCAD.ApplicationServices

Namespace Toolbox
''' <summary>
''' A drawing's database with the transaction that its objects are read through.
''' </summary>
Public Class AcadDrawing
    Public ReadOnly Property Database As Database
    Public ReadOnly Property Transaction As Transaction

    Public Sub New(db As Database, tr As Transaction)
        Database = db
        Transaction = tr
    End Sub

    Public Function Blocks(mode As OpenMode) As BlockTable
        Return Transaction.GetObject(Database.BlockTableId, mode)
    End Function

    ''' <summary>The open document of this database; Nothing when the drawing is not open.</summary>
    Public ReadOnly Property Document As acApp.Document
        Get
            For Each doc As acApp.Document In acApp.Application.DocumentManager
                If doc.Database Is Database Then Return doc
            Next
            Return Nothing
        End Get
    End Property
End Class

Public Class AcadBlock
    Public ReadOnly Property Block As BlockTableRecord
    Private ReadOnly mDwg As AcadDrawing

    Public Sub New(btr As BlockTableRecord, dwg As AcadDrawing)
        Block = btr
        mDwg = dwg
    End Sub

    ''' <summary>The dynamic block's name for an anonymous copy of it, else the block's own name.</summary>
    Public Function EffectiveName() As String
        If Block.DynamicBlockTableRecord = ObjectId.Null Then Return Block.Name
        Dim dynBlock As BlockTableRecord = mDwg.Transaction.GetObject(Block.DynamicBlockTableRecord, OpenMode.ForRead)
        Return dynBlock.Name
    End Function

    ''' <summary>
    ''' Names of the anonymous blocks that are copies of this dynamic block, searched in table, or
    ''' in the drawing's block table when table is Nothing.
    ''' </summary>
    Public Function AllLinkedUnnamedBlocks(table As BlockTable) As List(Of String)
        If table Is Nothing Then table = mDwg.Blocks(OpenMode.ForRead)
        Dim names As New List(Of String)
        For Each id As ObjectId In table
            Dim btr As BlockTableRecord = mDwg.Transaction.GetObject(id, OpenMode.ForRead)
            If btr.IsAnonymous AndAlso btr.DynamicBlockTableRecord = Block.Id Then names.Add(btr.Name)
        Next
        Return names
    End Function
End Class

Public Class AcadBlockReference
    Public ReadOnly Property BlockReference As BlockReference
    Public ReadOnly Property Drawing As AcadDrawing

    Public Sub New(bref As BlockReference, dwg As AcadDrawing)
        BlockReference = bref
        Drawing = dwg
    End Sub

    ''' <summary>
    ''' Sets the named dynamic property to value unless value is Nothing, and returns the property's
    ''' value; Nothing when the reference has no such property.
    ''' </summary>
    Public Function GetDynProp(propName As String, value As Object) As Object
        For Each prop As DynamicBlockReferenceProperty In BlockReference.DynamicBlockReferencePropertyCollection
            If prop.PropertyName = propName Then
                If value IsNot Nothing Then prop.Value = value
                Return prop.Value
            End If
        Next
        Return Nothing
    End Function
End Class
End Namespace
