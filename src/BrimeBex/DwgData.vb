' Builds this drawing's table of block definitions. LoadBdefs walks the block table once per
' wildcard pattern and wraps each eligible definition in a BdefData, together with its linked
' unnamed blocks. It also flags whether each name fits any pattern. The shared Log events and the
' database, document and lock fields are filled and released by the loading and applying methods
' of the same partial class, so LoadBdefs expects bDatabase to be open already. Option Compare
' Text makes Like and string comparisons in this file ignore case.
Option Compare Text

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Text.RegularExpressions

Namespace BrimeBex

Partial Public Class DwgData
    Implements IEnumerable

#Region "public"

#Region "properties"
    Public Delegate Sub Logging(ByVal logtext As String, critical As Boolean)
    Public Delegate Sub LogSumOnDwg(ByVal dwgpath As String, ByVal msg As String)

    ''' <summary>
    ''' These events are shared, so every DwgData raises into the same subscribers.
    ''' </summary>
    Public Shared Event Log As Logging
    Public Shared Event LogSumOnDrawing As LogSumOnDwg

    ''' <summary>
    ''' OpenDrawing sets this when the database cannot be opened, and the loading, applying and
    ''' counting methods then return early. Nothing shown resets it.
    ''' </summary>
    Public errorOpen As Boolean
    Public errorOpenMsg As String
    ''' <summary>
    ''' Keyed by block name. It stays Nothing until LoadBdefs runs, and LoadBlocks uses that to tell
    ''' a first load from a re-match.
    ''' </summary>
    Public BdefDataCollection As Dictionary(Of String, BdefData)
#End Region

#End Region

#Region "private"

#Region "properties"
    ''' <summary>
    ''' The key under which the constructor registers this instance in DwgDataCollection. It is also
    ''' compared with row path tags and used as the save target.
    ''' </summary>
    Public dwgPath As String

    ''' <summary>
    ''' OpenDrawing sets these and CloseDrawing clears them. bDocument and the lock are set only
    ''' when the drawing comes back as an open document.
    ''' </summary>
    Private bDatabase As Database
    Private bDocumentLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock
    Private bDocument As Document

    ''' <summary>
    ''' LoadDrawing stores _quickScan on every call. The mleader flags are set only in the
    ''' constructor and steer PreloadMleaderBrefs.
    ''' </summary>
    Friend _quickScan As Boolean
    Friend _searchMleader As Boolean
    Friend _mleaderAll As Boolean
    ''' <summary>
    ''' When this is set, OpenDrawing borrows its database and document, and CloseDrawing leaves
    ''' that drawing open.
    ''' </summary>
    Private _reuseDwg As AcadDrawing
    Private Shared _handlersAdded As Boolean

    ''' <summary>
    ''' MLeader-based references, gathered once per instance and handed to their parent BdefData
    ''' during LoadBlocks.
    ''' </summary>
    Private _mleaderBrefDatas As List(Of BrefData)
#End Region

#Region "instance methods"

    Private Sub LoadBdefs(ByVal wcbnames As String())


        Dim acTrans As Transaction = Commons1.NewTrans(bDatabase)

        ' Replaces any earlier dictionary, so every definition is rebuilt from the block table.
        Me.BdefDataCollection = New Dictionary(Of String, BdefData)

        'Iterate block table to look for dyn blocks
        Using acTrans

            Dim aBtr As BlockTableRecord

            Dim adoc As AcadDrawing = New AcadDrawing(bDatabase, acTrans)

            Dim table As BlockTable = adoc.Blocks(OpenMode.ForRead)

            'Iterate wcbnames
            For Each wcbname As String In wcbnames
                'Look for name in BDefs
                For Each btrId As ObjectId In table

                    Dim btr As BlockTableRecord = acTrans.GetObject(btrId, OpenMode.ForRead)

                    ' Exit For only leaves the block-table loop. The next pattern restarts it and
                    ' leaves again on the first record.
                    If dgvAttributesSpreadsheet.Canceled Then
                        Exit For
                    End If

                    If Not btr.IsAnonymous AndAlso
                            Not btr.IsLayout _
                            AndAlso Not btr.IsFromExternalReference _
                            AndAlso Not btr.IsFromOverlayReference _
                            AndAlso Not btr.Name.Equals(cs_DwgData.defaultBlock) _
                            AndAlso Not btr.Name.Substring(0, 1).Equals(cs_DwgData.defaultBlock_char) _
                            AndAlso Not Me.BdefDataCollection.ContainsKey(btr.Name) Then

                        ' Option Compare Text makes Like ignore case, so "DOOR*" matches "Door_01"
                        ' with or without ToUpper; only the pattern is trimmed. Every block is added
                        ' on the first pattern's pass, so it is matched against all the patterns here.
                        Dim match As Boolean = wcbnames.Any(Function(w) btr.Name.ToUpper Like w.Trim)

                        aBtr = btr

                        If match Then
                            'look for dynamic blocks inside
                            LogEvent.Invoke(cs_DwgData.scanning & aBtr.Name, False)
                        End If

                        Dim ablock As AcadBlock = New AcadBlock(aBtr, adoc)

                        'Bdefs from Matched Blocks and Nestedblocks (blocks that are not anonymous, nor contained in Layouts)
                        Dim blockdef As BdefData = New BdefData(ablock, Me)

                        ' Because ContainsKey is tested above, each named block enters once, even
                        ' though the table is visited once per pattern.
                        Me.BdefDataCollection.Add(blockdef.BlockName, blockdef)

                        blockdef.matched = match

                        ' Unnamed blocks linked to this definition are added as well and inherit
                        ' its matched flag.
                        Dim linked As List(Of String) = ablock.AllLinkedUnnamedBlocks(Nothing)

                        If linked IsNot Nothing AndAlso linked.Count <> 0 Then
                            For Each linkeditem As String In linked
                                aBtr = acTrans.GetObject(table(linkeditem), OpenMode.ForRead)
                                ablock = New AcadBlock(aBtr, adoc)
                                blockdef = New BdefData(ablock, Me)
                                blockdef.matched = match
                                Me.BdefDataCollection.Add(blockdef.BlockName, blockdef)
                            Next

                        End If

                    End If
                Next
            Next

        End Using

    End Sub

#End Region

#End Region

End Class
End Namespace
