' Main-form event handlers for choosing MSTS installations and routes, selecting track entries,
' switching save and conversion options, and regenerating DynaTrax shapes. The route list depends
' on the chosen installation: changing the installation sets mstsPath, finds routes and lists
' them. rebuild and the select-menu handlers rely on trackListView rows lining up index-for-index
' with the current route's shapesTable. The selectMode flag lets bulk selection changes run
' updateSelected once instead of once per row. The cancelSwap flag is set by the Cancel button and
' read by rebuild between shapes.
Partial Public Class Form1
    Inherits Form

    Partial Public Structure listItems
        ''' <summary>
        ''' Dynamic array of entries; it stays Nothing until something assigns it.
        ''' </summary>
        Public item() As listItem
        Public Sub clear()
            ' Erase on a dynamic array releases it and leaves item as Nothing, so callers must
            ' check for Nothing before indexing after clear.
            Erase item
        End Sub
    End Structure


    ' Rebuild all selected shapes
    Public Sub rebuild()

        ' Locks the list, route picker and action buttons so the selection and route cannot change
        ' mid-run; only Cancel stays live, and cancelSwap is reset so an earlier cancel does not
        ' stop this run.
        trackListView.Enabled = False
        unswapButton.Enabled = False
        rebuildButton.Enabled = False
        swapButton.Enabled = False
        frmCancelButton.Enabled = True
        cancelSwap = False
        routeList.Enabled = False


        Dim i As Integer
        Dim j As Integer
        Dim shapeNum As Integer
        Dim shapeCount As Integer = 0

        Cursor.Current = Cursors.WaitCursor
        Me.progress.Visible = True
        Me.Refresh()
        progress.Minimum = 0
        ' Work out how many shapes need to be built
        status.Text = "Rebuilding shapes..."
        ' First pass only counts selected rows whose type is not "Dyntrack", so progress.Maximum
        ' matches the number of shapes the second pass builds; e.g. 3 selected rows, one of them
        ' Dyntrack, gives a maximum of 2.
        For i = 0 To routes.route(currentRouteIdx).shapesTable.count - 1
            If trackListView.Items(i).Selected Then
                If routes.route(currentRouteIdx).shapesTable.shape(i).type <> "Dyntrack" Then
                    shapeCount += 1
                End If
            End If
        Next

        Dim shapePathObj As shapePaths
        Dim pathIdx As Integer
        Dim pathNum As Object

        progress.Value = 0
        progress.Maximum = shapeCount

        ' Row i of trackListView is taken to be shapesTable.shape(i), so the list must hold at
        ' least shapesTable.count rows in the same order.
        For i = 0 To routes.route(currentRouteIdx).shapesTable.count - 1
            If trackListView.Items(i).Selected _
            And routes.route(currentRouteIdx).shapesTable.shape(i).type <> "Dyntrack" Then
                shapeNum = routes.route(currentRouteIdx).shapesTable.shape(i).shapeId
                status.Text = "Building DynaTrax-" & shapeNum & " ..."
                status.Refresh()
                ' -1 marks "no tsection path found"; the search below replaces it with the index
                ' of the path whose pathId equals the shape id.
                pathIdx = -1
                ' find shape data
                For pathNum = 0 To routes.route(currentRouteIdx).tsectionData.paths.count - 1
                    If routes.route(currentRouteIdx).tsectionData.paths.path(pathNum).pathId = shapeNum Then
                        pathIdx = pathNum
                        ' Setting the loop variable to count ends the search at the first match,
                        ' because Next moves it past the upper bound.
                        pathNum = routes.route(currentRouteIdx).tsectionData.paths.count
                    End If
                Next
                If pathIdx = -1 Then
                    MsgBox("Error finding shape data")
                    ' Exit For leaves the outer loop over shapes, so any remaining selected shapes
                    ' are skipped and control goes straight to the cleanup below.
                    Exit For
                End If
                Dim thissection As Integer
                Dim isNeg As Boolean = False
                Dim secNum As Integer
                shapePathObj.clear()
                ' Starts a single path at the origin; each tsection section found below is
                ' appended to this path 0 in order.
                shapePathObj.add(0, 0, 0, 0)
                For j = 0 To routes.route(currentRouteIdx).tsectionData.paths.path(pathIdx).sections - 1
                    thissection = -1
                    ' A path has at most five section ids; j maps to section1..section5, and any j
                    ' above 4 leaves thissection at -1.
                    If j = 0 Then thissection = routes.route(currentRouteIdx).tsectionData.paths.path(pathIdx).section1
                    If j = 1 Then thissection = routes.route(currentRouteIdx).tsectionData.paths.path(pathIdx).section2
                    If j = 2 Then thissection = routes.route(currentRouteIdx).tsectionData.paths.path(pathIdx).section3
                    If j = 3 Then thissection = routes.route(currentRouteIdx).tsectionData.paths.path(pathIdx).section4
                    If j = 4 Then thissection = routes.route(currentRouteIdx).tsectionData.paths.path(pathIdx).section5

                    For secNum = 0 To routes.route(currentRouteIdx).tsectionData.sections.count - 1
                        ' Linear search of the route's tsection sections by id; the first match
                        ' supplies length, radius and angle.
                        If routes.route(currentRouteIdx).tsectionData.sections.section(secNum).sectionId = thissection Then
                            Dim length As Single = routes.route(currentRouteIdx).tsectionData.sections.section(secNum).length
                            Dim radius As Single = routes.route(currentRouteIdx).tsectionData.sections.section(secNum).radius
                            Dim angle As Single = routes.route(currentRouteIdx).tsectionData.sections.section(secNum).angle
                            ' The angle is negated when passed on, so a section stored with angle
                            ' 5 is added with -5; the sample-curve handlers pass their angle
                            ' unchanged.
                            shapePathObj.path(0).addSection(thissection, routes.route(currentRouteIdx).tsectionData.sections.section(secNum).length, routes.route(currentRouteIdx).tsectionData.sections.section(secNum).radius, -routes.route(currentRouteIdx).tsectionData.sections.section(secNum).angle)
                            ' Forces the section search to stop after the first matching id.
                            secNum = routes.route(currentRouteIdx).tsectionData.sections.count
                        End If
                    Next
                Next
                Dim tilex As Long = routes.route(currentRouteIdx).shapesTable.shape(i).tileX
                Dim tiley As Long = routes.route(currentRouteIdx).shapesTable.shape(i).tileY
                Dim wfnum As Integer = routes.route(currentRouteIdx).shapesTable.shape(i).wfNum
                Dim entryNum As Integer = routes.route(currentRouteIdx).shapesTable.shape(i).entryNum
                Dim shapeName As Object
                ' Output name is built from the shape id, e.g. shape 1234 gives "DynaTrax-1234.s",
                ' written into the route's shapes folder.
                shapeName = "DynaTrax-" & shapeNum & ".s"
                Call makeShape(selectedProfile, shapePathObj, shapeName, routepath & "/shapes/", True)
                progress.Value += 1
                ' DoEvents lets a pending Cancel click run cancelButton_Click, which sets
                ' cancelSwap before the check below.
                Application.DoEvents()
                shapePathObj.clear()
                progress.Refresh()
                Cursor.Current = Cursors.WaitCursor
            End If
            If cancelSwap = True Then
                ' Pushing i to count makes this the last pass, so cancelling stops after the
                ' current shape, never partway through one.
                i = routes.route(currentRouteIdx).shapesTable.count
            End If
        Next
        frmCancelButton.Enabled = False
        cancelSwap = False

        Me.Refresh()
        status.Text = ""
        progress.Value = 0
        routeList.Enabled = True
        progress.Visible = False
        ' The track list is recompiled and re-sorted once all building ends or stops, cancelled or
        ' not.
        compileDynTrackList()
        sortDynList()
        trackListView.Enabled = True
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles frmCancelButton.Click
        ' Disabled at once so repeated clicks do nothing more; rebuild reads cancelSwap only
        ' between shapes.
        frmCancelButton.Enabled = False
        cancelSwap = True
    End Sub

    Private Sub worldFileList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles worldFileList.SelectedIndexChanged
        If Not worldFileList.Enabled Then Exit Sub       ' exit if updating dyntrack list
        If dvOpen = True Then
            ' Clears any data shown in an open viewer, since it belonged to the previous
            ' selection.
            dataview.dataText.Text = ""
        End If
        menuShowWfData.Enabled = False
        contxtMenuShowWfData.Enabled = False
        ' Every action button and matching context-menu item goes back to its default label and
        ' disabled state; they stay disabled until other code enables them for a new selection.
        rebuildButton.Text = "Rebuild"
        contxtMenuRebuild.Text = "Rebuild"
        contxtMenuRebuild.Enabled = False
        rebuildButton.Enabled = False

        unswapButton.Text = "Restore"
        unswapButton.Enabled = False
        contxtMenuRestore.Text = "Restore"
        contxtMenuRestore.Enabled = False
        swapButton.Text = "Convert"
        swapButton.Enabled = False
        contxtMenuConvert.Text = "Convert"
        contxtMenuConvert.Enabled = False
        compileDynTrackList()
        updateDynList()
    End Sub

    Private Sub menuToolsBatch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuToolsBatch.Click
        Dim batchform As batchGenerator = New batchGenerator
        ' The main form is disabled around the modal batch dialog and enabled again once the
        ' dialog closes.
        Me.Enabled = False
        batchform.ShowDialog()
        Me.Enabled = True
    End Sub

    Private Sub menuFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuFileExit.Click
        Me.Close()
    End Sub

    Private Sub menuCheckForUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuCheckForExeUpdate.Click
        checkForExeUpdate(True)
    End Sub

    Private Sub menuAutoCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuAutoCheck.Click
        ' Flips the stored setting and mirrors it in the check mark so the two cannot disagree.
        settings.autoUpdateCheck = Not settings.autoUpdateCheck
        menuAutoCheck.Checked = settings.autoUpdateCheck
    End Sub

    Private Sub tabConv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub texInstTick_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub refreshButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Rebuilds the track list from the loaded data without rescanning files.
        compileDynTrackList()
    End Sub

    Private Sub Form1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
    End Sub

    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

    End Sub

    Private Sub menuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuRefresh.Click
        ' Turns off any active error handler, so an error during the reload goes straight to the
        ' caller.
        On Error GoTo 0
        ' Full reload in a fixed order: clear the list, rescan world files, reload tsection and
        ' track database data, and only then compile, sort and show the lists that read them.
        trackListView.Items.Clear()
        routes.route(currentRouteIdx).worldFiles.scanAll()
        loadRouteTsection()
        loadTdb()
        compileWfList()
        compileDynTrackList()
        sortDynList()
        updateDynList()
    End Sub

    Private Sub menuShowWfData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuShowWfData.Click
        ' dvOpen tracks whether the viewer window exists; each open makes a new viewer, fills it
        ' with updateDV before showing it, and both menu check marks are kept in step with dvOpen.
        If dvOpen = True Then
            dataview.Close()
            dvOpen = False
            contxtMenuShowWfData.Checked = False
            menuShowWfData.Checked = False
        Else
            dataview = New dataviewer
            updateDV()
            dataview.Show()
            dvOpen = True
            contxtMenuShowWfData.Checked = True
            menuShowWfData.Checked = True
        End If
    End Sub

    Private Sub menuSampleStraight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSampleStraight.Click
        Dim samplePaths As New shapePaths
        Cursor.Current = Cursors.WaitCursor
        Me.Refresh()
        ' The form is disabled while the sample shape is written, so no other action can start
        ' meanwhile.
        Me.Enabled = False
        samplePaths.clear()
        ' Add sample 20m straight track
        samplePaths.add(0, 0, 0, 0)
        ' Arguments follow rebuild's call order (section id, length, radius, angle): a 20 m
        ' straight has zero radius and zero angle.
        samplePaths.path(0).addSection(0, 20, 0, 0)
        Call makeShape(selectedProfile, samplePaths, "sample.s", dtxPath, False)
        samplePaths.clear()
        Me.Enabled = True
        Cursor.Current = Cursors.Default

    End Sub

    Private Sub menuSampleCurve_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSampleCurve.Click
        Dim samplePaths As New shapePaths
        Cursor.Current = Cursors.WaitCursor
        Me.Enabled = False
        samplePaths.clear()
        ' Add sample 5 degree curve of 250m radius
        samplePaths.add(0, 0, 0, 0)
        ' A curve is given by radius and angle rather than length: 250 m radius through 5 degrees,
        ' converted to radians.
        samplePaths.path(0).addSection(0, 0, 250, toRad(5.0))
        ' Written as "sample.s" in dtxPath with False as the last argument, where rebuild passes
        ' True.
        Call makeShape(selectedProfile, samplePaths, "sample.s", dtxPath, False)
        samplePaths.clear()
        Me.Enabled = True
        Cursor.Current = Cursors.Default

    End Sub

    Private Sub menuFilterByProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuFilterByProfile.Click
        ' Flips the filter check mark first so that the recompiled, re-sorted list reflects the
        ' new state.
        menuFilterByProfile.Checked = Not menuFilterByProfile.Checked
        compileDynTrackList()
        sortDynList()
    End Sub

    Private Sub menuHideNonDynRoutes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuHideNonDynRoutes.Click

        settings.hideNonDynamicRoutes = Not settings.hideNonDynamicRoutes
        menuHideNonDynRoutes.Checked = settings.hideNonDynamicRoutes
        ' The route list is rebuilt at once so the new hide setting takes effect straight away.
        compileRouteList()
    End Sub


    ' Compile list of routes
    Public Sub compileRouteList()
        Dim i As Integer
        ' Both route lists are emptied before refilling so no entry is listed twice.
        frm.routeList.Items.Clear()
        routeList.Items.Clear()
        Dim index As Integer = 0
        For i = 0 To routes.count - 1
            ' Only routes belonging to the current MSTS installation are considered.
            If routes.route(i).mstsPath = mstsPath Then
                Dim isOK As Boolean = True
                If routes.route(i).hasTsection = False Then
                    isOK = False
                End If
                ' A route with no tsection data, or with a track database that has size but no
                ' parsed entries, is marked as not OK.
                If routes.route(i).tdbData.size > 0 And routes.route(i).tdbData.count = 0 Then
                    isOK = False
                End If
                ' With hiding turned off, every route of the installation is listed whatever the
                ' checks above found.
                If settings.hideNonDynamicRoutes = False Then
                    isOK = True
                End If
                If isOK = True Then

                    index = routeList.Items.Add(routes.route(i).name)
                    ' The default route is re-selected as it is added, which raises the route
                    ' list's selection change.
                    If routes.route(i).name = settings.defaultRoute Then routeList.SelectedIndex = index
                End If
            End If

        Next
    End Sub


    Private Sub menuSetProfileAsSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSetProfileAsDefault.Click
        ' Stores the currently selected profile as the default and ticks the menu item.
        menuSetProfileAsDefault.Checked = True
        settings.defaultProfile = selectedProfile
    End Sub

    Private Sub menuSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSelectAll.Click
        Dim i As Object
        ' selectMode makes trackListView_SelectedIndexChanged return early, so selecting every row
        ' does not call updateSelected once per row; it is called once after the loop.
        selectMode = True
        trackListView.Select()
        trackListView.Enabled = False

        For i = 0 To trackListView.Items.Count - 1
            trackListView.Items(i).Selected = True
        Next
        selectMode = False
        trackListView.Enabled = True
        updateSelected()
        trackListView.Select()
    End Sub

    Private Sub menuSelectDyn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSelectDyn.Click
        trackListView.Enabled = False
        Dim i As Object
        selectMode = True
        For i = 0 To trackListView.Items.Count - 1
            ' Row i is matched to shapesTable.shape(i); rows are selected when their shape type is
            ' "Dyntrack" and deselected otherwise.
            If routes.route(currentRouteIdx).shapesTable.shape(i).type = "Dyntrack" Then
                trackListView.Items(i).Selected = True
            Else
                trackListView.Items(i).Selected = False
            End If
        Next
        selectMode = False
        trackListView.Enabled = True
        updateSelected()
        trackListView.Select()
    End Sub

    Private Sub menuSelectConv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSelectConv.Click
        trackListView.Enabled = False
        Dim i As Object
        selectMode = True
        For i = 0 To trackListView.Items.Count - 1
            ' Rows whose type is "TrackObj" or "Static" are selected and every other row is
            ' deselected.
            If routes.route(currentRouteIdx).shapesTable.shape(i).type = "TrackObj" Or _
            routes.route(currentRouteIdx).shapesTable.shape(i).type = "Static" Then
                trackListView.Items(i).Selected = True
            Else
                trackListView.Items(i).Selected = False
            End If
        Next
        selectMode = False
        trackListView.Enabled = True
        updateSelected()
        trackListView.Select()
    End Sub

    Private Sub rebuildButton_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles rebuildButton.MouseHover
        ' Hover help in the status bar, cleared again on MouseLeave.
        status.Text = "Rebuilds the shape using the selected profile"
    End Sub

    Private Sub rebuildButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles rebuildButton.MouseLeave
        status.Text = ""
    End Sub


    Private Sub unswapButton_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles unswapButton.MouseHover
        status.Text = "Restore selected entries to Dynamic Track"
    End Sub

    Private Sub unswapButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles unswapButton.MouseLeave
        status.Text = ""

    End Sub


    Private Sub swapButton_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles swapButton.MouseHover
        status.Text = "Convert selected Dynamic Track entries"
    End Sub

    Private Sub swapButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles swapButton.MouseLeave
        status.Text = ""
    End Sub

    Private Sub menuWfSaveCB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuWfSaveCB.Click
        ' The four world-file format items act as one radio group; "" stands for keeping each
        ' file's existing format.
        settings.wfFormat = "CB"
        menuWfSaveUB.Checked = False
        menuWfSaveCB.Checked = True
        menuWfSaveUT.Checked = False
        menuWfSaveUnchanged.Checked = False
    End Sub

    Private Sub menuWfSaveUB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuWfSaveUB.Click
        settings.wfFormat = "UB"
        menuWfSaveUB.Checked = True
        menuWfSaveCB.Checked = False
        menuWfSaveUT.Checked = False
        menuWfSaveUnchanged.Checked = False
    End Sub

    Private Sub menuWfSaveUT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuWfSaveUT.Click
        settings.wfFormat = "UT"
        menuWfSaveUB.Checked = False
        menuWfSaveCB.Checked = False
        menuWfSaveUT.Checked = True
        menuWfSaveUnchanged.Checked = False
    End Sub

    Private Sub menuWfSaveUnchanged_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuWfSaveUnchanged.Click
        settings.wfFormat = ""
        menuWfSaveCB.Checked = False
        menuWfSaveUB.Checked = False
        menuWfSaveUT.Checked = False
        menuWfSaveUnchanged.Checked = True
    End Sub

    Private Sub routeLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles routeLabel.Click

    End Sub

    Private Sub menuSortByType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSortByType.Click
        menuSortByType.Checked = True
        menuSortByWf.Checked = False
        menuSortByProf.Checked = False
        sortDynList()
    End Sub

    Private Sub menuSortByProf_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSortByProf.Click
        menuSortByType.Checked = False
        menuSortByWf.Checked = False
        menuSortByProf.Checked = True
        sortDynList()

    End Sub

    Private Sub menuSortByWf_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSortByWf.Click
        menuSortByType.Checked = False
        menuSortByWf.Checked = True
        menuSortByProf.Checked = False
        sortDynList()
    End Sub

    Private Sub menuCmpNorm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuCmpNorm.Click
        menuCmpNorm.Checked = True
        menuCmpHigh.Checked = False
        ' Compression level is stored as a single character, "N" or "H", and the two items act as
        ' a radio pair.
        settings.compressionLevel = "N"c

    End Sub

    Private Sub menuCmpHigh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuCmpHigh.Click
        menuCmpNorm.Checked = False
        menuCmpHigh.Checked = True
        settings.compressionLevel = "H"c
    End Sub

    Private Sub menuConvS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuConvS.Click
        menuConvS.Checked = True
        menuConvT.Checked = False
        ' Conversion method is stored as a single character, "S" or "T"; the two menu items act as
        ' a radio pair.
        settings.convertMethod = "S"c
    End Sub

    Private Sub menuConvT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuConvT.Click
        menuConvT.Checked = True
        menuConvS.Checked = False
        settings.convertMethod = "T"c
    End Sub

    Private Sub contxtMenuConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles contxtMenuConvert.Click
        makeswap()
    End Sub

    Private Sub contxtMenuRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles contxtMenuRestore.Click
        restore()
    End Sub

    Private Sub contxtMenuRebuild_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles contxtMenuRebuild.Click
        rebuild()
    End Sub

    Private Sub menuWfCompAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Loads every world file of the route, saves any not already in "CB" format as "CB", then
        ' clears the loaded files and runs routechange to reload the route view.
        routes.route(currentRouteIdx).worldFiles.clear()
        Dim i As Integer
        routes.route(currentRouteIdx).worldFiles.loadAll(routepath)
        For i = 0 To routes.route(currentRouteIdx).worldFiles.count - 1
            If routes.route(currentRouteIdx).worldFiles.worldFiles(i).format <> "CB" Then
                routes.route(currentRouteIdx).worldFiles.save(i, "CB")
            End If
        Next
        routes.route(currentRouteIdx).worldFiles.clear()
        routechange()
    End Sub

    Private Sub menuShapeSaveUB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuShapeSaveUB.Click
        menuShapeSaveUB.Checked = True
        menuShapeSaveCB.Checked = False
        settings.shapeFormat = "UB"
    End Sub

    Private Sub menuShapeSaveCB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuShapeSaveCB.Click
        menuShapeSaveCB.Checked = True
        menuShapeSaveUB.Checked = False
        settings.shapeFormat = "CB"
    End Sub

    Private Sub contxtMenuShowWfData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles contxtMenuShowWfData.Click
        ' Same toggle as menuShowWfData_Click, keeping both check marks in step with dvOpen.
        If dvOpen = True Then
            dataview.Close()
            dvOpen = False
            menuShowWfData.Checked = False
            contxtMenuShowWfData.Checked = False
        Else
            dataview = New dataviewer
            updateDV()
            dataview.Show()
            dvOpen = True
            menuShowWfData.Checked = True
            contxtMenuShowWfData.Checked = True
        End If

    End Sub

    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

    End Sub

    Private Sub Form1_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Enter

    End Sub

    Private Sub menuProfileManager_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuProfileManager.Click
        Me.Enabled = False
        ' Profile sets are reloaded only after the profile manager dialog closes, so edits made
        ' there reach the main form.
        prfman.ShowDialog()
        UpdateProfileSets()
        Me.Enabled = True

    End Sub

    Private Sub trackListView_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trackListView.SelectedIndexChanged
        ' Bulk selection in the select-menu handlers sets selectMode, so per-row changes are
        ' ignored here and updateSelected runs once at the end.
        If selectMode = True Then
            Exit Sub
        End If
        updateSelected()
    End Sub

    Private Sub trackListView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles trackListView.MouseDown
        ' Only a right click opens the context menu, placed at the click point relative to the
        ' list.
        If e.Button = MouseButtons.Right Then
            Dim myPoint As New Point(e.X, e.Y)
            contxtMenu.Show(Me.trackListView, myPoint)
        End If
    End Sub


    Private Sub packageLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles packageLabel.Click

    End Sub

    Private Sub menuSetMstsDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub profileLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles profileLabel.Click

    End Sub

    Private Sub menuRegCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuRegCode.Click
        Dim regframe As New regForm
        ' Shown modally; the handler returns once the registration dialog is closed.
        regframe.ShowDialog()
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click

    End Sub

    Private Sub mstsAddButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mstsAddButton.Click
        Dim checkpath As String
        Try
            ' Req user selects train.exe file
            openFileDlg.FileName = "train.exe"
            openFileDlg.Title = "Select the train.exe file for the MSTS installation you want to add"
            Dim btn As DialogResult
            ' The dialog reopens until the chosen file ends in "train.exe" and exists; Cancel or
            ' Abort leaves without adding anything.
            Do
                btn = openFileDlg.ShowDialog()
                checkpath = openFileDlg.FileName
                If btn = DialogResult.Cancel Or btn = DialogResult.Abort Then Exit Sub
            Loop While checkpath.EndsWith("train.exe") = False OrElse Not (System.IO.File.Exists(checkpath))

            ' path = selected path
            checkpath = Mid(checkpath, 1, Len(checkpath) - 9)

            ' Add path if not already listed
            If Not settings.mstsPaths.add(checkpath) Then
                MsgBox("This MSTS installation has already been added:" & vbCrLf & vbCrLf & checkpath)
            Else
                mstsInstallationsList.Items.Add(checkpath)
            End If

        Catch
        Finally
        End Try
    End Sub

    Private Sub mstsInstallationsList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mstsInstallationsList.SelectedIndexChanged
        ' Does nothing while the form is disabled.
        If Me.Enabled = False Then Exit Sub

        Try
            ' With nothing selected (after the first installation is deleted) there is no
            ' current installation, so no routes are listed.
            mstsPath = If(mstsInstallationsList.SelectedIndex = -1, "", mstsInstallationsList.Items(mstsInstallationsList.SelectedIndex))
            ' The stored current index follows the list box, including -1 when nothing is
            ' selected.
            settings.mstsPaths.current = mstsInstallationsList.SelectedIndex

            trackListView.Enabled = False
            findRoutes()
            ' compileRouteList lists only routes whose mstsPath matches the value set above, so
            ' the order findRoutes then compileRouteList matters.
            compileRouteList()
        Catch
        Finally
        End Try
        ' The delete button is enabled only while at least one installation is stored.
        If settings.mstsPaths.count = 0 Then
            mstsDelButton.Enabled = False
        Else
            mstsDelButton.Enabled = True
        End If


    End Sub

    Private Sub menuSaveRouteCacheOnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSaveRouteCacheOnExit.Click
        ' Flips the stored setting and mirrors it in the check mark.
        settings.saveRouteCacheOnExit = Not settings.saveRouteCacheOnExit
        menuSaveRouteCacheOnExit.Checked = settings.saveRouteCacheOnExit
    End Sub

    Private Sub mstsDelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mstsDelButton.Click
        ' Nothing to delete without a selection; the user must also confirm.
        If mstsInstallationsList.SelectedIndex = -1 Then Exit Sub
        Dim answer As MsgBoxResult = MsgBox("Are you sure you want to delete the MSTS installation from the list?", MsgBoxStyle.YesNo)
        If answer = MsgBoxResult.No Then Exit Sub

        Dim i As Integer

        settings.mstsPaths.delete(mstsInstallationsList.SelectedIndex)

        mstsInstallationsList.Items.Clear()
        ' The list box is refilled from settings so its indexes match mstsPaths after the removal.
        For i = 0 To settings.mstsPaths.count - 1
            mstsInstallationsList.Items.Add(settings.mstsPaths.path(i))
        Next
        ' The current index is moved back by one whichever entry was removed; e.g. 2 becomes 1,
        ' and 0 becomes -1.
        settings.mstsPaths.current = settings.mstsPaths.current - 1

        ' Setting a non-negative index raises SelectedIndexChanged, which sets mstsPath and
        ' reloads the routes for that installation.
        mstsInstallationsList.SelectedIndex = settings.mstsPaths.current
        ' The list was cleared to -1 already, so setting -1 raises no change: run it here.
        If settings.mstsPaths.current = -1 Then mstsInstallationsList_SelectedIndexChanged(mstsInstallationsList, EventArgs.Empty)

    End Sub

    Private Sub menuFileSaveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuFileSaveSettings.Click
        Cursor.Current = Cursors.WaitCursor
        ' Wait cursor is shown only while the settings are written.
        settings.save()
        Cursor.Current = Cursors.Default

    End Sub

End Class
