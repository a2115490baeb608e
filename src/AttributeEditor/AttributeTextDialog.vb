' Modal editor for one attribute's text string. ShowEditor loads the text into the rich text box
' and sizes the window by whether the attribute is multiline. It labels whether the text holds
' fields, format codes or both, then shows the dialog owned by the calling form. OK and Cancel set
' the DialogResult and close, and the caller reads GetText afterwards.
Namespace AttributeEditor
Class AttributeTextDialog
    Private att As BrimeBex.AttData
    Private ReadOnly newLineString As String = ResourceStrings.BI()
    Private ReadOnly secondString As String = ResourceStrings.Bi()
    Private ReadOnly notSeparator As Boolean
    Private ReadOnly notStartWith As Boolean

    Public Sub New()
        InitializeComponent()
        Label3.Visible = False
    End Sub

    Public Function ShowEditor(textString As String, att As BrimeBex.AttData, callingForm As Form) As DialogResult
        Me.att = att

        ' The code is shown as it is, so that OK gives back its fields and format codes.
        ' Shows the text with the H() string replaced by g(); GetText does not reverse this.
        RichTextBox1.Text = textString.Replace(ResourceStrings.H(), ResourceStrings.g())

        ' Single-line attributes get the form's minimum height and multiline ones its maximum, so
        ' MinimumSize and MaximumSize define the two layouts.
        If Not att.isMultilines Then
            Me.Height = Me.MinimumSize.Height
        Else
            Me.Height = Me.MaximumSize.Height
        End If

        RichTextBox1.Multiline = True
        ' The box is always multiline, but Tab is typed into the text only for multiline
        ' attributes.
        RichTextBox1.AcceptsTab = att.isMultilines

        Dim fields As Boolean = BrimeBex.AcadAttributeCommons.TextStringHasFields(textString)
        Dim formats As Boolean = BrimeBex.AcadAttributeCommons.TextStringHasFormat(textString)
        ' Both-first order gives mixed text the combined message. With neither, Label1 keeps its
        ' designer text.
        If fields And formats Then
            Label1.Text = ResourceStrings.BJ()
        ElseIf fields Then
            Label1.Text = ResourceStrings.Bj()
        ElseIf formats Then
            Label1.Text = ResourceStrings.BK()
        End If

        ' Blocks until a button closes the form, so GetText is read only after this returns.
        Return MyBase.ShowDialog(callingForm)
    End Function
    Public ReadOnly Property GetText() As String
        Get
            Return RichTextBox1.Text
        End Get
    End Property

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
End Namespace
