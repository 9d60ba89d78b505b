''' <summary>
''' Picking a route, working its dynamic-track list, the data viewer.
''' </summary>
<Collection("program")>
Public Class RouteTests
    ''' <summary>
    ''' Each test gets a fresh program folder and installation copy from Stage.Prepare, starts the
    ''' program and selects the route by its display name. DoEvents lets the messages queued by that
    ''' selection run before the test reads the lists.
    ''' </summary>
    Private Function Pick() As Form1
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        f.routeList.SelectedIndex = f.routeList.Items.IndexOf("Dyntrack Test Route")
        Application.DoEvents()
        Return f
    End Function

    <Fact>
    Public Sub PickRouteListsDynamicTrack()
        Dim f As Form1 = Pick()
        ' Picking the route is expected to fill the track list with six rows, the first with
        ' "Dyntrack" in column 4, and the world-file list with three entries.
        Assert.Equal(6, f.trackListView.Items.Count)
        Assert.Equal("Dyntrack", f.trackListView.Items(0).SubItems(4).Text)
        Assert.Equal(3, f.worldFileList.Items.Count)
        f.Close()
    End Sub

    ''' <summary>
    ''' Returns the text of sub-item c of every row, top to bottom, so a test can compare one column
    ''' across the whole list.
    ''' </summary>
    Private Function Column(ByVal f As Form1, ByVal c As Integer) As String()
        Return f.trackListView.Items.Cast(Of ListViewItem).Select(Function(r) r.SubItems(c).Text).ToArray
    End Function

    <Fact>
    Public Sub PickWorldFileShowsOnlyItsRowsAndActsOnThem()
        Dim f As Form1 = Pick()
        f.worldFileList.SelectedIndex = 2
        ' The world-file name is the first space-separated word of the selected entry, minus its
        ' first character, cut to 14 characters, which is the form that column 2 of the track list
        ' is expected to hold.
        Dim wf As String = Mid(Split(f.worldFileList.Text, " ")(0), 2, 14)
        Assert.Equal(3, f.trackListView.Items.Count)
        Assert.All(Column(f, 2), Sub(w) Assert.Equal(wf, w))
        Dim r As Integer = f.trackListView.Items.Count - 1
        ' The last row's text must equal the shapeId at the same index in the current route's
        ' shapes table.
        Assert.Equal(f.trackListView.Items(r).Text, CStr(common.routes.route(common.currentRouteIdx).shapesTable.shape(r).shapeId))
        f.Close()
    End Sub

    <Fact>
    Public Sub SortSelectAndRefresh()
        Dim f As Form1 = Pick()
        f.menuSortByWf.PerformClick()
        Dim w As String() = Column(f, 2)
        ' After sorting by world file, column 2 must already be in ordinal order, so sorting it
        ' again changes nothing.
        Assert.Equal(w.OrderBy(Function(x) x, StringComparer.Ordinal).ToArray, w)
        f.menuSelectDyn.PerformClick()
        ' Selecting the dynamic track is expected to select all six rows and enable the swap
        ' button, and selecting conventional track to leave none selected.
        Assert.Equal(6, f.trackListView.SelectedItems.Count)
        Assert.True(f.swapButton.Enabled)
        f.menuSelectConv.PerformClick()
        Assert.Equal(0, f.trackListView.SelectedItems.Count)
        f.menuRefresh.PerformClick()
        Assert.Equal(6, f.trackListView.Items.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub DataViewerShowsEntriesAndClosingUnticks()
        Dim f As Form1 = Pick()
        f.menuSelectAll.PerformClick()
        f.menuShowWfData.PerformClick()
        Assert.True(f.menuShowWfData.Checked)
        ' Single fails unless exactly one data viewer is open.
        Dim v As dataviewer = Application.OpenForms.OfType(Of dataviewer).Single
        Assert.Contains("Dyntrack", v.dataText.Text)
        v.Close()
        ' Closing the viewer must untick both the menu item and its context-menu twin.
        Assert.False(f.menuShowWfData.Checked)
        Assert.False(f.contxtMenuShowWfData.Checked)
        f.Close()
    End Sub

    <Fact>
    Public Sub RouteCacheIsReadAtNextStart()
        Dim f As Form1 = Pick()
        ' Closing after the pick is expected to write the route cache that the next Start reads.
        f.Close()
        f = Stage.Start()
        Dim i As Integer = Array.FindIndex(common.routes.route, Function(r) r.ID = "DTXTEST")
        Assert.Equal(2, common.routes.route(i).worldFiles.count)
        f.routeList.SelectedIndex = f.routeList.Items.IndexOf("Dyntrack Test Route")
        ' With the cache fresh, loadTdb is expected to return False and still list six rows. A
        ' changed write time on a world file makes it return True.
        Assert.False(f.loadTdb())
        Assert.Equal(6, f.trackListView.Items.Count)
        File.SetLastWriteTime(common.routepath & "world/w-005000+014000.w", New Date(2001, 1, 1))
        Assert.True(f.loadTdb())
        f.Close()
    End Sub
End Class
