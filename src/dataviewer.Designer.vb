<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class dataviewer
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
    Friend WithEvents dataText As System.Windows.Forms.TextBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(dataviewer))
        Me.dataText = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'dataText
        '
        Me.dataText.AcceptsTab = True
        Me.dataText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dataText.MaxLength = 65536
        Me.dataText.Multiline = True
        Me.dataText.Name = "dataText"
        Me.dataText.ReadOnly = True
        Me.dataText.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.dataText.Size = New System.Drawing.Size(440, 368)
        Me.dataText.TabIndex = 0
        Me.dataText.Text = ""
        Me.dataText.WordWrap = False
        '
        'dataviewer
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(440, 374)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.dataText})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "dataviewer"
        Me.Text = "Dataviewer"
        Me.ResumeLayout(False)

    End Sub

End Class
