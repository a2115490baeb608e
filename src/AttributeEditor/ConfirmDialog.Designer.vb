Imports System.ComponentModel
Namespace AttributeEditor
Partial Class ConfirmDialog
    Inherits System.Windows.Forms.Form

    'Form-Überschreibungen bereinigen die Komponentenliste.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Private Sub InitializeComponent()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.ButtonNoThanks = New System.Windows.Forms.Button()
        Me.ButtonDisable = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(308, 61)
        Me.Cancel_Button.Name = ResourceStrings.Bl()
        Me.Cancel_Button.Size = New System.Drawing.Size(91, 34)
        Me.Cancel_Button.TabIndex = 2
        Me.Cancel_Button.Text = ResourceStrings.BM()
        Me.Cancel_Button.UseVisualStyleBackColor = True
        AddHandler Me.Cancel_Button.Click, AddressOf Me.Cancel_Button_Click
        '
        'ButtonNoThanks
        '
        Me.ButtonNoThanks.Location = New System.Drawing.Point(12, 12)
        Me.ButtonNoThanks.Name = ResourceStrings.Bm()
        Me.ButtonNoThanks.Size = New System.Drawing.Size(172, 44)
        Me.ButtonNoThanks.TabIndex = 0
        Me.ButtonNoThanks.Text = ResourceStrings.Br()
        Me.ButtonNoThanks.UseVisualStyleBackColor = True
        AddHandler Me.ButtonNoThanks.Click, AddressOf Me.ButtonNoThanks_Click
        '
        'ButtonDisable
        '
        Me.ButtonDisable.Location = New System.Drawing.Point(190, 12)
        Me.ButtonDisable.Name = ResourceStrings.BS()
        Me.ButtonDisable.Size = New System.Drawing.Size(209, 43)
        Me.ButtonDisable.TabIndex = 1
        Me.ButtonDisable.Text = ResourceStrings.Bs()
        Me.ButtonDisable.UseVisualStyleBackColor = True
        AddHandler Me.ButtonDisable.Click, AddressOf Me.ButtonDisable_Click
        '
        'ConfirmDialog
        '
        Me.AcceptButton = Me.ButtonNoThanks
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(411, 108)
        Me.Controls.Add(Me.ButtonDisable)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.ButtonNoThanks)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = ResourceStrings.BT()
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = ResourceStrings.Bt()
        Me.ResumeLayout(False)

    End Sub

    Private Cancel_Button As Button
    Private ButtonNoThanks As Button
    Private ButtonDisable As Button
End Class
End Namespace
