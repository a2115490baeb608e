' Defines the AutoCAD command TestAttSync in the JTBWPLUGINS group, which asks the user to pick
' one block reference and runs AttributesSYNC on it with its block definition. The document lock
' and one transaction wrap the pick, the reads and the sync. The commit happens only when the pick
' returns OK, so a cancelled or empty pick leaves the Using block without committing.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports BrimeBex.AcadAttributeCommons
Namespace BrimeBex
Public Class TestCommands
    <CommandMethod("JTBWPLUGINS", "TestAttSync", CommandFlags.Modal)>
    Public Shared Sub TestAttSync()

        Commons1.Activate(ResourceStrings.R())
        Commons2.Activate(ResourceStrings.R())

        Dim trans As Transaction = Commons1.NewTrans(Nothing)
        Dim adoc As Autodesk.AutoCAD.ApplicationServices.Document = Commons1.ThisDocument()

        Using adoc.LockDocument()
            Using (trans)
                Dim blkRef As BlockReference

                Dim PEO As New PromptEntityOptions(ResourceStrings.BU())
                PEO.SetRejectMessage(ResourceStrings.Bu())
                ' True also accepts classes derived from BlockReference. Any other pick is refused
                ' with the reject message.
                PEO.AddAllowedClass(GetType(BlockReference), True)
                ' Pressing Enter ends the prompt with status None, which skips the sync just as a
                ' cancel does.
                PEO.AllowNone = True

                Dim PER As PromptEntityResult
                Dim ED As Editor = Commons1.ThisEditor()
                PER = ED.GetEntity(PEO)
                If PER.Status = PromptStatus.OK Then
                    Dim SourceID As ObjectId = PER.ObjectId
                    blkRef = trans.GetObject(SourceID, OpenMode.ForRead)
                    ' The definition is opened through the reference's BlockTableRecord id, so
                    ' AttributesSYNC gets the definition and the instance it belongs to.
                    Dim Btr As BlockTableRecord = CType(trans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    AttributesSYNC(Btr, blkRef, trans, False)
                    trans.Commit()

                End If
            End Using
        End Using
    End Sub
End Class
End Namespace
