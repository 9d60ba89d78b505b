Partial Class profMan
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(profMan))
        Me.treeImages = New System.Windows.Forms.ImageList(Me.components)
        Me.packageTree = New System.Windows.Forms.TreeView
        Me.openFileDlg = New System.Windows.Forms.OpenFileDialog
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.packageMenuUpdate = New System.Windows.Forms.MenuItem
        Me.packageMenuHide = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.packageMenu = New System.Windows.Forms.ContextMenu
        Me.packageMenuReload = New System.Windows.Forms.MenuItem
        Me.packageMenuAccess = New System.Windows.Forms.MenuItem
        Me.packageMenuUnlock = New System.Windows.Forms.MenuItem
        Me.mainMenu = New System.Windows.Forms.MainMenu
        Me.fileMenu = New System.Windows.Forms.MenuItem
        Me.fileImport = New System.Windows.Forms.MenuItem
        Me.fileSave = New System.Windows.Forms.MenuItem
        Me.downloadMenu = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.profileMenu = New System.Windows.Forms.ContextMenu
        Me.profileMenuHide = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.SuspendLayout()
        '
        'treeImages
        '
        Me.treeImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.treeImages.ImageSize = New System.Drawing.Size(16, 16)
        Me.treeImages.ImageStream = CType(resources.GetObject("treeImages.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.treeImages.TransparentColor = System.Drawing.Color.Transparent
        '
        'packageTree
        '
        Me.packageTree.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.packageTree.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.packageTree.HideSelection = False
        Me.packageTree.ImageList = Me.treeImages
        Me.packageTree.Indent = 19
        Me.packageTree.ItemHeight = 16
        Me.packageTree.Location = New System.Drawing.Point(8, 12)
        Me.packageTree.Name = "packageTree"
        Me.packageTree.Size = New System.Drawing.Size(312, 376)
        Me.packageTree.TabIndex = 0
        '
        'packageMenuUpdate
        '
        Me.packageMenuUpdate.Index = 2
        Me.packageMenuUpdate.Text = "&Update Package"
        '
        'packageMenuHide
        '
        Me.packageMenuHide.Index = 0
        Me.packageMenuHide.Text = "&Hide Package"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.Text = "-"
        '
        'packageMenu
        '
        Me.packageMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.packageMenuHide, Me.MenuItem2, Me.packageMenuUpdate, Me.packageMenuReload, Me.packageMenuAccess, Me.packageMenuUnlock})
        '
        'packageMenuReload
        '
        Me.packageMenuReload.Index = 3
        Me.packageMenuReload.Text = "&Reload Package"
        '
        'packageMenuAccess
        '
        Me.packageMenuAccess.Index = 4
        Me.packageMenuAccess.Text = "&Set Access Code"
        Me.packageMenuAccess.Visible = False
        '
        'packageMenuUnlock
        '
        Me.packageMenuUnlock.Index = 5
        Me.packageMenuUnlock.Text = "&Enter Access Code"
        Me.packageMenuUnlock.Visible = False
        '
        'mainMenu
        '
        Me.mainMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.fileMenu, Me.downloadMenu})
        '
        'fileMenu
        '
        Me.fileMenu.Index = 0
        Me.fileMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.fileImport, Me.fileSave})
        Me.fileMenu.Text = "&File"
        '
        'fileImport
        '
        Me.fileImport.Index = 0
        Me.fileImport.Text = "&Import Text Profile"
        '
        'fileSave
        '
        Me.fileSave.Enabled = False
        Me.fileSave.Index = 1
        Me.fileSave.Text = "&Save Changes"
        '
        'downloadMenu
        '
        Me.downloadMenu.Index = 1
        Me.downloadMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem4, Me.MenuItem5})
        Me.downloadMenu.Text = "&Download"
        Me.downloadMenu.Visible = False
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 0
        Me.MenuItem4.Text = "&Updates"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 1
        Me.MenuItem5.Text = "&Browse"
        '
        'profileMenu
        '
        Me.profileMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.profileMenuHide, Me.MenuItem6})
        '
        'profileMenuHide
        '
        Me.profileMenuHide.Index = 0
        Me.profileMenuHide.Text = "&Hide Profile"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 1
        Me.MenuItem6.Text = "-"
        '
        'profMan
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(326, 392)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.packageTree})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.mainMenu
        Me.MinimizeBox = False
        Me.Name = "profMan"
        Me.Text = "Package Manager"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents treeImages As System.Windows.Forms.ImageList
    Friend WithEvents profileMenuHide As System.Windows.Forms.MenuItem
    Friend WithEvents packageTree As System.Windows.Forms.TreeView
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents packageMenuUpdate As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents packageMenuHide As System.Windows.Forms.MenuItem
    Friend WithEvents packageMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents fileSave As System.Windows.Forms.MenuItem
    Friend WithEvents fileMenu As System.Windows.Forms.MenuItem
    Friend WithEvents openFileDlg As System.Windows.Forms.OpenFileDialog
    Friend WithEvents downloadMenu As System.Windows.Forms.MenuItem
    Friend WithEvents mainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents packageMenuReload As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents profileMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents packageMenuAccess As System.Windows.Forms.MenuItem
    Friend WithEvents packageMenuUnlock As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents fileImport As System.Windows.Forms.MenuItem

End Class
