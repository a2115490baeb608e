Imports Autodesk.AutoCAD.ApplicationServices
Imports BrimeBex

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Shared set-up of the tests: drawings written for a test, a fresh state behind the licence check,
' and a way to answer a modal window.
Public Module Fixtures
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "attedit-tests")

    ''' <summary>Writes a stand-in drawing with the given blocks and model-space entities.</summary>
    Public Function MakeDrawing(name As String, blocks As String, model As String, Optional layers As String = "") As String
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, name & ".dwg")
        IO.File.WriteAllText(file, "<Drawing version=""AC1027""><Layer name=""0""/>" & layers &
            "<Block name=""*Model_Space"" layout=""Model"" tab=""0"">" & model & "</Block>" & blocks & "</Drawing>")
        Return file
    End Function

    ''' <summary>
    ''' Starts behind the licence check, as the tests may, with no drawing loaded or open and the
    ''' shared settings of the grids at their defaults; edit shows the position and dynamic columns.
    ''' </summary>
    Public Sub Reset(Optional edit As Boolean = True)
        dgvAttributesSpreadsheet._activated = True
        dgvAttributesSpreadsheet.columnWidths = ResourceStrings.Blank()
        dgvAttributesSpreadsheet.Imperial = False
        dgvAttributesSpreadsheet.Precision = ResourceStrings.DefaultPrecision()
        dgvAttributesSpreadsheet.EditPositions = edit
        dgvAttributesSpreadsheet.EditDynProps = edit
        DwgData.Clear()
        For Each doc As Document In Application.DocumentManager.Cast(Of Document)().ToList()
            doc.CloseAndDiscard()
        Next
    End Sub

    Public Function NewSheet(Optional form As Form = Nothing) As dgvAttributesSpreadsheet
        Dim grid As New DataGridView()
        If form IsNot Nothing Then form.Controls.Add(grid)
        Return New dgvAttributesSpreadsheet(grid, New ProgressBar(), New Button())
    End Function

    ''' <summary>Runs answer on each modal window that opens while action runs; returns how many did.</summary>
    Public Function Answering(answer As Action(Of Form), action As Action) As Integer
        Dim seen As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(m) m.Modal AndAlso seen.Add(m)).ToList()
                                       answer(f)
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
        End Try
        Return seen.Count
    End Function
End Module
