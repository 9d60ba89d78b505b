Imports System.IO
Imports System.ComponentModel
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.profileList = New System.Windows.Forms.ComboBox
        Me.profileLabel = New System.Windows.Forms.Label
        Me.routeList = New System.Windows.Forms.ComboBox
        Me.routeLabel = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.progress = New System.Windows.Forms.ProgressBar
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.rebuildButton = New System.Windows.Forms.Button
        Me.profileSetList = New System.Windows.Forms.ComboBox
        Me.status = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.unswapButton = New System.Windows.Forms.Button
        Me.frmCancelButton = New System.Windows.Forms.Button
        Me.worldFileList = New System.Windows.Forms.ComboBox
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.menuFile = New System.Windows.Forms.MenuItem
        Me.menuFileSaveSettings = New System.Windows.Forms.MenuItem
        Me.menuFileExit = New System.Windows.Forms.MenuItem
        Me.menuView = New System.Windows.Forms.MenuItem
        Me.menuRefresh = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.menuSelectAll = New System.Windows.Forms.MenuItem
        Me.menuSelectDyn = New System.Windows.Forms.MenuItem
        Me.menuSelectConv = New System.Windows.Forms.MenuItem
        Me.MenuItem13 = New System.Windows.Forms.MenuItem
        Me.menuFilterByProfile = New System.Windows.Forms.MenuItem
        Me.menuSortByWf = New System.Windows.Forms.MenuItem
        Me.menuSortByType = New System.Windows.Forms.MenuItem
        Me.menuSortByProf = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me.menuShowWfData = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.menuHideNonDynRoutes = New System.Windows.Forms.MenuItem
        Me.menuProfiles = New System.Windows.Forms.MenuItem
        Me.menuProfileManager = New System.Windows.Forms.MenuItem
        Me.menuPackagesCheck = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.menuSetProfileAsDefault = New System.Windows.Forms.MenuItem
        Me.MenuItem14 = New System.Windows.Forms.MenuItem
        Me.menuSampleStraight = New System.Windows.Forms.MenuItem
        Me.menuSampleCurve = New System.Windows.Forms.MenuItem
        Me.menuTools = New System.Windows.Forms.MenuItem
        Me.menuToolsBatch = New System.Windows.Forms.MenuItem
        Me.menuSettings = New System.Windows.Forms.MenuItem
        Me.menuRegCode = New System.Windows.Forms.MenuItem
        Me.menuCheckForExeUpdate = New System.Windows.Forms.MenuItem
        Me.menuAutoCheck = New System.Windows.Forms.MenuItem
        Me.menuSaveRouteCacheOnExit = New System.Windows.Forms.MenuItem
        Me.MenuItem28 = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.menuWfSaveUnchanged = New System.Windows.Forms.MenuItem
        Me.MenuItem12 = New System.Windows.Forms.MenuItem
        Me.menuWfSaveCB = New System.Windows.Forms.MenuItem
        Me.menuWfSaveUB = New System.Windows.Forms.MenuItem
        Me.menuWfSaveUT = New System.Windows.Forms.MenuItem
        Me.MenuItem11 = New System.Windows.Forms.MenuItem
        Me.menuShapeSaveCB = New System.Windows.Forms.MenuItem
        Me.menuShapeSaveUB = New System.Windows.Forms.MenuItem
        Me.MenuItem9 = New System.Windows.Forms.MenuItem
        Me.menuCmpNorm = New System.Windows.Forms.MenuItem
        Me.menuCmpHigh = New System.Windows.Forms.MenuItem
        Me.MenuItem10 = New System.Windows.Forms.MenuItem
        Me.menuConvT = New System.Windows.Forms.MenuItem
        Me.menuConvS = New System.Windows.Forms.MenuItem
        Me.instTex = New System.Windows.Forms.Label
        Me.contxtMenu = New System.Windows.Forms.ContextMenu
        Me.contxtMenuConvert = New System.Windows.Forms.MenuItem
        Me.contxtMenuRestore = New System.Windows.Forms.MenuItem
        Me.contxtMenuRebuild = New System.Windows.Forms.MenuItem
        Me.MenuItem15 = New System.Windows.Forms.MenuItem
        Me.contxtMenuShowWfData = New System.Windows.Forms.MenuItem
        Me.trackListView = New System.Windows.Forms.ListView
        Me.trackListColShapeId = New System.Windows.Forms.ColumnHeader
        Me.trackListColSections = New System.Windows.Forms.ColumnHeader
        Me.trackListColWfHead = New System.Windows.Forms.ColumnHeader
        Me.trackListColUid = New System.Windows.Forms.ColumnHeader
        Me.trackListColType = New System.Windows.Forms.ColumnHeader
        Me.trackListColShapeName = New System.Windows.Forms.ColumnHeader
        Me.trackListColProfile = New System.Windows.Forms.ColumnHeader
        Me.trackListColShapeFormat = New System.Windows.Forms.ColumnHeader
        Me.trackListColFilesize = New System.Windows.Forms.ColumnHeader
        Me.packageLabel = New System.Windows.Forms.Label
        Me.swapButton = New System.Windows.Forms.Button
        Me.Label5 = New System.Windows.Forms.Label
        Me.mstsInstallationsList = New System.Windows.Forms.ComboBox
        Me.mstsAddButton = New System.Windows.Forms.Button
        Me.mstsDelButton = New System.Windows.Forms.Button
        Me.openFileDlg = New System.Windows.Forms.OpenFileDialog
        Me.regLabel = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'profileList
        '
        Me.profileList.BackColor = System.Drawing.SystemColors.Window
        Me.profileList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.profileList.Enabled = False
        Me.profileList.ItemHeight = 13
        Me.profileList.Location = New System.Drawing.Point(336, 120)
        Me.profileList.Name = "profileList"
        Me.profileList.Size = New System.Drawing.Size(264, 21)
        Me.profileList.TabIndex = 3
        '
        'profileLabel
        '
        Me.profileLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.profileLabel.Location = New System.Drawing.Point(336, 144)
        Me.profileLabel.Name = "profileLabel"
        Me.profileLabel.Size = New System.Drawing.Size(264, 16)
        Me.profileLabel.TabIndex = 25
        '
        'routeList
        '
        Me.routeList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.routeList.Enabled = False
        Me.routeList.ItemHeight = 13
        Me.routeList.Location = New System.Drawing.Point(8, 64)
        Me.routeList.Name = "routeList"
        Me.routeList.Size = New System.Drawing.Size(320, 21)
        Me.routeList.TabIndex = 0
        '
        'routeLabel
        '
        Me.routeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.routeLabel.Location = New System.Drawing.Point(8, 88)
        Me.routeLabel.Name = "routeLabel"
        Me.routeLabel.Size = New System.Drawing.Size(320, 16)
        Me.routeLabel.TabIndex = 20
        '
        'Label4
        '
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(336, 48)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 16)
        Me.Label4.TabIndex = 15
        Me.Label4.Text = "Package:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(336, 104)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(104, 16)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Track Profile:"
        '
        'progress
        '
        Me.progress.Location = New System.Drawing.Point(8, 512)
        Me.progress.Name = "progress"
        Me.progress.Size = New System.Drawing.Size(592, 8)
        Me.progress.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 104)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(104, 16)
        Me.Label6.TabIndex = 26
        Me.Label6.Text = "Select by world file:"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 160)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(152, 16)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Dynamic Track Status:"
        '
        'rebuildButton
        '
        Me.rebuildButton.Enabled = False
        Me.rebuildButton.Location = New System.Drawing.Point(440, 464)
        Me.rebuildButton.Name = "rebuildButton"
        Me.rebuildButton.Size = New System.Drawing.Size(80, 24)
        Me.rebuildButton.TabIndex = 7
        Me.rebuildButton.Text = "Rebuild"
        '
        'profileSetList
        '
        Me.profileSetList.BackColor = System.Drawing.SystemColors.Window
        Me.profileSetList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.profileSetList.Enabled = False
        Me.profileSetList.ForeColor = System.Drawing.SystemColors.WindowText
        Me.profileSetList.ItemHeight = 13
        Me.profileSetList.Location = New System.Drawing.Point(336, 64)
        Me.profileSetList.Name = "profileSetList"
        Me.profileSetList.Size = New System.Drawing.Size(264, 21)
        Me.profileSetList.TabIndex = 2
        '
        'status
        '
        Me.status.Location = New System.Drawing.Point(8, 496)
        Me.status.Name = "status"
        Me.status.Size = New System.Drawing.Size(600, 16)
        Me.status.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(40, 16)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Route:"
        '
        'unswapButton
        '
        Me.unswapButton.Enabled = False
        Me.unswapButton.Location = New System.Drawing.Point(96, 464)
        Me.unswapButton.Name = "unswapButton"
        Me.unswapButton.Size = New System.Drawing.Size(88, 24)
        Me.unswapButton.TabIndex = 6
        Me.unswapButton.Text = "Restore"
        '
        'frmCancelButton
        '
        Me.frmCancelButton.Enabled = False
        Me.frmCancelButton.Location = New System.Drawing.Point(520, 464)
        Me.frmCancelButton.Name = "frmCancelButton"
        Me.frmCancelButton.Size = New System.Drawing.Size(80, 24)
        Me.frmCancelButton.TabIndex = 8
        Me.frmCancelButton.Text = "Cancel"
        '
        'worldFileList
        '
        Me.worldFileList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.worldFileList.Enabled = False
        Me.worldFileList.ItemHeight = 13
        Me.worldFileList.Location = New System.Drawing.Point(8, 120)
        Me.worldFileList.Name = "worldFileList"
        Me.worldFileList.Size = New System.Drawing.Size(256, 21)
        Me.worldFileList.TabIndex = 1
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuFile, Me.menuView, Me.menuProfiles, Me.menuTools, Me.menuSettings})
        '
        'menuFile
        '
        Me.menuFile.Index = 0
        Me.menuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuFileSaveSettings, Me.menuFileExit})
        Me.menuFile.Text = "&File"
        '
        'menuFileSaveSettings
        '
        Me.menuFileSaveSettings.Index = 0
        Me.menuFileSaveSettings.Text = "&Save Settings"
        '
        'menuFileExit
        '
        Me.menuFileExit.Index = 1
        Me.menuFileExit.Text = "E&xit"
        '
        'menuView
        '
        Me.menuView.Index = 1
        Me.menuView.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuRefresh, Me.MenuItem7, Me.menuSelectAll, Me.menuSelectDyn, Me.menuSelectConv, Me.MenuItem13, Me.menuFilterByProfile, Me.menuSortByWf, Me.menuSortByType, Me.menuSortByProf, Me.MenuItem8, Me.menuShowWfData, Me.MenuItem5, Me.menuHideNonDynRoutes})
        Me.menuView.Text = "&View"
        '
        'menuRefresh
        '
        Me.menuRefresh.Enabled = False
        Me.menuRefresh.Index = 0
        Me.menuRefresh.Shortcut = System.Windows.Forms.Shortcut.F5
        Me.menuRefresh.Text = "&Refresh"
        '
        'MenuItem7
        '
        Me.MenuItem7.Index = 1
        Me.MenuItem7.Text = "-"
        '
        'menuSelectAll
        '
        Me.menuSelectAll.Enabled = False
        Me.menuSelectAll.Index = 2
        Me.menuSelectAll.Shortcut = System.Windows.Forms.Shortcut.CtrlA
        Me.menuSelectAll.Text = "Select &All"
        '
        'menuSelectDyn
        '
        Me.menuSelectDyn.Enabled = False
        Me.menuSelectDyn.Index = 3
        Me.menuSelectDyn.Shortcut = System.Windows.Forms.Shortcut.CtrlD
        Me.menuSelectDyn.Text = "Select &Dynamic Track"
        '
        'menuSelectConv
        '
        Me.menuSelectConv.Enabled = False
        Me.menuSelectConv.Index = 4
        Me.menuSelectConv.Shortcut = System.Windows.Forms.Shortcut.CtrlC
        Me.menuSelectConv.Text = "Select &Converted Track"
        '
        'MenuItem13
        '
        Me.MenuItem13.Index = 5
        Me.MenuItem13.Text = "-"
        '
        'menuFilterByProfile
        '
        Me.menuFilterByProfile.Enabled = False
        Me.menuFilterByProfile.Index = 6
        Me.menuFilterByProfile.Shortcut = System.Windows.Forms.Shortcut.F2
        Me.menuFilterByProfile.Text = "&Filter By Selected Profile"
        '
        'menuSortByWf
        '
        Me.menuSortByWf.Checked = True
        Me.menuSortByWf.Enabled = False
        Me.menuSortByWf.Index = 7
        Me.menuSortByWf.Shortcut = System.Windows.Forms.Shortcut.F3
        Me.menuSortByWf.Text = "Sort By Worldfile + Shape"
        '
        'menuSortByType
        '
        Me.menuSortByType.Enabled = False
        Me.menuSortByType.Index = 8
        Me.menuSortByType.Text = "Sort By Type + Shape"
        '
        'menuSortByProf
        '
        Me.menuSortByProf.Enabled = False
        Me.menuSortByProf.Index = 9
        Me.menuSortByProf.Text = "Sort By Profile + Shape"
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 10
        Me.MenuItem8.Text = "-"
        '
        'menuShowWfData
        '
        Me.menuShowWfData.Enabled = False
        Me.menuShowWfData.Index = 11
        Me.menuShowWfData.Text = "Show World File Data"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 12
        Me.MenuItem5.Text = "-"
        '
        'menuHideNonDynRoutes
        '
        Me.menuHideNonDynRoutes.Index = 13
        Me.menuHideNonDynRoutes.Text = "&Hide Routes Without Dynamic Track"
        '
        'menuProfiles
        '
        Me.menuProfiles.Index = 2
        Me.menuProfiles.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuProfileManager, Me.menuPackagesCheck, Me.MenuItem4, Me.menuSetProfileAsDefault, Me.MenuItem14, Me.menuSampleStraight, Me.menuSampleCurve})
        Me.menuProfiles.Text = "&Packages"
        '
        'menuProfileManager
        '
        Me.menuProfileManager.Index = 0
        Me.menuProfileManager.Text = "&Package Manager"
        '
        'menuPackagesCheck
        '
        Me.menuPackagesCheck.Enabled = False
        Me.menuPackagesCheck.Index = 1
        Me.menuPackagesCheck.Text = "&Check For Package Updates"
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 2
        Me.MenuItem4.Text = "-"
        '
        'menuSetProfileAsDefault
        '
        Me.menuSetProfileAsDefault.Enabled = False
        Me.menuSetProfileAsDefault.Index = 3
        Me.menuSetProfileAsDefault.Text = "&Set Selected Profile As Default"
        '
        'MenuItem14
        '
        Me.MenuItem14.Index = 4
        Me.MenuItem14.Text = "-"
        '
        'menuSampleStraight
        '
        Me.menuSampleStraight.Enabled = False
        Me.menuSampleStraight.Index = 5
        Me.menuSampleStraight.Shortcut = System.Windows.Forms.Shortcut.F8
        Me.menuSampleStraight.Text = "Create Sample Straight Using Selected Profile"
        '
        'menuSampleCurve
        '
        Me.menuSampleCurve.Enabled = False
        Me.menuSampleCurve.Index = 6
        Me.menuSampleCurve.Shortcut = System.Windows.Forms.Shortcut.F9
        Me.menuSampleCurve.Text = "Create Sample Curve Using Selected Profile"
        '
        'menuTools
        '
        Me.menuTools.Index = 3
        Me.menuTools.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuToolsBatch})
        Me.menuTools.Text = "&Tools"
        '
        'menuToolsBatch
        '
        Me.menuToolsBatch.Index = 0
        Me.menuToolsBatch.Text = "&Batch Shape Generator"
        Me.menuToolsBatch.Visible = False
        '
        'menuSettings
        '
        Me.menuSettings.Index = 4
        Me.menuSettings.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuRegCode, Me.menuCheckForExeUpdate, Me.menuAutoCheck, Me.menuSaveRouteCacheOnExit, Me.MenuItem28, Me.MenuItem2, Me.MenuItem11, Me.MenuItem9, Me.MenuItem10})
        Me.menuSettings.Text = "&Settings"
        '
        'menuRegCode
        '
        Me.menuRegCode.Index = 0
        Me.menuRegCode.Text = "&Register DynaTrax"
        Me.menuRegCode.Visible = False
        '
        'menuCheckForExeUpdate
        '
        Me.menuCheckForExeUpdate.Index = 1
        Me.menuCheckForExeUpdate.Text = "&Check for DynaTrax Update"
        Me.menuCheckForExeUpdate.Visible = False
        '
        'menuAutoCheck
        '
        Me.menuAutoCheck.Index = 2
        Me.menuAutoCheck.Text = "&Automatically check for updates at startup"
        Me.menuAutoCheck.Visible = False
        '
        'menuSaveRouteCacheOnExit
        '
        Me.menuSaveRouteCacheOnExit.Index = 3
        Me.menuSaveRouteCacheOnExit.Text = "&Save Route Cache On Exit"
        '
        'MenuItem28
        '
        Me.MenuItem28.Index = 4
        Me.MenuItem28.Text = "-"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 5
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuWfSaveUnchanged, Me.MenuItem12, Me.menuWfSaveCB, Me.menuWfSaveUB, Me.menuWfSaveUT})
        Me.MenuItem2.Text = "World File Save Format"
        '
        'menuWfSaveUnchanged
        '
        Me.menuWfSaveUnchanged.Checked = True
        Me.menuWfSaveUnchanged.Index = 0
        Me.menuWfSaveUnchanged.Text = "As Loaded (No Conversion)"
        '
        'MenuItem12
        '
        Me.MenuItem12.Index = 1
        Me.MenuItem12.Text = "-"
        '
        'menuWfSaveCB
        '
        Me.menuWfSaveCB.Index = 2
        Me.menuWfSaveCB.Text = "Always Save As Compressed Binary (CB)"
        '
        'menuWfSaveUB
        '
        Me.menuWfSaveUB.Index = 3
        Me.menuWfSaveUB.Text = "Always Save As Uncompressed Binary (UB)"
        '
        'menuWfSaveUT
        '
        Me.menuWfSaveUT.Index = 4
        Me.menuWfSaveUT.Text = "Always Save As Uncompressed Text (UT)"
        '
        'MenuItem11
        '
        Me.MenuItem11.Index = 6
        Me.MenuItem11.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuShapeSaveCB, Me.menuShapeSaveUB})
        Me.MenuItem11.Text = "Shape File Save Format"
        '
        'menuShapeSaveCB
        '
        Me.menuShapeSaveCB.Checked = True
        Me.menuShapeSaveCB.Index = 0
        Me.menuShapeSaveCB.Text = "Compressed Binary (CB) - Default"
        '
        'menuShapeSaveUB
        '
        Me.menuShapeSaveUB.Index = 1
        Me.menuShapeSaveUB.Text = "Uncompressed Binary (UB)"
        '
        'MenuItem9
        '
        Me.MenuItem9.Index = 7
        Me.MenuItem9.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuCmpNorm, Me.menuCmpHigh})
        Me.MenuItem9.Text = "Compression Ratio (CB formats)"
        '
        'menuCmpNorm
        '
        Me.menuCmpNorm.Checked = True
        Me.menuCmpNorm.Index = 0
        Me.menuCmpNorm.Text = "Normal"
        '
        'menuCmpHigh
        '
        Me.menuCmpHigh.Index = 1
        Me.menuCmpHigh.Text = "High"
        '
        'MenuItem10
        '
        Me.MenuItem10.Index = 8
        Me.MenuItem10.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuConvT, Me.menuConvS})
        Me.MenuItem10.Text = "Conversion Method"
        '
        'menuConvT
        '
        Me.menuConvT.Checked = True
        Me.menuConvT.Index = 0
        Me.menuConvT.Text = "To Track Object"
        '
        'menuConvS
        '
        Me.menuConvS.Enabled = False
        Me.menuConvS.Index = 1
        Me.menuConvS.Text = "To Static Object"
        '
        'instTex
        '
        Me.instTex.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.instTex.ForeColor = System.Drawing.Color.ForestGreen
        Me.instTex.Location = New System.Drawing.Point(336, 152)
        Me.instTex.Name = "instTex"
        Me.instTex.Size = New System.Drawing.Size(264, 16)
        Me.instTex.TabIndex = 34
        Me.instTex.Text = "All profile textures installed ok"
        Me.instTex.Visible = False
        '
        'contxtMenu
        '
        Me.contxtMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.contxtMenuConvert, Me.contxtMenuRestore, Me.contxtMenuRebuild, Me.MenuItem15, Me.contxtMenuShowWfData})
        '
        'contxtMenuConvert
        '
        Me.contxtMenuConvert.Enabled = False
        Me.contxtMenuConvert.Index = 0
        Me.contxtMenuConvert.Text = "Convert"
        '
        'contxtMenuRestore
        '
        Me.contxtMenuRestore.Enabled = False
        Me.contxtMenuRestore.Index = 1
        Me.contxtMenuRestore.Text = "Restore"
        '
        'contxtMenuRebuild
        '
        Me.contxtMenuRebuild.Enabled = False
        Me.contxtMenuRebuild.Index = 2
        Me.contxtMenuRebuild.Text = "Rebuild"
        '
        'MenuItem15
        '
        Me.MenuItem15.Index = 3
        Me.MenuItem15.Text = "-"
        '
        'contxtMenuShowWfData
        '
        Me.contxtMenuShowWfData.Index = 4
        Me.contxtMenuShowWfData.Text = "Show World File Data"
        '
        'trackListView
        '
        Me.trackListView.AutoArrange = False
        Me.trackListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.trackListColShapeId, Me.trackListColSections, Me.trackListColWfHead, Me.trackListColUid, Me.trackListColType, Me.trackListColShapeName, Me.trackListColProfile, Me.trackListColShapeFormat, Me.trackListColFilesize})
        Me.trackListView.Enabled = False
        Me.trackListView.FullRowSelect = True
        Me.trackListView.GridLines = True
        Me.trackListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.trackListView.HideSelection = False
        Me.trackListView.Location = New System.Drawing.Point(8, 176)
        Me.trackListView.Name = "trackListView"
        Me.trackListView.Size = New System.Drawing.Size(592, 280)
        Me.trackListView.TabIndex = 4
        Me.trackListView.View = System.Windows.Forms.View.Details
        '
        'trackListColShapeId
        '
        Me.trackListColShapeId.Text = "Shape"
        Me.trackListColShapeId.Width = 50
        '
        'trackListColSections
        '
        Me.trackListColSections.Text = "Sections"
        Me.trackListColSections.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.trackListColSections.Width = 53
        '
        'trackListColWfHead
        '
        Me.trackListColWfHead.Text = "World File"
        Me.trackListColWfHead.Width = 94
        '
        'trackListColUid
        '
        Me.trackListColUid.Text = "UiD"
        Me.trackListColUid.Width = 36
        '
        'trackListColType
        '
        Me.trackListColType.Text = "Type"
        '
        'trackListColShapeName
        '
        Me.trackListColShapeName.Text = "Shape Name"
        Me.trackListColShapeName.Width = 100
        '
        'trackListColProfile
        '
        Me.trackListColProfile.Text = "Profile"
        Me.trackListColProfile.Width = 100
        '
        'trackListColShapeFormat
        '
        Me.trackListColShapeFormat.Text = "Format"
        Me.trackListColShapeFormat.Width = 45
        '
        'trackListColFilesize
        '
        Me.trackListColFilesize.Text = "Filesize"
        Me.trackListColFilesize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.trackListColFilesize.Width = 50
        '
        'packageLabel
        '
        Me.packageLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.packageLabel.Location = New System.Drawing.Point(336, 88)
        Me.packageLabel.Name = "packageLabel"
        Me.packageLabel.Size = New System.Drawing.Size(264, 16)
        Me.packageLabel.TabIndex = 35
        '
        'swapButton
        '
        Me.swapButton.Enabled = False
        Me.swapButton.Location = New System.Drawing.Point(8, 464)
        Me.swapButton.Name = "swapButton"
        Me.swapButton.Size = New System.Drawing.Size(88, 24)
        Me.swapButton.TabIndex = 5
        Me.swapButton.Text = "Convert"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(160, 16)
        Me.Label5.TabIndex = 36
        Me.Label5.Text = "MSTS Installations"
        '
        'mstsInstallationsList
        '
        Me.mstsInstallationsList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.mstsInstallationsList.ItemHeight = 13
        Me.mstsInstallationsList.Location = New System.Drawing.Point(8, 24)
        Me.mstsInstallationsList.Name = "mstsInstallationsList"
        Me.mstsInstallationsList.Size = New System.Drawing.Size(488, 21)
        Me.mstsInstallationsList.TabIndex = 0
        '
        'mstsAddButton
        '
        Me.mstsAddButton.Location = New System.Drawing.Point(504, 24)
        Me.mstsAddButton.Name = "mstsAddButton"
        Me.mstsAddButton.Size = New System.Drawing.Size(48, 24)
        Me.mstsAddButton.TabIndex = 37
        Me.mstsAddButton.Text = "&Add"
        '
        'mstsDelButton
        '
        Me.mstsDelButton.Location = New System.Drawing.Point(552, 24)
        Me.mstsDelButton.Name = "mstsDelButton"
        Me.mstsDelButton.Size = New System.Drawing.Size(48, 24)
        Me.mstsDelButton.TabIndex = 37
        Me.mstsDelButton.Text = "&Delete"
        '
        'regLabel
        '
        Me.regLabel.Location = New System.Drawing.Point(200, 0)
        Me.regLabel.Name = "regLabel"
        Me.regLabel.Size = New System.Drawing.Size(400, 16)
        Me.regLabel.TabIndex = 38
        Me.regLabel.Text = "Registered to:"
        Me.regLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(606, 527)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.regLabel, Me.mstsAddButton, Me.Label5, Me.trackListView, Me.instTex, Me.profileList, Me.rebuildButton, Me.progress, Me.Label2, Me.swapButton, Me.status, Me.worldFileList, Me.Label3, Me.routeList, Me.profileSetList, Me.unswapButton, Me.Label4, Me.Label6, Me.frmCancelButton, Me.Label1, Me.packageLabel, Me.profileLabel, Me.routeLabel, Me.mstsInstallationsList, Me.mstsDelButton})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.Name = "Form1"
        Me.Text = "Dynatrax"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
