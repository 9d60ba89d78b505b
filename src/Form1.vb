Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Private and not WithEvents, so no Handles clause can attach to this object's events. It
    ''' stays Nothing until assigned, and any member access before then throws
    ''' NullReferenceException.
    ''' </summary>
    Private dataview As dataviewer
    ''' <summary>
    ''' Has the same type as profileRef, but the two fields are independent references. Each is
    ''' Nothing until assigned, and assigning one leaves the other untouched.
    ''' </summary>
    Private packageRef As listItems
    Private profileRef As listItems

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' An IContainer holds IComponent instances, and disposing the container disposes each
    ''' component added to it. Declared without New, it stays Nothing until something assigns it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Assigning a new object to any WithEvents field here detaches its Handles-clause handlers
    ''' from the old object and attaches them to the new one. Replacing a control at run time
    ''' therefore moves its event handling with it.
    ''' </summary>
    Friend WithEvents menuHideNonDynRoutes As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Where a menu item appears on screen does not follow the order of these declarations. It
    ''' follows the order in which items are added to their parent's MenuItems collection, or their
    ''' Index property.
    ''' </summary>
    Friend WithEvents menuFilterByProfile As System.Windows.Forms.MenuItem
    Friend WithEvents menuSampleCurve As System.Windows.Forms.MenuItem
    Friend WithEvents menuSetProfileAsDefault As System.Windows.Forms.MenuItem
    Friend WithEvents menuSampleStraight As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem13 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents menuProfiles As System.Windows.Forms.MenuItem
    Friend WithEvents menuView As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents menuShowWfData As System.Windows.Forms.MenuItem
    Friend WithEvents menuRefresh As System.Windows.Forms.MenuItem
    Friend WithEvents instTex As System.Windows.Forms.Label
    Friend WithEvents menuAutoCheck As System.Windows.Forms.MenuItem
    Friend WithEvents menuTools As System.Windows.Forms.MenuItem
    Friend WithEvents menuCheckForExeUpdate As System.Windows.Forms.MenuItem
    Friend WithEvents menuToolsBatch As System.Windows.Forms.MenuItem
    Friend WithEvents batchFileName As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    ''' <summary>
    ''' With no entry chosen, SelectedIndex is -1 and SelectedItem is Nothing, so any code that
    ''' reads the selection must handle that case.
    ''' </summary>
    Friend WithEvents profileList As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents profileSetList As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Value must stay between Minimum and Maximum. Setting it outside that range throws
    ''' ArgumentOutOfRangeException, so a computed progress figure has to be clamped first.
    ''' </summary>
    Friend WithEvents progress As System.Windows.Forms.ProgressBar
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents routeList As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Like every control, this label may only be changed on the thread that created it. Work
    ''' running elsewhere must update its Text through Invoke or BeginInvoke.
    ''' </summary>
    Friend WithEvents status As System.Windows.Forms.Label
    Friend WithEvents unswapButton As System.Windows.Forms.Button
    Friend WithEvents rebuildButton As System.Windows.Forms.Button
    Friend WithEvents routeLabel As System.Windows.Forms.Label
    ''' <summary>
    ''' Form already has a CancelButton property. A field with that name would shadow it, so this
    ''' prefixed name keeps the two apart.
    ''' </summary>
    Friend WithEvents frmCancelButton As System.Windows.Forms.Button
    Friend WithEvents profileLabel As System.Windows.Forms.Label
    Friend WithEvents menuSelectDyn As System.Windows.Forms.MenuItem
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents worldFileList As System.Windows.Forms.ComboBox
    Friend WithEvents regLabel As System.Windows.Forms.Label
    Friend WithEvents menuFileSaveSettings As System.Windows.Forms.MenuItem
    Friend WithEvents mstsDelButton As System.Windows.Forms.Button
    Friend WithEvents mstsAddButton As System.Windows.Forms.Button
    Friend WithEvents menuSaveRouteCacheOnExit As System.Windows.Forms.MenuItem
    Friend WithEvents mstsInstallationsList As System.Windows.Forms.ComboBox
    Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' ShowDialog returns DialogResult.OK only when the user confirms a file. Check that result
    ''' before reading FileName.
    ''' </summary>
    Friend WithEvents openFileDlg As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents menuPackagesCheck As System.Windows.Forms.MenuItem
    Friend WithEvents menuRegCode As System.Windows.Forms.MenuItem
    Friend WithEvents menuSelectAll As System.Windows.Forms.MenuItem
    Friend WithEvents menuSelectConv As System.Windows.Forms.MenuItem
    Friend WithEvents swapButton As System.Windows.Forms.Button
    ''' <summary>
    ''' Columns map to item data by their order in trackListView.Columns. The first column shows the
    ''' item's Text, and each later column shows the subitem at its own index.
    ''' </summary>
    Friend WithEvents trackListColShapeName As System.Windows.Forms.ColumnHeader
    Friend WithEvents packageLabel As System.Windows.Forms.Label
    Friend WithEvents trackListColProfile As System.Windows.Forms.ColumnHeader
    ''' <summary>
    ''' Unlike the other controls, this column is Private, so other code in the assembly cannot
    ''' reach it. Making it Friend would expose it like its neighbours.
    ''' </summary>
    Private WithEvents trackListColType As System.Windows.Forms.ColumnHeader
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents trackListColShapeFormat As System.Windows.Forms.ColumnHeader
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents trackListColFilesize As System.Windows.Forms.ColumnHeader
    Friend WithEvents trackListColSections As System.Windows.Forms.ColumnHeader
    Friend WithEvents trackListColUid As System.Windows.Forms.ColumnHeader
    Friend WithEvents trackListColShapeId As System.Windows.Forms.ColumnHeader
    Friend WithEvents trackListColWfHead As System.Windows.Forms.ColumnHeader
    Friend WithEvents menuWfSaveCB As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Adding many items one at a time repaints the list after each one; wrapping the batch in
    ''' BeginUpdate and EndUpdate avoids this. Columns and subitems show only when View is Details.
    ''' </summary>
    Friend WithEvents trackListView As System.Windows.Forms.ListView
    Friend WithEvents menuSettings As System.Windows.Forms.MenuItem
    Friend WithEvents menuProfileManager As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents menuFile As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' A MenuItem belongs to one parent menu at a time, and adding it to another menu removes it
    ''' from the first. So a command offered in both the main menu and the context menu needs two
    ''' separate items, each with its own handler.
    ''' </summary>
    Friend WithEvents contxtMenuShowWfData As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem12 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem15 As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The menu uses the older MainMenu and MenuItem classes rather than MenuStrip, so every entry
    ''' added under it must be a MenuItem.
    ''' </summary>
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents menuFileExit As System.Windows.Forms.MenuItem
    Friend WithEvents contxtMenuRebuild As System.Windows.Forms.MenuItem
    Friend WithEvents contxtMenuRestore As System.Windows.Forms.MenuItem
    Friend WithEvents contxtMenuConvert As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem11 As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The context menu is the older ContextMenu class, so its entries must also be MenuItem
    ''' objects rather than ToolStrip items.
    ''' </summary>
    Friend WithEvents contxtMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents MenuItem14 As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The ListView Sorting property orders items only by their Text. Sorting by any other column
    ''' needs an IComparer assigned to ListViewItemSorter, followed by a call to Sort.
    ''' </summary>
    Friend WithEvents menuSortByProf As System.Windows.Forms.MenuItem
    Friend WithEvents menuSortByType As System.Windows.Forms.MenuItem
    Friend WithEvents menuSortByWf As System.Windows.Forms.MenuItem
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents menuConvS As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem28 As System.Windows.Forms.MenuItem
    Friend WithEvents menuConvT As System.Windows.Forms.MenuItem
    Friend WithEvents menuCmpHigh As System.Windows.Forms.MenuItem
    Friend WithEvents menuCmpNorm As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Clicking a MenuItem does not toggle its Checked state. A handler must flip Checked itself,
    ''' or these option items will never show a tick.
    ''' </summary>
    Friend WithEvents menuWfSaveUnchanged As System.Windows.Forms.MenuItem
    Friend WithEvents menuShapeSaveUB As System.Windows.Forms.MenuItem
    Friend WithEvents menuWfSaveUB As System.Windows.Forms.MenuItem
    Friend WithEvents menuShapeSaveCB As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' Checked only draws a tick. When several of these items form a set of exclusive choices,
    ''' RadioCheck draws a bullet, but unchecking the others is still left to code.
    ''' </summary>
    Friend WithEvents menuWfSaveUT As System.Windows.Forms.MenuItem
#End Region

End Class
