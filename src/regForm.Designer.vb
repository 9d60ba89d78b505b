Partial Class regForm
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
    Friend WithEvents userName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents okButton As System.Windows.Forms.Button
    Friend WithEvents cancButton As System.Windows.Forms.Button
    Friend WithEvents userEmail As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(regForm))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.userName = New System.Windows.Forms.TextBox()
        Me.okButton = New System.Windows.Forms.Button()
        Me.cancButton = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.userEmail = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Name"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'userName
        '
        Me.userName.Location = New System.Drawing.Point(104, 8)
        Me.userName.MaxLength = 255
        Me.userName.Name = "userName"
        Me.userName.Size = New System.Drawing.Size(184, 20)
        Me.userName.TabIndex = 1
        Me.userName.Text = ""
        '
        'okButton
        '
        Me.okButton.Location = New System.Drawing.Point(8, 120)
        Me.okButton.Name = "okButton"
        Me.okButton.Size = New System.Drawing.Size(136, 24)
        Me.okButton.TabIndex = 2
        Me.okButton.Text = "&Ok"
        '
        'cancButton
        '
        Me.cancButton.Location = New System.Drawing.Point(152, 120)
        Me.cancButton.Name = "cancButton"
        Me.cancButton.Size = New System.Drawing.Size(136, 24)
        Me.cancButton.TabIndex = 2
        Me.cancButton.Text = "&Cancel"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Location = New System.Drawing.Point(8, 80)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(280, 32)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "To register you need to be online.  Enter your name and email address above and th" & _
        "en click Ok."
        '
        'userEmail
        '
        Me.userEmail.Location = New System.Drawing.Point(104, 32)
        Me.userEmail.MaxLength = 255
        Me.userEmail.Name = "userEmail"
        Me.userEmail.Size = New System.Drawing.Size(184, 20)
        Me.userEmail.TabIndex = 1
        Me.userEmail.Text = ""
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 32)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(80, 20)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Email Address"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'regForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(298, 152)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label2, Me.okButton, Me.userName, Me.Label1, Me.cancButton, Me.userEmail, Me.Label3})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "regForm"
        Me.Text = "Enter Registration Details"
        Me.ResumeLayout(False)

    End Sub

End Class
