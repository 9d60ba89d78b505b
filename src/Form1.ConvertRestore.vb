Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    Public Sub makeswap()

        Dim cont, i, j, selectedEntry As Object
        Dim activePath As Boolean
        Dim routeFolder, shapeName As Object
        Dim sPathId As Integer
        Dim sPath As shapePaths
        Dim posX, posY As Long
        Dim wfIdx, nodeIdx As Integer
        Dim sectionIdx As Object
        Dim sectionId As Integer

        ' Check to see if any of the key files have changed
        If loadRouteTsection() Or loadTdb() Then
            ' Or, unlike OrElse, evaluates both calls, so loadTdb runs even when loadRouteTsection
            ' has already returned True.
            MsgBox("One or more key route files have changed.  To avoid damaging the route, the swap has been cancelled in case key data has changed.  Try again once the list has been regenerated.")
            compileDynTrackList()
            Exit Sub
        End If

        trackListView.Enabled = False
        ' Variables available
        routeFolder = routes.route(currentRouteIdx).ID

        Cursor.Current = Cursors.WaitCursor
        swapButton.Enabled = False
        frmCancelButton.Enabled = True
        routeList.Enabled = False
        progress.Visible = True
        Refresh()
        progress.Minimum = 0

        status.Text = "Building shapes..."
        cont = 0
        For i = 0 To routes.route(currentRouteIdx).shapesTable.count - 1
            ' Row i of trackListView is taken to be shape i of shapesTable. Both loops depend on
            ' the list holding exactly one row per shape, in table order.
            If trackListView.Items(i).Selected Then
                If routes.route(currentRouteIdx).shapesTable.shape(i).type = "Dyntrack" Then
                    cont += 1
                End If
            End If
        Next i

        ' Loop needed twice as progress.maximum is needed before progress.value is adjusted
        progress.value = 0
        progress.maximum = cont
        ' Loop through generating shapes and replacing in world files. Converted pieces in the
        ' selection are left as they are, as the count above leaves them out.
        For i = 0 To trackListView.items.count - 1
            If trackListView.items(i).selected And routes.route(currentRouteIdx).shapesTable.shape(i).type = "Dyntrack" Then

                ' Progress tracker
                sPathId = routes.route(currentRouteIdx).shapesTable.shape(i).shapeId

                status.Text = "Building DynaTrax-" & sPathId & " ..."
                status.Refresh()
                System.Windows.Forms.Application.DoEvents()

                ' Generate the DynaTrax shape entry in selected profile
                ' Find the correct shape
                ' Ideally this wouldn't guess - this is only hear for compresability
                ' and would be appropriate for most cases
                selectedEntry = -1
                For j = 0 To routes.route(currentRouteIdx).tsectionData.paths.count - 1
                    If routes.route(currentRouteIdx).tsectionData.paths.path(j).pathId = sPathId Then
                        selectedEntry = j
                        ' Setting the counter to count ends the For after the first match, so the
                        ' first path with this pathId is used.
                        j = routes.route(currentRouteIdx).tsectionData.paths.count
                    End If
                Next j
                If selectedEntry = -1 Then
                    MsgBox("Error finding shape data")
                    Exit For
                End If

                ' Scan through the path file for section information sufficient
                ' to rebuild the shape
                sPath.clear()
                ' Creates path(0) so that addSection below has an entry to extend.
                sPath.add(0, 0, 0, 0)
                activePath = False
                ' Scan through first five section entries of first path entry in park paths
                ' Will be extended to check alternate paths at a later date
                For j = 0 To routes.route(currentRouteIdx).tsectionData.paths.path(selectedEntry).sections - 1
                    If j = 0 Then sectionId = routes.route(currentRouteIdx).tsectionData.paths.path(selectedEntry).section1
                    If j = 1 Then sectionId = routes.route(currentRouteIdx).tsectionData.paths.path(selectedEntry).section2
                    If j = 2 Then sectionId = routes.route(currentRouteIdx).tsectionData.paths.path(selectedEntry).section3
                    If j = 3 Then sectionId = routes.route(currentRouteIdx).tsectionData.paths.path(selectedEntry).section4
                    If j = 4 Then sectionId = routes.route(currentRouteIdx).tsectionData.paths.path(selectedEntry).section5
                    For sectionIdx = 0 To routes.route(currentRouteIdx).tsectionData.sections.count - 1
                        ' Entry found, can add to the path
                        If routes.route(currentRouteIdx).tsectionData.sections.section(sectionIdx).sectionId = sectionId Then
                            ' The angle is negated here, while restore copies it unchanged.
                            sPath.path(0).addSection(sectionId, routes.route(currentRouteIdx).tsectionData.sections.section(sectionIdx).length, _
                            routes.route(currentRouteIdx).tsectionData.sections.section(sectionIdx).radius, _
                            -(routes.route(currentRouteIdx).tsectionData.sections.section(sectionIdx).angle))
                            sectionIdx = routes.route(currentRouteIdx).tsectionData.sections.count
                        End If
                    Next sectionIdx
                Next j

                posX = routes.route(currentRouteIdx).shapesTable.shape(i).tileX
                posY = routes.route(currentRouteIdx).shapesTable.shape(i).tileY
                wfIdx = routes.route(currentRouteIdx).shapesTable.shape(i).wfNum
                nodeIdx = routes.route(currentRouteIdx).shapesTable.shape(i).entryNum

                ' For sPathId 42 this gives "DynaTrax-42.s", written into the route's shapes
                ' folder.
                shapeName = "DynaTrax-" & sPathId & ".s"

                ' Make the shape
                Call makeShape(selectedProfile, sPath, shapeName, routepath & "/shapes/", True)

                ' Clear the path
                sPath.clear()
                progress.value += 1
                System.Windows.Forms.Application.DoEvents()

                ' Swap the static track for the shape, as a static object or a track object
                If settings.convertMethod = "S" Then
                    If routes.route(currentRouteIdx).worldFiles.worldFiles(wfIdx).convertToStaticObj(nodeIdx, sPathId, routeFolder) Then _
                    routes.route(currentRouteIdx).worldFiles.worldFiles(wfIdx).hasChanged = True
                ElseIf routes.route(currentRouteIdx).worldFiles.worldFiles(wfIdx).convertToTrackObj(nodeIdx, sPathId, routeFolder) Then
                    routes.route(currentRouteIdx).worldFiles.worldFiles(wfIdx).hasChanged = True
                End If

                progress.refresh()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' DoEvents above lets a Cancel click set cancelSwap during the loop. Pushing i past
            ' the end stops the loop at the next Next. World files changed before the cancel are
            ' still saved below.
            If cancelSwap Then  ' Trick to allow loop to exit on cancel
                i = routes.route(currentRouteIdx).shapesTable.count
            End If
        Next i

        ' Save any world files that have been changed to global route
        For i = 0 To routes.route(currentRouteIdx).worldFiles.count - 1
            ' Only world files marked changed are written. In makeswap a file is marked only when
            ' the convert returns True.
            If routes.route(currentRouteIdx).worldFiles.worldFiles(i).hasChanged Then
                ' Save any edited entries
                routes.route(currentRouteIdx).worldFiles.save(i, "")
            End If
        Next i
        ' Refresh static cache
        routes.route(currentRouteIdx).worldFiles.scanAll()
        ' The selection is taken before compileWfList clears the list, and put back afterwards.
        selectedEntry = worldFileList.SelectedIndex
        compileWfList()

        frmCancelButton.Enabled = False
        cancelSwap = False

        worldFileList.SelectedIndex = selectedEntry
        compileDynTrackList()
        sortDynList()
        routeList.Enabled = True

        trackListView.Enabled = True
        Cursor.Current = Cursors.Default

    End Sub
    Private Sub unSwapButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles unswapButton.Click

        restore()

    End Sub

    Public Sub restore()
        Dim i As Object

        ' Check to see if any of the key files have changed
        If loadRouteTsection() Or loadTdb() Then
            MsgBox("One or more key route files have changed.  To avoid damaging the route, the restore has been cancelled in case key data has changed.  Try again once the list has been regenerated.")
            compileDynTrackList()
            Exit Sub
        End If

        Cursor.Current = Cursors.WaitCursor
        swapButton.Enabled = False
        frmCancelButton.Enabled = True
        ' Cleared before the loop so that only a Cancel during this run stops it.
        cancelSwap = False
        routeList.Enabled = False
        progress.Visible = True
        Refresh()
        progress.Minimum = 0
        progress.value = 0

        status.Text = "Restoring dynamic track entries..."
        ' Maximum counts every row, but Value rises only for selected rows, so the bar is filled
        ' at the end instead.
        progress.Maximum = trackListView.Items.Count

        For i = 0 To routes.route(currentRouteIdx).shapesTable.count - 1
            Dim shapeIdx As Integer
            Dim j, selectedEntry, wfIdx, nodeIdx As Object
            Dim pathIdx As Integer
            Dim sectionIdx, secNum As Object
            Dim cont As Boolean
            Dim sPathId As Object
            Dim sectionId As Long

            ' Only converted pieces are restored, as Restore counts them. An Unknown piece has no
            ' world file entry of its own.
            Dim type As String = routes.route(currentRouteIdx).shapesTable.shape(i).type
            If trackListView.Items(i).Selected And (type = "TrackObj" Or type = "Static") Then

                ' This project is keyed off shape file id
                shapeIdx = routes.route(currentRouteIdx).shapesTable.shape(i).shapeId

                ' Locate selectedEntry in tsection.dat.  Structure is sufficient that it
                '  will always be selectedEntry.
                selectedEntry = -1
                For j = 0 To routes.route(currentRouteIdx).tsectionData.paths.count - 1
                    If routes.route(currentRouteIdx).tsectionData.paths.path(j).pathId = shapeIdx Then
                        selectedEntry = j
                        j = routes.route(currentRouteIdx).tsectionData.paths.count
                    End If
                Next j
                If selectedEntry = -1 Then
                    MsgBox("Error finding shape data")
                    Exit For
                End If
                ' Move static track data into DynaTrax-x.s shape.  Note that the restored
                ' static track will have its own shape file, so there will be some overlap
                ' This also ensures that if the DynaTrax-x.s file is ever reinstalled, it will
                ' have the static track data in proper order in ORTS.
                pathIdx = selectedEntry

                dynGenPaths.clear()
                cont = False
                j = 0
                ' Here, the dynGenPaths section pattern has to be rebuilt to resemble a
                ' valid alt path section data pattern. All five slots exist before any is
                ' filled, since a section may be moved on to the next slot.
                For sectionIdx = 0 To 4
                    dynGenPaths.add(&HFFFFFFFFL, 0, 0, 0, (sectionIdx = 1) Or (sectionIdx = 3), Single.MaxValue, Single.MaxValue, Single.MaxValue)
                Next sectionIdx
                For sectionIdx = 0 To 4

                    ' j counts original sections placed, not passes. It advances only when a
                    ' section ID is found, so an ID missing from the sections table is read again
                    ' on the next pass. Only section1 to section5 exist, and for j above 4 the
                    ' variable sectionId keeps its last value.
                    If j = 0 Then sectionId = routes.route(currentRouteIdx).tsectionData.paths.path(selectedEntry).section1
                    If j = 1 Then sectionId = routes.route(currentRouteIdx).tsectionData.paths.path(selectedEntry).section2
                    If j = 2 Then sectionId = routes.route(currentRouteIdx).tsectionData.paths.path(selectedEntry).section3
                    If j = 3 Then sectionId = routes.route(currentRouteIdx).tsectionData.paths.path(selectedEntry).section4
                    If j = 4 Then sectionId = routes.route(currentRouteIdx).tsectionData.paths.path(selectedEntry).section5

                    ' Now add in the original path data after the first section.  This is so that any
                    ' "Snap To Node" operations that occur will put the added path back where it is 
                    ' expected to be.
                    For secNum = 0 To routes.route(currentRouteIdx).tsectionData.sections.count - 1
                        ' The angle is copied as stored, without the negation makeswap applies.
                        If routes.route(currentRouteIdx).tsectionData.sections.section(secNum).sectionId = sectionId Then
                            If (routes.route(currentRouteIdx).tsectionData.sections.section(secNum).isCurve And (sectionIdx <> 1) And (sectionIdx <> 3)) Then
                                ' A curve that lands on an even slot, or a straight on slot 1 or 3
                                ' (next check), moves to the following slot. Changing sectionIdx
                                ' also advances the outer For, so the skipped slot keeps its
                                ' placeholder and the loop makes one pass fewer.
                                sectionIdx += 1

                            End If
                            If (Not routes.route(currentRouteIdx).tsectionData.sections.section(secNum).isCurve And (sectionIdx = 1 Or sectionIdx = 3)) Then
                                sectionIdx += 1

                            End If
                            dynGenPaths.section(sectionIdx).sectionId = sectionId
                            dynGenPaths.section(sectionIdx).radius = routes.route(currentRouteIdx).tsectionData.sections.section(secNum).radius
                            dynGenPaths.section(sectionIdx).length = routes.route(currentRouteIdx).tsectionData.sections.section(secNum).length
                            dynGenPaths.section(sectionIdx).angle = routes.route(currentRouteIdx).tsectionData.sections.section(secNum).angle
                            secNum = routes.route(currentRouteIdx).tsectionData.sections.count
                            j += 1
                        End If
                    Next secNum
                Next sectionIdx

                ' Remove dynatrax shape file and restore static track
                wfIdx = routes.route(currentRouteIdx).shapesTable.shape(i).wfNum
                nodeIdx = routes.route(currentRouteIdx).shapesTable.shape(i).entryNum
                sPathId = routes.route(currentRouteIdx).shapesTable.shape(i).shapeId

                ' Swap the shape file out of the world file
                routes.route(currentRouteIdx).worldFiles.worldFiles(wfIdx).restoreDynamicTrack(nodeIdx, sPathId)
                ' Unlike makeswap, the file is marked changed whether or not restoreDynamicTrack
                ' altered anything, so every touched world file is saved.
                routes.route(currentRouteIdx).worldFiles.worldFiles(wfIdx).hasChanged = True

                Cursor.Current = Cursors.WaitCursor
                System.Windows.Forms.Application.DoEvents()
                progress.Value += 1
                progress.refresh()
                Me.Refresh()

            End If
            If cancelSwap Then  ' Trick to allow loop to exit on cancel
                i = routes.route(currentRouteIdx).shapesTable.count
            End If
        Next i

        frmCancelButton.Enabled = False
        cancelSwap = False

        progress.Value = progress.Maximum
        Refresh()
        ' Save any world files that have been changed to global route
        For i = 0 To routes.route(currentRouteIdx).worldFiles.count - 1
            If routes.route(currentRouteIdx).worldFiles.worldFiles(i).hasChanged Then
                ' Save any edited entries
                routes.route(currentRouteIdx).worldFiles.save(i, "")
            End If
        Next i
        ' Refresh static cache
        routes.route(currentRouteIdx).worldFiles.scanAll()

        ' The index is taken before compileWfList rebuilds the list and put back afterwards. This
        ' relies on the rebuilt list keeping the same order.
        Dim worldFileIndex As Object = worldFileList.SelectedIndex
        compileWfList()
        worldFileList.SelectedIndex = worldFileIndex
        compileDynTrackList()
        sortDynList()

        routeList.Enabled = True

        Cursor.Current = Cursors.Default

    End Sub

    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Settings, package settings and the route cache are written on every close, even when no
        ' swap or restore was run.
        Call settings.save()
        Call dtxProf.packages.saveSettings()
        routes.saveCache()
    End Sub

    Private Sub profileSetList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles profileSetList.SelectedIndexChanged
        Dim pkgIdx As Integer

        ' SelectedIndex is -1 when the list is cleared or nothing is picked. Items.Item(-1) below
        ' would then throw.
        If profileSetList.SelectedIndex = -1 Then
            ' Nothing is selected
            Exit Sub
        End If

        ' Get the index in the package array
        pkgIdx = packageRef.getByText(profileSetList.Items.Item(profileSetList.SelectedIndex))
        selectedPackage = dtxProf.packages.package(pkgIdx).id

        ' Update the list
        updateProfileList()

    End Sub
    Public Sub updateProfileList()
        Dim i As Integer

        Dim pkgIdx, loopend, loopStart, defaultProfile As Integer
        Dim profileName, profileId As Object

        loopStart = 0

        ' Clear and disable profile list
        profileLabel.Text = ""
        profileList.Items.Clear()
        profileRef.clear()
        profileList.Enabled = False

        ' Package idx - get from combobox
        pkgIdx = packageRef.getByText(profileSetList.Items.Item(profileSetList.SelectedIndex))

        ' getByText gives -1 when the name is not in packageRef. The profile list then stays
        ' cleared and disabled.
        If pkgIdx = -1 Then Exit Sub

        ' Only run if a good package index
        defaultProfile = -1
        packageLabel.Text = dtxProf.packages.package(pkgIdx).filename
        loopend = dtxProf.packages.package(pkgIdx).profiles.count - 1
        For i = loopStart To loopend
            If dtxProf.packages.package(pkgIdx).profiles.profile(i).hidden = False Then
                profileName = dtxProf.packages.package(pkgIdx).profiles.profile(i).name
                profileId = dtxProf.packages.package(pkgIdx).profiles.profile(i).id
                profileList.Items.Add(profileName)
                ' profileRef maps the shown name to i, the index in the package's full profile
                ' array. Hidden profiles skipped here therefore do not shift the lookup in
                ' profileList_SelectedIndexChanged.
                profileRef.add(profileName, i)
                ' The default is stored as the package id and profile id joined by a dot. For
                ' example, package "std" with profile "rail" gives "std.rail".
                If (dtxProf.packages.package(pkgIdx).id & "." & profileId = settings.defaultProfile) Then defaultProfile = i
            End If
        Next i
        If profileList.Items.Count > 0 Then
            ' No profile matched the saved default, so the first listed one is selected.
            If defaultProfile = -1 Then defaultProfile = 0   ' No default set
            ' Setting SelectedIndex from the cleared -1 raises profileList_SelectedIndexChanged,
            ' which sets selectedProfile.
            profileList.SelectedIndex = defaultProfile
            profileList.Enabled = True
        Else
            ' Zero profiles, disable the control and the default menu item
            profileList.Enabled = False
            menuSetProfileAsDefault.Enabled = False
        End If

    End Sub

    Private Sub profileList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles profileList.SelectedIndexChanged
        Dim pkgIdx, idx As Integer

        ' Package idx
        pkgIdx = packageRef.getByText(profileSetList.Items.Item(profileSetList.SelectedIndex))

        ' Get the index in the profile array
        idx = profileRef.getByText(profileList.Items.Item(profileList.SelectedIndex))

        ' Update the global variables
        selectedProfile = dtxProf.packages.package(pkgIdx).id & "." & dtxProf.packages.package(pkgIdx).profiles.profile(idx).id
        ' Ticked only when the chosen profile equals the saved default string exactly.
        menuSetProfileAsDefault.Checked = (selectedProfile = settings.defaultProfile)
        profileLabel.Text = selectedProfile

        ' Enable filters if appropriate
        If menuFilterByProfile.Checked Then
            compileDynTrackList()
            sortDynList()
        End If

        ' Enable/disable menu options accordingly
        If dtxProf.packages.package(pkgIdx).profiles.profile(idx).isComplete Then
            menuSampleStraight.Enabled = True
            menuSampleCurve.Enabled = True
            menuSetProfileAsDefault.Enabled = True
        Else
            menuSampleStraight.Enabled = False
            menuSampleCurve.Enabled = False
            menuSetProfileAsDefault.Enabled = False
        End If

        ' Run texture check on profile
        Call texCheck()

    End Sub

    Public Sub texCheck()
        instTex.Refresh()
    End Sub

    Private Sub rebuildButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rebuildButton.Click
        rebuild()
    End Sub

End Class
