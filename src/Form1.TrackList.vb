' Builds and shows the track-section list for the current route, matching each track database
' section to its world-file entry and, for converted sections, to a DynaTrax shape on disk.
' compileDynTrackList fills the route's shapesTable, sortDynList reorders that table in place and
' then calls updateDynList, which redraws trackListView from it. updateSelected and updateDV read
' the selected rows back by position, so row i of the list view has to stand for
' shapesTable.shape(i). Every method works on common.routes.route(common.currentRouteIdx), so that
' index must be set and the route loaded before any call.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Rebuilds shapesTable from scratch, with one candidate row per tdbData section. The world
    ''' file list selection and the profile filter menu decide which sections are kept. The list
    ''' view is disabled while this runs, and the sort and select menus are switched on only when at
    ''' least one row results.
    ''' </summary>
    Public Sub compileDynTrackList()
        Cursor.Current = Cursors.WaitCursor
        trackListView.Enabled = False
        ' Clearing first makes each call a full rebuild, so repeated calls never pile up duplicate
        ' rows.
        common.routes.route(common.currentRouteIdx).shapesTable.clear()
        Dim counter
        Dim addEntry As Boolean
        For counter = 0 To common.routes.route(common.currentRouteIdx).tdbData.count - 1
            Dim shapeId As Integer = common.routes.route(common.currentRouteIdx).tdbData.sectionList(counter).vecShapeId
            Dim vecTileX As Long = common.routes.route(common.currentRouteIdx).tdbData.sectionList(counter).vecTileX
            Dim vecTileY As Long = common.routes.route(common.currentRouteIdx).tdbData.sectionList(counter).vecTileY
            Dim vecX As Single = common.routes.route(common.currentRouteIdx).tdbData.sectionList(counter).vecX
            Dim vecZ As Single = common.routes.route(common.currentRouteIdx).tdbData.sectionList(counter).vecZ
            Dim vecUid As Object = common.routes.route(common.currentRouteIdx).tdbData.sectionList(counter).vecUid
            Dim tileX As String = Format(vecTileX, _
              "+000000;-000000")
            Dim tileY As String = Format(vecTileY, _
              "+000000;-000000")
            Dim wfile As Integer = common.routes.route(common.currentRouteIdx).tdbData.sectionList(counter).wfNum
            Dim wfFormat As String = common.routes.route(common.currentRouteIdx).worldFiles.worldFiles(wfile).format
            Dim shortfile As String = _
              common.routes.route(common.currentRouteIdx).worldFiles.worldFiles(wfile).shortfile
            Dim selectedWFIndex = worldFileList.SelectedIndex
            ' addEntry is reset for every section so that a match from the previous section never
            ' carries over.
            addEntry = False
            ' Rows are gathered when the world file list has no selection (-1), its first item
            ' selected, or this section's world file selected.
            If selectedWFIndex <= 0 OrElse Split(worldFileList.Items(selectedWFIndex), " ")(0) = shortfile Then addEntry = True
            ' Only world-file entries of type Static, TrackObj or Dyntrack are matched against the
            ' section's UID. The first match wins.
            If addEntry = True Then
                'Search it in the world file
                Dim hit As Boolean = False
                Dim countEntries
                Dim entryNum As Integer = 0
                Dim type As String = ""
                Dim profile As String = ""

                For countEntries = 0 To common.routes.route(common.currentRouteIdx). _
                  worldFiles.worldFiles(wfile).count - 1
                    type = common.routes.route(common.currentRouteIdx). _
                      worldFiles.worldFiles(wfile).index(countEntries).type
                    If (type = "Static" Or type = "TrackObj" Or _
                            type = "Dyntrack") Then
                        Dim currentUid As Object = common.routes. _
                          route(common.currentRouteIdx).worldFiles. _
                          worldFiles(wfile).getUiD(countEntries)
                        If currentUid = vecUid Then
                            hit = True
                            entryNum = countEntries
                            ' Pushing the loop counter to count makes Next leave the loop right
                            ' after the first match, so entryNum keeps that entry's index.
                            countEntries = common.routes.route(common.currentRouteIdx). _
                              worldFiles.worldFiles(wfile).count
                        End If
                    End If
                Next
                ' The values -1 and "-1" mean that no shape file was found. updateDynList shows an
                ' empty size when filesize is -1.
                Dim filesize As Object = -1
                Dim filename As String = "-1"
                ' With no matching entry, type stays whatever the last scanned entry held, so it
                ' is forced to "Unknown" here. updateDynList then draws such rows in red.
                If hit = False Then type = "Unknown"
                ' Only TrackObj and Static sections look for a generated shape, and the .s file is
                ' tried first. A Dyntrack or Unknown section keeps filename "-1" and an empty
                ' profile.
                If type = "TrackObj" Or type = "Static" Then 'Convertible
                    Dim s As String = common.routepath & "\shapes\DynaTrax-" & _
                      common.routes.route(common.currentRouteIdx). _
                      tdbData.sectionList(counter).vecShapeId & ".s"
                    If System.IO.File.Exists(s) Then
                        Dim fi As FileInfo = New FileInfo(s)
                        filesize = fi.Length
                        profile = common.getShapeFormat(s)
                        filename = LCase(common.readShape(s))
                    End If
                    Dim typeDSD As String = ""
                    ' The .dsd file is read only when no .s file gave a profile name. The last
                    ' line beginning with "profile" wins.
                    If filename = "-1" Then
                        Dim z As String = common.routepath & "\shapes\DynaTrax-" & _
                          common.routes.route(common.currentRouteIdx).tdbData. _
                          sectionList(counter).vecShapeId & ".dsd"
                        If System.IO.File.Exists(z) Then
                            Dim dsdf As StreamReader = File.OpenText(z)
                            While dsdf.Peek <> -1
                                Dim linedata As String = LCase(Trim$(dsdf.ReadLine))
                                If (linedata.StartsWith("profile")) Then
                                    Dim closeBracket() As Char = {")"c}
                                    ' Mid is 1-based, so IndexOf("(") + 2 starts just after the
                                    ' bracket. For "profile ( abc )", Mid gives " abc )", trimming
                                    ' ")" leaves " abc ", and Trim() gives "abc".
                                    filename = LCase((Mid(linedata, _
                                                          linedata.IndexOf("(") + 2)).Trim(closeBracket).Trim())
                                    typeDSD = "*"
                                End If
                            End While
                            dsdf.Close()
                        End If
                    End If
                End If

                ' With the profile filter checked, a row is kept only when its profile name
                ' matches common.selectedProfile, ignoring case. Rows whose filename stayed "-1"
                ' therefore drop out unless the selected profile is also "-1".
                If Not (menuFilterByProfile.Checked And UCase(filename) <> _
                  UCase(common.selectedProfile)) Then
                    ' The section count comes from the tsection path named by the section's tsRef.
                    ' CByte throws if that count is over 255.
                    common.routes.route(common.currentRouteIdx).shapesTable.add(type, profile, -1, wfile, _
                        entryNum, CInt(common.routes.route(common.currentRouteIdx).tdbData. _
                        sectionList(counter).vecShapeId), CInt(common.routes.route(common.currentRouteIdx). _
                        tdbData.sectionList(counter).vecUid), shortfile, counter, CInt(common.routes.route(common.currentRouteIdx).tdbData. _
                        sectionList(counter).vecTileX), CInt(common.routes.route(common.currentRouteIdx). _
                        tdbData.sectionList(counter).vecTileY), filename, CByte(common.routes.route(common.currentRouteIdx). _
                        tsectionData.paths.path(CInt(common.routes.route(common.currentRouteIdx). _
                        tdbData.sectionList(counter).tsRef)).sections), CLng(filesize))
                End If

            End If 'If addEntry
        Next

        ' The menus are only switched on here and never switched off, so an empty result leaves
        ' them as they were.
        If (common.routes.route(common.currentRouteIdx).shapesTable.count > 0) Then
            menuSortByWf.Enabled = True
            menuFilterByProfile.Enabled = True
            menuSortByProf.Enabled = True
            menuSortByType.Enabled = True
            menuSelectAll.Enabled = True
            menuSelectDyn.Enabled = True
            menuSelectConv.Enabled = True
        End If
        trackListView.Enabled = True
        menuRefresh.Enabled = True
        Cursor.Current = Cursors.Default
    End Sub
    ''' <summary>
    ''' Reorders shapesTable in place by the key chosen in the sort menus and then redraws the list.
    ''' When no sort menu is checked, sortby stays empty and no swap happens, but the table is still
    ''' redrawn.
    ''' </summary>
    Public Sub sortDynList()
        status.Text = "Sorting shapes..."
        progress.Minimum = 0
        progress.Value = 0
        ' The maximum set here is replaced by count further down, so the bar advances once per
        ' outer step.
        progress.Maximum = 2 * common.routes.route(common.currentRouteIdx).shapesTable.count
        progress.Visible = True
        status.Refresh()
        progress.Refresh()
        Cursor.Current = Cursors.WaitCursor
        'I'll try the oldest bubblesort algorithm :)
        Dim i As Integer
        Dim j As Integer
        progress.Minimum = 0
        progress.Minimum = 0

        Dim sortby = ""
        i = 0
        sortby = ""
        If menuSortByProf.Checked = True Then sortby = "P"
        If menuSortByWf.Checked = True Then sortby = "W"
        ' The checks run in order, so if several menus are checked, Type wins over World file and
        ' World file wins over Profile.
        If menuSortByType.Checked = True Then sortby = "T"
        progress.Maximum = common.routes.route(common.currentRouteIdx).shapesTable.count
        For i = 0 To common.routes.route(common.currentRouteIdx).shapesTable.count - 1
            progress.Value = i
            progress.Refresh()
            For j = 0 To common.routes.route(common.currentRouteIdx).shapesTable.count - 1
                Dim swap As Boolean = False
                ' The shape ID is zero-padded to nine digits so that it sorts as text after the
                ' main key. For example, key "w+000005-000012.w" with ID 42 becomes
                ' "w+000005-000012.w000000042", and equal world files are then ordered by ID.
                Dim sj As String = Format(common.routes.route(common.currentRouteIdx). _
                                          shapesTable.shape(i).shapeId, "000000000")
                Dim sjp1 As String = Format(common.routes.route(common.currentRouteIdx). _
                                            shapesTable.shape(j).shapeId, "000000000")
                Dim sjs As common.shapeData
                Select Case sortby
                    Case "W"
                        If (common.routes.route(common.currentRouteIdx).shapesTable.shape(i). _
                            wfile & sj) < _
                          (common.routes.route(common.currentRouteIdx).shapesTable.shape(j). _
                            wfile & sjp1) Then swap = True
                    Case "T"
                        If (common.routes.route(common.currentRouteIdx).shapesTable.shape(i). _
                             type & sj) < (common.routes.route(common.currentRouteIdx).shapesTable.shape(j). _
                             type & sjp1 _
                            ) Then swap = True
                    Case "P"
                        If (common.routes.route(common.currentRouteIdx).shapesTable.shape(i). _
                             profile & sj) < _
                          (common.routes.route(common.currentRouteIdx).shapesTable.shape(j). _
                              profile & sjp1 _
                            ) Then swap = True

                End Select

                ' A swap happens when the key at i is less than the key at j. The inner scan then
                ' restarts, and since Next increments j, the scan resumes at index 1.
                If swap = True Then
                    sjs = common.routes.route(common.currentRouteIdx).shapesTable.shape(i)
                    common.routes.route(common.currentRouteIdx).shapesTable.shape(i) = _
                      common.routes.route(common.currentRouteIdx).shapesTable.shape(j)
                    common.routes.route(common.currentRouteIdx).shapesTable.shape(j) = _
                      sjs
                    j = 0 ' Start over

                End If

            Next
        Next
        ' The list view is redrawn from the reordered table, so its rows follow the new order.
        updateDynList()
    End Sub
    ''' <summary>
    ''' Clears and refills trackListView from shapesTable. It leaves the action buttons and the
    ''' world-data menu disabled with their plain captions until updateSelected runs on a new
    ''' selection.
    ''' </summary>
    Public Sub updateDynList()
        Dim entry As ListViewItem
        trackListView.Enabled = False
        trackListView.Items.Clear()

        swapButton.Text = "Convert"
        unswapButton.Text = "Restore"
        rebuildButton.Text = "Rebuild"
        menuShowWfData.Enabled = False
        swapButton.Enabled = False
        unswapButton.Enabled = False
        rebuildButton.Enabled = False
        progress.Minimum = 0
        progress.Value = 0
        Dim wfile As String
        Dim i As Integer
        For i = 0 To common.routes.route(common.currentRouteIdx).shapesTable.count - 1
            ' This drops the first character and keeps the next 14, e.g. "w+000005-000012.w" gives
            ' "+000005-000012". It is compared with the first space-separated word of the selected
            ' list item, taken the same way.
            wfile = Mid(common.routes.route(common.currentRouteIdx).shapesTable.shape(i).wfile, 2, 14)
            ' A selected index of 0 or less means no selection or the first item, and every row is
            ' shown. Otherwise only rows from the chosen world file are added, which breaks the
            ' one-to-one match between rows and table entries.
            If (worldFileList.SelectedIndex <= 0) OrElse (Mid(Split(worldFileList.Items(worldFileList.SelectedIndex), " ")(0), 2, 14) = wfile) Then
                Dim shapeFilename As String
                Dim shapeSize As String
                Dim type As String

                shapeFilename = "dynatrax-" & CInt(common.routes.route(common.currentRouteIdx).shapesTable.shape(i).shapeId) & ".s"
                shapeSize = ""
                If (common.routes.route(common.currentRouteIdx).shapesTable.shape(i).filesize <> -1) Then
                    ' The size is shown in whole kilobytes. Math.Round rounds halves to even, so
                    ' 1536 bytes (1.5) shows as 2 KB and 2560 bytes (2.5) shows as 2 KB.
                    shapeSize = Math.Round(common.routes.route(common.currentRouteIdx).shapesTable.shape(i).filesize / 1024) & " KB"
                End If

                type = common.routes.route(common.currentRouteIdx).shapesTable.shape(i).profile
                ' A profile of "-1" is shown as "Unknown" in the profile column.
                If type = "-1" Then type = "Unknown"
                entry = New ListViewItem
                Dim fcolor As Color = Color.Black
                If (common.routes.route(common.currentRouteIdx).shapesTable.shape(i).type = "Unknown") Then fcolor = Color.Red
                entry.ForeColor = fcolor
                entry.Text = CInt(common.routes.route(common.currentRouteIdx).shapesTable.shape(i).shapeId)
                entry.SubItems.Add(CInt(common.routes.route(common.currentRouteIdx).shapesTable.shape(i).sections))
                entry.SubItems.Add(wfile)
                entry.SubItems.Add(CInt(common.routes.route(common.currentRouteIdx).shapesTable.shape(i).uid))
                entry.SubItems.Add(common.routes.route(common.currentRouteIdx).shapesTable.shape(i).type)
                ' Dyntrack and Unknown rows have no generated shape, so their four shape columns
                ' get empty strings. This keeps every row at the same number of subitems.
                If common.routes.route(common.currentRouteIdx).shapesTable.shape(i).type <> "Dyntrack" And common.routes.route(common.currentRouteIdx).shapesTable.shape(i).type <> "Unknown" Then
                    entry.SubItems.Add(shapeFilename)
                    entry.SubItems.Add(type)
                    entry.SubItems.Add(common.routes.route(common.currentRouteIdx).shapesTable.shape(i).shapeFormat)
                    entry.SubItems.Add(shapeSize)
                Else
                    entry.SubItems.Add("")
                    entry.SubItems.Add("")
                    entry.SubItems.Add("")
                    entry.SubItems.Add("")
                End If
                trackListView.Items.Add(entry)
            End If
        Next
        progress.Value = 0
        progress.Visible = False
        trackListView.Columns(1).TextAlign = HorizontalAlignment.Center
        trackListView.Enabled = True
        status.Text = ""
        progress.Refresh()
        status.Refresh()
    End Sub
    ''' <summary>
    ''' Counts the selected rows by type to set the captions and enabled state of the Convert,
    ''' Restore and Rebuild buttons and their context-menu twins. When the data view is open, it
    ''' also rewrites that view with the world-file text of each selected row.
    ''' </summary>
    Public Sub updateSelected()
        Dim numConvert As Integer = 0
        Dim numRestore As Integer = 0
        ' The data view text is cleared first so that only the current selection is shown.
        If dvOpen = True Then dataview.dataText.Text = ""
        Dim i = 0
        swapButton.Text = "Convert"
        unswapButton.Text = "Restore"
        rebuildButton.Text = "Rebuild"
        For i = 0 To trackListView.Items.Count - 1
            If trackListView.Items(i).Selected Then
                ' Row i is read as shapesTable.shape(i). This holds only when the list shows every
                ' table row in table order.
                Dim shapeId As Integer = common.routes.route(common.currentRouteIdx).shapesTable.shape(i).shapeId
                Dim wfile As String = LCase(common.routes.route(common.currentRouteIdx).shapesTable.shape(i).wfile)
                Dim wfNum As Integer = common.routes.route(common.currentRouteIdx).shapesTable.shape(i).wfNum
                Dim entryNumOrig As Integer = common.routes.route(common.currentRouteIdx).shapesTable.shape(i).entryNum
                Dim type As String = common.routes.route(common.currentRouteIdx).shapesTable.shape(i).type
                If dvOpen = True Then
                    dataview.dataText.Text &= wfile & vbCrLf
                    dataview.dataText.Text &= common.routes.route(common.currentRouteIdx).worldFiles.worldFiles(wfNum).toAscii(entryNumOrig)
                    dataview.dataText.Text &= vbCrLf
                End If
                ' TrackObj and Static rows count as already converted and feed Restore and
                ' Rebuild. Dyntrack rows feed Convert, and other types feed neither.
                If (type = "TrackObj") Or (type = "Static") Then
                    numRestore = numRestore + 1
                End If
                If type = "Dyntrack" Then
                    numConvert = numConvert + 1
                End If
            End If

        Next
        ' The world-data menu items are enabled when at least one selected row is Dyntrack,
        ' TrackObj or Static. Unknown rows alone leave them disabled.
        If (numRestore > 0 Or numConvert > 0) Then
            menuShowWfData.Enabled = True
            contxtMenuShowWfData.Enabled = True
        Else
            menuShowWfData.Enabled = False
            contxtMenuShowWfData.Enabled = False
        End If
        swapButton.Enabled = (numConvert > 0)
        If numConvert > 0 Then
            swapButton.Text = "Convert (" & numConvert & ")"
            contxtMenuConvert.Text = "Convert (" & numConvert & ")"
            contxtMenuConvert.Enabled = True
        Else
            swapButton.Text = "Convert"
            contxtMenuConvert.Text = "Convert"
            contxtMenuConvert.Enabled = False
        End If
        ' Restore and Rebuild share the same count, so both are enabled together, for the same
        ' TrackObj and Static rows.
        If (numRestore > 0) Then
            unswapButton.Text = "Restore (" & numRestore & ")"
            contxtMenuRestore.Text = "Restore (" & numRestore & ")"
            contxtMenuRestore.Enabled = True
            rebuildButton.Text = "Rebuild (" & numRestore & ")"
            contxtMenuRebuild.Text = "Rebuild (" & numRestore & ")"
            contxtMenuRebuild.Enabled = True
            unswapButton.Enabled = True
            rebuildButton.Enabled = True
        Else

            unswapButton.Text = "Restore"
            contxtMenuRestore.Text = "Restore"
            contxtMenuRestore.Enabled = False
            contxtMenuRebuild.Enabled = False
            rebuildButton.Text = "Rebuild"
            contxtMenuRebuild.Text = "Rebuild"
            contxtMenuRebuild.Enabled = False
            unswapButton.Enabled = False
            rebuildButton.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' Writes the file name and world-file entry text of each selected row into the data view.
    ''' Unlike updateSelected, it does not check dvOpen, so the dataview form must exist before this
    ''' is called.
    ''' </summary>
    Public Sub updateDV()
        dataview.dataText.Clear()
        Dim i = 0

        For i = 0 To trackListView.Items.Count - 1
            If trackListView.Items(i).Selected Then
                Dim wfile As String = LCase(common.routes.route(common.currentRouteIdx).shapesTable.shape(i).wfile)
                Dim wfNum As Integer = common.routes.route(common.currentRouteIdx).shapesTable.shape(i).wfNum
                Dim entryNumOrig As Integer = common.routes.route(common.currentRouteIdx).shapesTable.shape(i).entryNum
                dataview.dataText.Text &= wfile & vbCrLf
                dataview.dataText.Text &= common.routes.route(common.currentRouteIdx).worldFiles.worldFiles(wfNum).toAscii(entryNumOrig)
                dataview.dataText.Text &= vbCrLf
            End If
        Next
        ' Putting the caret at the start with an empty selection leaves the text scrolled to the
        ' top after the refill.
        dataview.dataText.SelectionStart = 0
        dataview.dataText.SelectionLength = 0
        dataview.Refresh()
    End Sub
    ''' <summary>
    ''' The Convert button only forwards to makeswap. That button is enabled only when
    ''' updateSelected counted at least one selected Dyntrack row.
    ''' </summary>
    Private Sub swapButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles swapButton.Click
        makeswap()

    End Sub
End Class
