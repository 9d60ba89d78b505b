''' <summary>
''' Start, the installations and the settings file.
''' </summary>
<Collection("program")>
Public Class StartTests
    <Fact>
    Public Sub StartListsInstallationAndRoutes()
        ' Prepare returns the temporary root, and the listed installation is its msts folder with
        ' "/" appended, as written to the registry.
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
        Dim second As String = Path.Combine(Stage.Prepare(), "msts2")
        Directory.CreateDirectory(second)
        File.WriteAllText(Path.Combine(second, "train.exe"), "")
        Dim f As Form1 = Stage.Start()
        ' The file dialog is answered with the path of the empty train.exe in the new folder.
        Stage.Dialogs(Sub() f.mstsAddButton.PerformClick(), Path.Combine(second, "train.exe"))
        Assert.Equal(2, f.mstsInstallationsList.Items.Count)
        ' Adding the same path again answers the file dialog, then a message box whose text (index
        ' 1) must say it was already added.
        Assert.Contains("already been added", Stage.Dialogs(Sub() f.mstsAddButton.PerformClick(), Path.Combine(second, "train.exe"), DialogResult.OK)(1))
        ' Deleting asks one question, answered Yes. Afterwards only the added folder is left at
        ' index 0, and the route list is empty.
        Assert.Single(Stage.Dialogs(Sub() f.mstsDelButton.PerformClick(), DialogResult.Yes))
        Assert.Equal(1, common.settings.mstsPaths.count)
        Assert.Equal(second & "/", f.mstsInstallationsList.Items(0))
        Assert.Equal(0, f.routeList.Items.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub ExitWritesSettingsPackagesAndRouteCache()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        f.menuWfSaveUB.PerformClick()
        ' The exit command alone is expected to write settings.ini, packages.dat and routes.dat.
        f.menuFileExit.PerformClick()
        Assert.Contains("wfFormat=UB", File.ReadAllText(common.dtxPath & "settings.ini"))
        Assert.True(File.Exists(Path.Combine(common.dtxPath, "profiles", "packages.dat")))
        Assert.True(File.Exists(common.dtxPath & "routes.dat"))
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
        ' A new Start reads settings.ini again, so the UB format and the hidden non-dynamic routes
        ' carry over, leaving one route listed.
        f = Stage.Start()
        Assert.Equal("UB", common.settings.wfFormat)
        Assert.True(f.menuHideNonDynRoutes.Checked)
        Assert.Equal(1, f.routeList.Items.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub PackagesDatLoadsAndADamagedOneIsRefusedAndReleased()
        Stage.Prepare()
        ' The first start and close is expected to write packages.dat, which loadSettings must
        ' then accept.
        Stage.Start().Close()
        Dim f As Form1 = Stage.Start()
        Assert.True(common.dtxProf.packages.loadSettings())
        f.Close()
        Dim dat As String = Path.Combine(common.dtxPath, "profiles", "packages.dat")
        Dim bytes As Byte() = File.ReadAllBytes(dat)
        ' Flipping the lowest bit of the last byte, for example 0x41 to 0x40, damages the checksum
        ' without changing the length.
        bytes(bytes.Length - 1) = bytes(bytes.Length - 1) Xor CByte(1)
        File.WriteAllBytes(dat, bytes)
        Assert.Contains("checksum error", Stage.Dialogs(Sub() f = Stage.Start(), DialogResult.OK)(0))
        f.Close()
        ' ReadAllBytes throws on a missing file, so the file must still exist, and its bytes must
        ' differ from the damaged ones.
        Assert.NotEqual(bytes, File.ReadAllBytes(dat))
    End Sub
End Class
