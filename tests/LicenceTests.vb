Imports BrimeBex

Public Class LicenceTests
    <Fact>
    Public Sub ActivateRefusesEveryPassAndTheComponentStaysEmpty()
        Reset()
        ' Cleared so that Activate starts from the unactivated state; the Finally sets it back so
        ' the other tests still run.
        dgvAttributesSpreadsheet._activated = False
        Try
            ' Every pass, the empty one included, leaves the flag False.
            For Each pass In {ResourceStrings.R(), "", Guid.NewGuid().ToString()}
                dgvAttributesSpreadsheet.Activate(pass)
                Assert.False(dgvAttributesSpreadsheet._activated)
            Next
            Dim sheet = NewSheet()
            ' An unactivated sheet gets no columns and no context menu.
            Assert.Equal(0, sheet.DataGridView.ColumnCount)
            Assert.Null(sheet.DataGridView.ContextMenuStrip)
        Finally
            dgvAttributesSpreadsheet._activated = True
        End Try
    End Sub
End Class
