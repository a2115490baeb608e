Namespace AttributeEditor
Partial Class AttributeTextDialog
    Inherits System.Windows.Forms.Form

    'Form-Überschreibungen bereinigen die Komponentenliste.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Private Sub InitializeComponent()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RichTextBox1.Font = New System.Drawing.Font(ResourceStrings.Bk(), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RichTextBox1.Location = New System.Drawing.Point(15, 15)
        Me.RichTextBox1.Name = ResourceStrings.BL()
        Me.RichTextBox1.Size = New System.Drawing.Size(410, 89)
        Me.RichTextBox1.TabIndex = 0
        Me.RichTextBox1.Text = ResourceStrings.h()
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(331, 207)
        Me.Cancel_Button.Name = ResourceStrings.Bl()
        Me.Cancel_Button.Size = New System.Drawing.Size(91, 22)
        Me.Cancel_Button.TabIndex = 3
        Me.Cancel_Button.Text = ResourceStrings.BM()
        Me.Cancel_Button.UseVisualStyleBackColor = True
        AddHandler Me.Cancel_Button.Click, AddressOf Me.Cancel_Button_Click
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OK_Button.Location = New System.Drawing.Point(218, 207)
        Me.OK_Button.Name = ResourceStrings.Bm()
        Me.OK_Button.Size = New System.Drawing.Size(91, 22)
        Me.OK_Button.TabIndex = 4
        Me.OK_Button.Text = ResourceStrings.BN()
        Me.OK_Button.UseVisualStyleBackColor = True
        AddHandler Me.OK_Button.Click, AddressOf Me.OK_Button_Click
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Red
        Me.Label1.Location = New System.Drawing.Point(12, 114)
        Me.Label1.Name = ResourceStrings.Bn()
        Me.Label1.Size = New System.Drawing.Size(33, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = ResourceStrings.BO()
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label2.Location = New System.Drawing.Point(12, 133)
        Me.Label2.Name = ResourceStrings.Bo()
        Me.Label2.Size = New System.Drawing.Size(410, 39)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = ResourceStrings.BP()
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(12, 177)
        Me.Label3.Name = ResourceStrings.Bp()
        Me.Label3.Size = New System.Drawing.Size(360, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = ResourceStrings.BQ()
        Me.Label3.Visible = False
        '
        'AttributeTextDialog
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(434, 241)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.RichTextBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(450, 430)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(450, 280)
        Me.Name = ResourceStrings.Bq()
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = ResourceStrings.BR()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private RichTextBox1 As RichTextBox
    Private Cancel_Button As Button
    Private OK_Button As Button
    Private Label1 As Label
    Private Label2 As Label
    Private Label3 As Label
End Class
End Namespace
