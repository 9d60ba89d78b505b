''' <summary>
''' Job 1 (start), job 2 (installations) and the settings file.
''' </summary>
<Collection("program")>
Public Class StartTests
    <Fact>
    Public Sub StartListsInstallationAndRoutes()
        Dim t As String = Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Assert.Same(f, common.frm)
        Assert.Equal(Path.Combine(t, "msts") & "/", f.mstsInstallationsList.Text)
        Assert.Equal(2, f.routeList.Items.Count)
        f.menuHideNonDynRoutes.PerformClick()
        Assert.Equal(1, f.routeList.Items.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub AddRefusesDuplicateAndDeleteRemoves()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Assert.False(common.settings.mstsPaths.add(common.mstsPath))
        Assert.Single(Stage.Dialogs(Sub() f.mstsDelButton.PerformClick(), DialogResult.Yes))
        Assert.Equal(0, common.settings.mstsPaths.count)
        Assert.Equal(0, f.mstsInstallationsList.Items.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub SaveSettingsIsReadAtNextStart()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        f.menuWfSaveUB.PerformClick()
        f.menuHideNonDynRoutes.PerformClick()
        f.menuFileSaveSettings.PerformClick()
        Assert.Contains("wfFormat=UB", File.ReadAllText(common.dtxPath & "settings.ini"))
        f.Close()
        f = Stage.Start()
        Assert.Equal("UB", common.settings.wfFormat)
        Assert.True(f.menuHideNonDynRoutes.Checked)
        Assert.Equal(1, f.routeList.Items.Count)
        f.Close()
    End Sub
End Class
