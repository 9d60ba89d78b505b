''' <summary>
''' The world-file reader and writer: loading a route's world files,
''' saving them in each format and scanning them for changes on disc, on the stand-in route with
''' one world file rewritten in the test's copy.
''' </summary>
<Collection("program")>
Public Class WorldFileTests
    Private ReadOnly nl As String = vbCrLf & vbTab

    Private Function Pick(ByVal edit As Func(Of String, String)) As Form1
        Dim w As String = Path.Combine(Stage.Prepare(), "msts", "routes", "DTXTEST", "world", "w-005000+014000.w")
        File.WriteAllText(w, edit(File.ReadAllText(w)), Text.Encoding.Unicode)
        Dim f As Form1 = Stage.Start()
        ' A misread entry shows a message box: each is closed, and none may show.
        Assert.Empty(Stage.Dialogs(Sub() f.routeList.SelectedIndex = f.routeList.Items.IndexOf("Dyntrack Test Route"),
                                   Enumerable.Repeat(Of Object)(DialogResult.OK, 50).ToArray))
        Application.DoEvents()
        Return f
    End Function

    <Fact>
    Public Sub PickRouteFindsAPieceWhoseUiDIsNotFirst()
        Dim f As Form1 = Pick(Function(t) t.Replace("UiD ( 3 )" & nl & vbTab & "TrackSections", "TrackSections") _
                                           .Replace("VDbId ( 1 )" & nl & ")" & nl & "Static", "VDbId ( 1 )" & nl & vbTab & "UiD ( 3 )" & nl & ")" & nl & "Static"))
        Assert.Equal(6, f.trackListView.Items.Count)
        Assert.All(f.trackListView.Items.Cast(Of ListViewItem), Sub(r) Assert.Equal("Dyntrack", r.SubItems(4).Text))
        f.Close()
    End Sub

    <Fact>
    Public Sub EachSavedFormatIsReloadedOnceAndWhole()
        ' A platform whose second name is empty comes first; the last entry ends in a float,
        ' whose last byte is not zero.
        Dim f As Form1 = Pick(Function(t) t.Replace("Tr_Watermark ( 2 )", "Tr_Watermark ( 2 )" & nl & "Platform (" & nl & vbTab & "PlatformName ( A """" )" & nl & ")") _
                                           .Replace(vbTab & "VDbId ( 1 )" & nl & ")" & vbCrLf & ")", ")" & vbCrLf & ")"))
        Dim wfs As wfClass = common.routes.route(common.currentRouteIdx).worldFiles
        Dim i As Integer = wfs.getWfIdxByTile(-5000, 14000)
        Dim w As String = wfs.worldFiles(i).filename
        Dim entries As Func(Of String) = Function() String.Concat(Enumerable.Range(0, wfs.worldFiles(i).count).Select(Function(e) wfs.worldFiles(i).toAscii(e)))
        Dim before As String = entries()
        Assert.Contains("PlatformName ( A """" )", before)
        Assert.Contains("QDirection ( 0 0 0 1 )" & nl & ")", before)
        For Each format As String In {"UB", "CB", "UT", "CT"}
            wfs.save(i, format)
            Assert.Equal(format, wfs.getFormat(w))
            File.SetLastWriteTime(w, File.GetLastWriteTime(w).AddMinutes(1))
            wfs.scanAll()
            Assert.Equal(File.GetLastWriteTime(w).ToString, wfs.worldFiles(i).modified.ToString)
            Assert.Equal(before, entries())
        Next
        f.Close()
    End Sub
End Class
