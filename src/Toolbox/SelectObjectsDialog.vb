Namespace Toolbox
''' <summary>
''' A list to pick one item from, or with MultiSelect to tick any number of items, with OK and
''' Cancel. Set everything before the first read of MyForm, which builds the form; after OK,
''' SelectItem and CheckedItems hold the choice.
''' </summary>
Public Class SelectObjectsDialog
    Public Property Title As String
    Public Property MultiSelect As Boolean
    Public Property SelectItem As Object

    Private mItems As New List(Of Object)
    Private mTexts As New List(Of String)
    Private mChecked As New List(Of Object)
    Private mHeightFactor As Double = 0.9
    Private mForm As Form
    Private mList As ListBox

    ''' <summary>
    ''' texts(i) is shown for items(i) (items(i).ToString when texts is Nothing); checkedItems are
    ''' ticked at start; the form is at most heightFactor of the screen's height.
    ''' </summary>
    Public Sub PopulateItems(items As List(Of Object), checkedItems As List(Of Object), texts As List(Of String), heightFactor As Double)
        mItems = New List(Of Object)(items)
        mTexts = If(texts, items.Select(Function(o) Convert.ToString(o)).ToList())
        Me.CheckedItems = checkedItems
        mHeightFactor = heightFactor
    End Sub

    Public Property CheckedItems As List(Of Object)
        Get
            Return New List(Of Object)(mChecked)
        End Get
        Set(value As List(Of Object))
            mChecked = If(value Is Nothing, New List(Of Object), New List(Of Object)(value))
        End Set
    End Property

    Public ReadOnly Property MyForm As Form
        Get
            If mForm Is Nothing Then BuildForm()
            Return mForm
        End Get
    End Property

    Private Sub BuildForm()
        mList = If(MultiSelect, New CheckedListBox With {.CheckOnClick = True}, New ListBox)
        mList.Dock = DockStyle.Fill
        mList.IntegralHeight = False
        For i As Integer = 0 To mItems.Count - 1
            mList.Items.Add(mTexts(i))
            If MultiSelect Then CType(mList, CheckedListBox).SetItemChecked(i, mChecked.Contains(mItems(i)))
        Next
        Dim selected As Integer = mItems.IndexOf(SelectItem)
        If selected < 0 AndAlso SelectItem IsNot Nothing Then selected = mTexts.IndexOf(SelectItem.ToString())
        If selected >= 0 Then mList.SelectedIndex = selected

        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
        Dim buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
        buttons.Controls.Add(ok)
        buttons.Controls.Add(cancel)

        mForm = New Form With {.Text = Title, .AcceptButton = ok, .CancelButton = cancel, .ShowInTaskbar = False,
                               .MinimizeBox = False, .MaximizeBox = False, .StartPosition = FormStartPosition.CenterParent}
        mForm.Controls.Add(mList)
        mForm.Controls.Add(buttons)
        Dim maxHeight As Integer = CInt(Screen.PrimaryScreen.WorkingArea.Height * mHeightFactor)
        mForm.ClientSize = New Size(300, Math.Min(mList.ItemHeight * (mItems.Count + 2) + buttons.Height, maxHeight))
        AddHandler mForm.FormClosed, AddressOf FormClosed
    End Sub

    Private Sub FormClosed(sender As Object, e As FormClosedEventArgs)
        If mForm.DialogResult <> DialogResult.OK Then Return
        If mList.SelectedIndex >= 0 Then SelectItem = mItems(mList.SelectedIndex)
        If MultiSelect Then
            mChecked = New List(Of Object)
            For Each i As Integer In CType(mList, CheckedListBox).CheckedIndices
                mChecked.Add(mItems(i))
            Next
        End If
    End Sub
End Class
End Namespace
