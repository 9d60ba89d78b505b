''' <summary>
''' Convert, Restore, Rebuild, the sample shapes and the save formats of the Settings menu,
''' on the stand-in route with the shipped profile dtx.std.
''' </summary>
<Collection("program")>
Public Class ConvertTests
    ''' <summary>
    ''' The profile set and route are chosen by their display text. DoEvents lets the selection
    ''' handlers fill the world file and track lists before a test reads them. With prepare False
    ''' the files left by an earlier start are reused, which is how persistence is checked.
    ''' </summary>
    Private Function Ready(Optional ByVal prepare As Boolean = True) As Form1
        If prepare Then Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        f.profileSetList.SelectedIndex = f.profileSetList.Items.IndexOf("DynaTrax Standard")
        f.routeList.SelectedIndex = f.routeList.Items.IndexOf("Dyntrack Test Route")
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' Every row is visited, so rows not named in ids are deselected as well as the named ones
    ''' being selected.
    ''' </summary>
    Private Sub Choose(ByVal f As Form1, ByVal ParamArray ids() As String)
        For Each r As ListViewItem In f.trackListView.Items
            r.Selected = ids.Contains(r.Text)
        Next
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Column 2 holds the world file tile suffix used to build "world/w&lt;suffix&gt;.w". Column 4
    ''' holds the piece kind, and columns 5 to 7 hold the shape, profile and save format.
    ''' </summary>
    Private Function Row(ByVal f As Form1, ByVal id As String) As String()
        Dim r As ListViewItem = f.trackListView.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = id)
        Return r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(c) c.Text).ToArray
    End Function

    Private Function Shape(ByVal id As String) As String
        Return common.routepath & "shapes/DynaTrax-" & id & ".s"
    End Function

    ''' <summary>
    ''' The first click opens the data viewer for the selected piece. The second click is relied on
    ''' to close it, since the next call expects a single viewer open again.
    ''' </summary>
    Private Function Entry(ByVal f As Form1, ByVal id As String) As String
        Choose(f, id)
        f.menuShowWfData.PerformClick()
        Dim text As String = Application.OpenForms.OfType(Of dataviewer).Single.dataText.Text
        f.menuShowWfData.PerformClick()
        Return text
    End Function

    <Fact>
    Public Sub ConvertWritesShapesAndTrackObjects()
        Dim f As Form1 = Ready()
        Choose(f, "40005", "40006")
        ' Converting writes both the .s shape and its .sd file. Each converted row shows TrackObj
        ' with its lower-case shape name, the profile and the CB format. The unselected 40007
        ' stays Dyntrack, and the world file gets a .dtbak copy.
        f.swapButton.PerformClick()
        For Each id As String In {"40005", "40006"}
            Assert.True(File.Exists(Shape(id) & "d"))
            Assert.Equal("dtx.std", common.readShape(Shape(id)))
            Assert.Equal({"TrackObj", "dynatrax-" & id & ".s", "dtx.std", "CB"}, Row(f, id).Skip(4).Take(4).ToArray)
        Next
        Assert.Equal("Dyntrack", Row(f, "40007")(4))
        Assert.True(File.Exists(common.routepath & "world/w-005000+014000.w.dtbak"))
        ' With converted pieces in the selection, only the dynamic ones are converted.
        Dim built As Date = File.GetLastWriteTime(Shape("40005"))
        ' Convert now runs over every row, but 40005's write time stays unchanged, which shows
        ' that pieces already converted are skipped.
        f.menuSelectAll.PerformClick()
        f.swapButton.PerformClick()
        Assert.All(f.trackListView.Items.Cast(Of ListViewItem), Sub(r) Assert.Equal("TrackObj", r.SubItems(4).Text))
        Assert.Equal(built, File.GetLastWriteTime(Shape("40005")))
        f.Close()
    End Sub

    <Fact>
    Public Sub StaticEntryOfAConvertedPieceCountsAsConverted()
        Dim f As Form1 = Ready()
        Choose(f, "40005")
        f.swapButton.PerformClick()
        Dim w As String = common.routepath & "world/w" & Row(f, "40005")(2) & ".w"
        ' The track object becomes a static object of the same shape and UiD.
        Dim t As String = vbCrLf & vbTab & vbTab
        ' The edit removes the track-only lines so the entry reads as a Static object with the
        ' same shape and UiD. The file is written back as UTF-16 (Text.Encoding.Unicode), with its
        ' write time set to a fixed past date before Refresh.
        File.WriteAllText(w, File.ReadAllText(w).Replace("TrackObj (", "Static (").Replace(t & "SectionIdx ( 40005 )" & t & "Elevation ( 0 )" & t & "CollideFlags ( 39 )", ""), Text.Encoding.Unicode)
        File.SetLastWriteTime(w, New Date(2001, 1, 1))
        f.menuRefresh.PerformClick()
        Assert.Equal("Static", Row(f, "40005")(4))
        ' Select Converted also picks the static entry, which enables Restore and gives Rebuild a
        ' count of one.
        f.menuSelectConv.PerformClick()
        Assert.Equal(1, f.trackListView.SelectedItems.Count)
        Assert.True(f.unswapButton.Enabled)
        Assert.Equal("Rebuild (1)", f.rebuildButton.Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub ConvertInOneWorldFileKeepsItPicked()
        Dim f As Form1 = Ready()
        ' The third world file narrows the list to its own rows. After Convert the same file must
        ' stay picked and the row count unchanged.
        f.worldFileList.SelectedIndex = 2
        Dim rows As Integer = f.trackListView.Items.Count
        Choose(f, f.trackListView.Items(0).Text)
        f.swapButton.PerformClick()
        Assert.Equal(2, f.worldFileList.SelectedIndex)
        Assert.Equal(rows, f.trackListView.Items.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub PieceWithoutShapeDataStopsTheRunWithTheFormFreedAndWorkSaved()
        Dim f As Form1 = Ready()
        Choose(f, "40008")
        f.swapButton.PerformClick()
        ' Each run acts on the first piece, then meets the second, whose path is gone.
        For Each run As Tuple(Of Button, String, String) In {Tuple.Create(f.swapButton, "40006", "40007"), Tuple.Create(f.rebuildButton, "40008", "40006"), Tuple.Create(f.unswapButton, "40008", "40006")}
            ' paths is a structure copy, but its path array is shared, so renaming an element's
            ' pathId to 1 breaks the lookup in the route's own data. On run 3, 40006 was already
            ' renamed in run 2, so FindIndex gives -1 and nothing changes.
            Dim paths As common.pathsStructure = common.routes.route(common.currentRouteIdx).tsectionData.paths
            Dim k As Integer = Array.FindIndex(paths.path, Function(p) p.pathId = CInt(run.Item3))
            If k <> -1 Then paths.path(k).pathId = 1
            Dim w As String = common.routepath & "world/w" & Row(f, run.Item2)(2) & ".w"
            Dim before As Byte() = File.ReadAllBytes(w)
            Choose(f, run.Item2, run.Item3)
            ' The error must arrive as exactly one dialog, after which the lists are enabled again
            ' and the progress bar is hidden.
            Assert.Contains("Error finding shape data", Stage.Dialogs(Sub() run.Item1.PerformClick(), DialogResult.OK).Single)
            Assert.True(f.routeList.Enabled)
            Assert.True(f.trackListView.Enabled)
            Assert.False(f.progress.Visible)
            ' Convert and Restore have already rewritten the first piece's world file before the
            ' error, so its bytes differ; Rebuild leaves world files alone.
            If run.Item1 IsNot f.rebuildButton Then Assert.NotEqual(before, File.ReadAllBytes(w))
        Next
        Assert.Equal({"TrackObj", "Dyntrack"}, {Row(f, "40006")(4), Row(f, "40008")(4)})
        f.Close()
    End Sub

    <Fact>
    Public Sub CancelStopsAfterThePieceInHand()
        Dim f As Form1 = Ready()
        Choose(f, "40005", "40006")
        ' With the flag set before the run, the first piece is still finished, the run then stops,
        ' and the flag is reset to False.
        common.cancelSwap = True
        f.swapButton.PerformClick()
        Assert.False(common.cancelSwap)
        Assert.Equal("TrackObj", Row(f, "40005")(4))
        Assert.Equal("Dyntrack", Row(f, "40006")(4))
        f.Close()
    End Sub

    <Fact>
    Public Sub RestoreGivesBackTheDynamicTrackEntries()
        Dim f As Form1 = Ready()
        ' The data viewer text of both pieces before conversion must match exactly after Convert,
        ' Restore and a Refresh.
        Dim before As String() = {Entry(f, "40006"), Entry(f, "40007")}
        Choose(f, "40006", "40007")
        f.swapButton.PerformClick()
        Choose(f, "40006", "40007")
        f.unswapButton.PerformClick()
        f.menuRefresh.PerformClick()
        Assert.Equal("Dyntrack", Row(f, "40006")(4))
        Assert.Equal(before, {Entry(f, "40006"), Entry(f, "40007")})
        f.Close()
    End Sub

    <Fact>
    Public Sub RestoreLeavesPiecesThatAreNotConverted()
        Dim f As Form1 = Ready()
        Choose(f, "40005", "40007")
        f.swapButton.PerformClick()
        ' 40006's world file entry gets another UiD, so the piece is listed as Unknown.
        Dim w As String = common.routepath & "world/w" & Row(f, "40006")(2) & ".w"
        ' Changing the UiD breaks the match between 40006's world entry and its piece, which then
        ' lists as Unknown.
        File.WriteAllText(w, File.ReadAllText(w).Replace("UiD ( 2 )", "UiD ( 99 )"), Text.Encoding.Unicode)
        File.SetLastWriteTime(w, New Date(2001, 1, 1))
        f.menuRefresh.PerformClick()
        Assert.Equal("Unknown", Row(f, "40006")(4))
        Choose(f, "40006", "40007")
        ' Restoring a selection holding an Unknown piece shows no dialog at all: 40007 goes back
        ' to Dyntrack, 40006 is passed over, and the unselected 40005 stays converted.
        Assert.Empty(Stage.Dialogs(Sub() f.unswapButton.PerformClick(), DialogResult.OK, DialogResult.OK, DialogResult.OK))
        Assert.Equal("TrackObj", Row(f, "40005")(4))
        Assert.Equal("Dyntrack", Row(f, "40007")(4))
        f.Close()
    End Sub

    <Fact>
    Public Sub RebuildRewritesShapesInTheChosenFormat()
        Dim f As Form1 = Ready()
        Choose(f, "40010")
        f.swapButton.PerformClick()
        ' The shape save format is switched to UB after converting, so Rebuild rewrites the shape
        ' in UB while it still reads back as dtx.std.
        f.menuShapeSaveUB.PerformClick()
        Choose(f, "40010")
        f.rebuildButton.PerformClick()
        Assert.Equal("UB", Row(f, "40010")(7))
        Assert.Equal("dtx.std", common.readShape(Shape("40010")))
        f.Close()
    End Sub

    <Fact>
    Public Sub EachWorldFileFormatReadsBack()
        ' Each iteration prepares afresh, saves a world file in one format, restarts without
        ' preparing and reads it back. "Unchanged" is expected to list as UT.
        For Each format As String In {"UB", "CB", "UT", "Unchanged"}
            Dim f As Form1 = Ready()
            ' The menu items are reached through their private backing fields by name, since the
            ' format is only known as a string.
            CType(f.GetType.GetField("_menuWfSave" & format, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), MenuItem).PerformClick()
            Choose(f, "40008")
            f.swapButton.PerformClick()
            f.Close()
            f = Ready(False)
            Assert.Equal("TrackObj", Row(f, "40008")(4))
            Assert.Contains("w-004999+014000.w (" & If(format = "Unchanged", "UT", format) & ")", f.worldFileList.Items.Cast(Of String))
            f.Close()
        Next
    End Sub

    <Fact>
    Public Sub SampleStraightAndCurveUseTheSelectedProfile()
        Dim f As Form1 = Ready()
        f.menuSampleStraight.PerformClick()
        Dim straight As Byte() = File.ReadAllBytes(common.dtxPath & "sample.s")
        Assert.Equal("dtx.std", common.readShape(common.dtxPath & "sample.s"))
        f.menuSampleCurve.PerformClick()
        Assert.NotEqual(straight, File.ReadAllBytes(common.dtxPath & "sample.s"))
        ' An incomplete profile can be neither sampled nor set as the default.
        common.dtxProf.packages.package(0).profiles.profile(0).materials.material(0).name = ""
        f.profileSetList.SelectedIndex = -1
        f.profileSetList.SelectedIndex = f.profileSetList.Items.IndexOf("DynaTrax Standard")
        Assert.False(f.menuSampleStraight.Enabled)
        Assert.False(f.menuSetProfileAsDefault.Enabled)
        f.Close()
    End Sub

    <Fact>
    Public Sub FilterBySelectedProfileKeepsOnlyItsPieces()
        Dim f As Form1 = Ready()
        Choose(f, "40005")
        f.swapButton.PerformClick()
        ' The filter is a toggle. The first click leaves only the piece converted with the
        ' selected profile, and the second brings back all six rows.
        f.menuFilterByProfile.PerformClick()
        Assert.Equal({"40005"}, f.trackListView.Items.Cast(Of ListViewItem).Select(Function(r) r.Text).ToArray)
        f.menuFilterByProfile.PerformClick()
        Assert.Equal(6, f.trackListView.Items.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub ConvertedCurveBendsAsItsTsectionSays()
        Dim f As Form1 = Ready()
        Choose(f, "40006")
        f.swapButton.PerformClick()
        ' 40006 is one curve of 500 m through 0.1745329 rad: 86.8 m on, 7.6 m to the right.
        Dim points As mstsShapeClass.tsPoint() = mstsShapeClass.tsShape.points.point
        Assert.InRange(points.Max(Function(p) p.z), 86.0F, 88.0F)
        Assert.InRange(points.Max(Function(p) p.x), 9.5F, 10.5F)
        Assert.InRange(points.Min(Function(p) p.x), -2.7F, -2.5F)
        f.Close()
    End Sub
End Class
