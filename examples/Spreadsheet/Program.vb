Imports BrimeBex

Namespace Spreadsheet
Module Program
    Sub Main(args As String())
        ' args(0) is the activation pass, and each later argument is a drawing path made absolute.
        ' With fewer than two arguments, drawings(0) throws.
        Dim drawings As List(Of String) = args.Skip(1).Select(Function(a) IO.Path.GetFullPath(a)).ToList()
        ' Only the first drawing is opened in the editor. The others are handed to Load as paths.
        Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Open(drawings(0))
        dgvAttributesSpreadsheet.Activate(args(0))

        Dim form As New Form With {.Text = "Attributes", .Width = 1000, .Height = 500}
        Dim grid As New DataGridView With {.Dock = DockStyle.Fill}
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 32}
        Dim progress As New ProgressBar()
        Dim cancel As New Button With {.Text = "Cancel"}
        Dim apply As New Button With {.Text = "Apply"}
        Dim status As New Label With {.AutoSize = True}
        bar.Controls.AddRange(New Control() {apply, cancel, progress, status})
        form.Controls.Add(grid)
        form.Controls.Add(bar)

        ' The status label is not a constructor argument. It is assigned to the field right after
        ' construction.
        Dim sheet As New dgvAttributesSpreadsheet(grid, progress, cancel)
        sheet.lbFilterStatus = status
        AddHandler sheet.Log, Sub(text, critical) Console.WriteLine(text)
        AddHandler apply.Click, Sub() sheet.Apply()
        ' Both switches are shared and set through the type, so they hold for every
        ' dgvAttributesSpreadsheet, not only this sheet, and are set before Load runs.
        dgvAttributesSpreadsheet.EditPositions = True
        dgvAttributesSpreadsheet.EditDynProps = True
        ' Without the licence the component has no columns and Load stops with an error: the grid stays empty.
        Try
            ' "*" is the same text as cs_DwgData.defaultBlock_char, the block-name wildcard.
            sheet.Load("*", drawings)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        ' Run blocks until the form closes. The grid is already filled, or empty after an error,
        ' when the message loop starts.
        Application.Run(form)
    End Sub
End Module
End Namespace
