''' <summary>
''' Jobs 7 to 10 (Convert, Restore, Rebuild, the sample shapes) and the save formats of job 11,
''' on the stand-in route with the shipped profile dtx.std.
''' </summary>
<Collection("program")>
Public Class ConvertTests
    Private Function Ready(Optional ByVal prepare As Boolean = True) As Form1
        If prepare Then Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        f.profileSetList.SelectedIndex = f.profileSetList.Items.IndexOf("DynaTrax Standard")
        f.routeList.SelectedIndex = f.routeList.Items.IndexOf("Dyntrack Test Route")
        Application.DoEvents()
        Return f
    End Function

    Private Sub Choose(ByVal f As Form1, ByVal ParamArray ids() As String)
        For Each r As ListViewItem In f.trackListView.Items
            r.Selected = ids.Contains(r.Text)
        Next
        Application.DoEvents()
    End Sub

    Private Function Row(ByVal f As Form1, ByVal id As String) As String()
        Dim r As ListViewItem = f.trackListView.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = id)
        Return r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(c) c.Text).ToArray
    End Function

    Private Function Shape(ByVal id As String) As String
        Return common.routepath & "shapes/DynaTrax-" & id & ".s"
    End Function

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
        f.swapButton.PerformClick()
        For Each id As String In {"40005", "40006"}
            Assert.True(File.Exists(Shape(id) & "d"))
            Assert.Equal("dtx.std", common.readShape(Shape(id)))
            Assert.Equal({"TrackObj", "dynatrax-" & id & ".s", "dtx.std", "CB"}, Row(f, id).Skip(4).Take(4).ToArray)
        Next
        Assert.Equal("Dyntrack", Row(f, "40007")(4))
        Assert.True(File.Exists(common.routepath & "world/w-005000+014000.w.dtbak"))
        f.Close()
    End Sub

    <Fact>
    Public Sub CancelStopsAfterThePieceInHand()
        Dim f As Form1 = Ready()
        Choose(f, "40005", "40006")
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
    Public Sub RebuildRewritesShapesInTheChosenFormat()
        Dim f As Form1 = Ready()
        Choose(f, "40010")
        f.swapButton.PerformClick()
        f.menuShapeSaveUB.PerformClick()
        Choose(f, "40010")
        f.rebuildButton.PerformClick()
        Assert.Equal("UB", Row(f, "40010")(7))
        Assert.Equal("dtx.std", common.readShape(Shape("40010")))
        f.Close()
    End Sub

    <Fact>
    Public Sub EachWorldFileFormatReadsBack()
        For Each format As String In {"UB", "CB", "UT", "Unchanged"}
            Dim f As Form1 = Ready()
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
        f.Close()
    End Sub

    <Fact>
    Public Sub FilterBySelectedProfileKeepsOnlyItsPieces()
        Dim f As Form1 = Ready()
        Choose(f, "40005")
        f.swapButton.PerformClick()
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
