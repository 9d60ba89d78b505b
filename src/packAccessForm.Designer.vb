Partial Class packAccessForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(packAccessForm))
        Me.Label1 = New System.Windows.Forms.Label
        Me.codeTextBox = New System.Windows.Forms.TextBox
        Me.buttonOk = New System.Windows.Forms.Button
        Me.buttonCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Access Code"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'codeTextBox
        '
        Me.codeTextBox.Location = New System.Drawing.Point(96, 8)
        Me.codeTextBox.MaxLength = 32
        Me.codeTextBox.Name = "codeTextBox"
        Me.codeTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.codeTextBox.Size = New System.Drawing.Size(80, 20)
        Me.codeTextBox.TabIndex = 1
        Me.codeTextBox.Text = ""
        '
        'buttonOk
        '
        Me.buttonOk.Enabled = False
        Me.buttonOk.Location = New System.Drawing.Point(8, 32)
        Me.buttonOk.Name = "buttonOk"
        Me.buttonOk.Size = New System.Drawing.Size(80, 24)
        Me.buttonOk.TabIndex = 2
        Me.buttonOk.Text = "&Ok"
        '
        'buttonCancel
        '
        Me.buttonCancel.Location = New System.Drawing.Point(96, 32)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(80, 24)
        Me.buttonCancel.TabIndex = 2
        Me.buttonCancel.Text = "&Cancel"
        '
        'packAccessForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(186, 64)
        Me.ControlBox = False
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.buttonOk, Me.codeTextBox, Me.Label1, Me.buttonCancel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "packAccessForm"
        Me.Text = "Package Access Code"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents buttonOk As System.Windows.Forms.Button
    Friend WithEvents buttonCancel As System.Windows.Forms.Button
    Friend WithEvents codeTextBox As System.Windows.Forms.TextBox
End Class
