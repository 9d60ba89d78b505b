<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class batchGenerator
	Inherits System.Windows.Forms.Form
	
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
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
	Friend WithEvents batchStatus As System.Windows.Forms.TextBox
	Friend WithEvents batchText As System.Windows.Forms.TextBox
	Friend WithEvents batchProgressBar As System.Windows.Forms.ProgressBar
	Friend WithEvents fileLoadDialog As System.Windows.Forms.OpenFileDialog
	Friend WithEvents fileSaveDialog As System.Windows.Forms.SaveFileDialog
	Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
	Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
	Friend WithEvents menuNew As System.Windows.Forms.MenuItem
	Friend WithEvents menuLoad As System.Windows.Forms.MenuItem
	Friend WithEvents menuSave As System.Windows.Forms.MenuItem
	Friend WithEvents menuSaveAs As System.Windows.Forms.MenuItem
	Friend WithEvents menuExit As System.Windows.Forms.MenuItem
	Friend WithEvents menuRun As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
	Friend WithEvents menuVerify As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
	Friend WithEvents menuCut As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
	Friend WithEvents menuCopy As System.Windows.Forms.MenuItem
	Public WithEvents menuPaste As System.Windows.Forms.MenuItem
	Friend WithEvents menuDelete As System.Windows.Forms.MenuItem
	Friend WithEvents menuUndo As System.Windows.Forms.MenuItem
	Friend WithEvents menuSelectAll As System.Windows.Forms.MenuItem
	Friend WithEvents menuGoto As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
	
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(batchGenerator))
        Me.batchStatus = New System.Windows.Forms.TextBox()
        Me.batchText = New System.Windows.Forms.TextBox()
        Me.batchProgressBar = New System.Windows.Forms.ProgressBar()
        Me.fileLoadDialog = New System.Windows.Forms.OpenFileDialog()
        Me.fileSaveDialog = New System.Windows.Forms.SaveFileDialog()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.menuNew = New System.Windows.Forms.MenuItem()
        Me.menuLoad = New System.Windows.Forms.MenuItem()
        Me.menuSave = New System.Windows.Forms.MenuItem()
        Me.menuSaveAs = New System.Windows.Forms.MenuItem()
        Me.MenuItem10 = New System.Windows.Forms.MenuItem()
        Me.menuExit = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.menuUndo = New System.Windows.Forms.MenuItem()
        Me.MenuItem9 = New System.Windows.Forms.MenuItem()
        Me.menuCut = New System.Windows.Forms.MenuItem()
        Me.menuCopy = New System.Windows.Forms.MenuItem()
        Me.menuPaste = New System.Windows.Forms.MenuItem()
        Me.menuDelete = New System.Windows.Forms.MenuItem()
        Me.MenuItem8 = New System.Windows.Forms.MenuItem()
        Me.menuSelectAll = New System.Windows.Forms.MenuItem()
        Me.MenuItem5 = New System.Windows.Forms.MenuItem()
        Me.menuGoto = New System.Windows.Forms.MenuItem()
        Me.MenuItem6 = New System.Windows.Forms.MenuItem()
        Me.menuVerify = New System.Windows.Forms.MenuItem()
        Me.MenuItem3 = New System.Windows.Forms.MenuItem()
        Me.menuRun = New System.Windows.Forms.MenuItem()
        Me.SuspendLayout()
        '
        'batchStatus
        '
        Me.batchStatus.Location = New System.Drawing.Point(8, 344)
        Me.batchStatus.Multiline = True
        Me.batchStatus.Name = "batchStatus"
        Me.batchStatus.ReadOnly = True
        Me.batchStatus.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.batchStatus.Size = New System.Drawing.Size(648, 88)
        Me.batchStatus.TabIndex = 22
        Me.batchStatus.Text = ""
        Me.batchStatus.WordWrap = False
        '
        'batchText
        '
        Me.batchText.AcceptsTab = True
        Me.batchText.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.batchText.Location = New System.Drawing.Point(8, 8)
        Me.batchText.Multiline = True
        Me.batchText.Name = "batchText"
        Me.batchText.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.batchText.Size = New System.Drawing.Size(648, 320)
        Me.batchText.TabIndex = 13
        Me.batchText.Text = ""
        Me.batchText.WordWrap = False
        '
        'batchProgressBar
        '
        Me.batchProgressBar.Location = New System.Drawing.Point(8, 328)
        Me.batchProgressBar.Name = "batchProgressBar"
        Me.batchProgressBar.Size = New System.Drawing.Size(648, 16)
        Me.batchProgressBar.TabIndex = 18
        '
        'fileSaveDialog
        '
        Me.fileSaveDialog.FileName = "doc1"
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2, Me.MenuItem6})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuNew, Me.menuLoad, Me.menuSave, Me.menuSaveAs, Me.MenuItem10, Me.menuExit})
        Me.MenuItem1.Text = "&File"
        '
        'menuNew
        '
        Me.menuNew.Index = 0
        Me.menuNew.Text = "&New"
        '
        'menuLoad
        '
        Me.menuLoad.Index = 1
        Me.menuLoad.Text = "&Load"
        '
        'menuSave
        '
        Me.menuSave.Enabled = False
        Me.menuSave.Index = 2
        Me.menuSave.Text = "&Save"
        '
        'menuSaveAs
        '
        Me.menuSaveAs.Enabled = False
        Me.menuSaveAs.Index = 3
        Me.menuSaveAs.Text = "Save &As ..."
        '
        'MenuItem10
        '
        Me.MenuItem10.Index = 4
        Me.MenuItem10.Text = "-"
        '
        'menuExit
        '
        Me.menuExit.Index = 5
        Me.menuExit.Text = "E&xit"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuUndo, Me.MenuItem9, Me.menuCut, Me.menuCopy, Me.menuPaste, Me.menuDelete, Me.MenuItem8, Me.menuSelectAll, Me.MenuItem5, Me.menuGoto})
        Me.MenuItem2.Text = "&Edit"
        '
        'menuUndo
        '
        Me.menuUndo.Enabled = False
        Me.menuUndo.Index = 0
        Me.menuUndo.Shortcut = System.Windows.Forms.Shortcut.CtrlZ
        Me.menuUndo.Text = "&Undo"
        '
        'MenuItem9
        '
        Me.MenuItem9.Index = 1
        Me.MenuItem9.Text = "-"
        '
        'menuCut
        '
        Me.menuCut.Enabled = False
        Me.menuCut.Index = 2
        Me.menuCut.Shortcut = System.Windows.Forms.Shortcut.CtrlX
        Me.menuCut.Text = "Cu&t"
        '
        'menuCopy
        '
        Me.menuCopy.Enabled = False
        Me.menuCopy.Index = 3
        Me.menuCopy.Shortcut = System.Windows.Forms.Shortcut.CtrlC
        Me.menuCopy.Text = "&Copy"
        '
        'menuPaste
        '
        Me.menuPaste.Enabled = False
        Me.menuPaste.Index = 4
        Me.menuPaste.Shortcut = System.Windows.Forms.Shortcut.CtrlV
        Me.menuPaste.Text = "&Paste"
        '
        'menuDelete
        '
        Me.menuDelete.Enabled = False
        Me.menuDelete.Index = 5
        Me.menuDelete.Shortcut = System.Windows.Forms.Shortcut.Del
        Me.menuDelete.Text = "&Delete"
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 6
        Me.MenuItem8.Text = "-"
        '
        'menuSelectAll
        '
        Me.menuSelectAll.Enabled = False
        Me.menuSelectAll.Index = 7
        Me.menuSelectAll.Shortcut = System.Windows.Forms.Shortcut.CtrlA
        Me.menuSelectAll.Text = "Select &All"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 8
        Me.MenuItem5.Text = "-"
        '
        'menuGoto
        '
        Me.menuGoto.Enabled = False
        Me.menuGoto.Index = 9
        Me.menuGoto.Shortcut = System.Windows.Forms.Shortcut.CtrlG
        Me.menuGoto.Text = "&Go To..."
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 2
        Me.MenuItem6.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuVerify, Me.MenuItem3, Me.menuRun})
        Me.MenuItem6.Text = "&Process"
        '
        'menuVerify
        '
        Me.menuVerify.Enabled = False
        Me.menuVerify.Index = 0
        Me.menuVerify.Shortcut = System.Windows.Forms.Shortcut.F4
        Me.menuVerify.Text = "&Check for errors"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 1
        Me.MenuItem3.Text = "-"
        '
        'menuRun
        '
        Me.menuRun.Enabled = False
        Me.menuRun.Index = 2
        Me.menuRun.Shortcut = System.Windows.Forms.Shortcut.F5
        Me.menuRun.Text = "&Start"
        '
        'batchGenerator
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(664, 449)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.batchStatus, Me.batchText, Me.batchProgressBar})
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MainMenu1
        Me.Name = "batchGenerator"
        Me.Text = "Batch Generator - new"
        Me.ResumeLayout(False)

    End Sub
End Class
