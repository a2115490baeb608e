' Three-button confirmation dialog. Cancel yields Cancel, no-thanks yields Yes and disable yields
' No, and each button hides the form rather than closing it.
Namespace AttributeEditor
Class ConfirmDialog
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        DialogResult = DialogResult.Cancel
        Hide()
    End Sub

    Private Sub ButtonNoThanks_Click(ByVal sender As Object, ByVal e As EventArgs)
        DialogResult = DialogResult.Yes
        Hide()
    End Sub

    Private Sub ButtonDisable_Click(ByVal sender As Object, ByVal e As EventArgs)
        DialogResult = DialogResult.No
        Hide()
    End Sub

End Class
End Namespace
