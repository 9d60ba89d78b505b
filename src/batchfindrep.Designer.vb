<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class batchfindrep
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents repText As System.Windows.Forms.TextBox
    Friend WithEvents repCancelButton As System.Windows.Forms.Button
    Friend WithEvents repLabel As System.Windows.Forms.Label
    Friend WithEvents withinSelectTick As System.Windows.Forms.CheckBox
    Friend WithEvents findText As System.Windows.Forms.TextBox
    Friend WithEvents matchCaseTick As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents findButton As System.Windows.Forms.Button
    Friend WithEvents repAllButton As System.Windows.Forms.Button
    Friend WithEvents repButton As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.findText = New System.Windows.Forms.TextBox
        Me.repText = New System.Windows.Forms.TextBox
        Me.repLabel = New System.Windows.Forms.Label
        Me.findButton = New System.Windows.Forms.Button
        Me.repButton = New System.Windows.Forms.Button
        Me.repAllButton = New System.Windows.Forms.Button
        Me.repCancelButton = New System.Windows.Forms.Button
        Me.matchCaseTick = New System.Windows.Forms.CheckBox
        Me.withinSelectTick = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 24)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "&Find"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'findText
        '
        Me.findText.Location = New System.Drawing.Point(64, 16)
        Me.findText.Name = "findText"
        Me.findText.Size = New System.Drawing.Size(152, 20)
        Me.findText.TabIndex = 1
        Me.findText.Text = ""
        '
        'repText
        '
        Me.repText.Location = New System.Drawing.Point(64, 48)
        Me.repText.Name = "repText"
        Me.repText.Size = New System.Drawing.Size(152, 20)
        Me.repText.TabIndex = 3
        Me.repText.Text = ""
        '
        'repLabel
        '
        Me.repLabel.Location = New System.Drawing.Point(8, 48)
        Me.repLabel.Name = "repLabel"
        Me.repLabel.Size = New System.Drawing.Size(48, 24)
        Me.repLabel.TabIndex = 2
        Me.repLabel.Text = "Re&place"
        Me.repLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'findButton
        '
        Me.findButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.findButton.Location = New System.Drawing.Point(224, 16)
        Me.findButton.Name = "findButton"
        Me.findButton.Size = New System.Drawing.Size(80, 24)
        Me.findButton.TabIndex = 4
        Me.findButton.Text = "Find &Next"
        '
        'repButton
        '
        Me.repButton.Location = New System.Drawing.Point(224, 48)
        Me.repButton.Name = "repButton"
        Me.repButton.Size = New System.Drawing.Size(80, 24)
        Me.repButton.TabIndex = 5
        Me.repButton.Text = "&Replace"
        '
        'repAllButton
        '
        Me.repAllButton.Location = New System.Drawing.Point(224, 80)
        Me.repAllButton.Name = "repAllButton"
        Me.repAllButton.Size = New System.Drawing.Size(80, 24)
        Me.repAllButton.TabIndex = 6
        Me.repAllButton.Text = "Replace &All"
        '
        'repCancelButton
        '
        Me.repCancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.repCancelButton.Location = New System.Drawing.Point(224, 112)
        Me.repCancelButton.Name = "repCancelButton"
        Me.repCancelButton.Size = New System.Drawing.Size(80, 24)
        Me.repCancelButton.TabIndex = 7
        Me.repCancelButton.Text = "&Cancel"
        '
        'matchCaseTick
        '
        Me.matchCaseTick.Location = New System.Drawing.Point(8, 112)
        Me.matchCaseTick.Name = "matchCaseTick"
        Me.matchCaseTick.Size = New System.Drawing.Size(88, 16)
        Me.matchCaseTick.TabIndex = 9
        Me.matchCaseTick.Text = "Match case"
        '
        'withinSelectTick
        '
        Me.withinSelectTick.Location = New System.Drawing.Point(8, 96)
        Me.withinSelectTick.Name = "withinSelectTick"
        Me.withinSelectTick.Size = New System.Drawing.Size(104, 16)
        Me.withinSelectTick.TabIndex = 10
        Me.withinSelectTick.Text = "Within selection"
        '
        'batchfindrep
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.repCancelButton
        Me.ClientSize = New System.Drawing.Size(314, 144)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.withinSelectTick, Me.matchCaseTick, Me.repCancelButton, Me.repAllButton, Me.repButton, Me.findButton, Me.repText, Me.repLabel, Me.findText, Me.Label1})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "batchfindrep"
        Me.Text = "Replace"
        Me.ResumeLayout(False)

    End Sub

End Class
