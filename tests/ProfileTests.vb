''' <summary>
''' The main window's package and profile lists, and the Package Manager.
''' </summary>
<Collection("program")>
Public Class ProfileTests
    ''' <summary>
    ''' The Package Manager is shown non-modally, and DoEvents lets its tree fill before a test
    ''' reads the nodes.
    ''' </summary>
    Private Function Manager() As profMan
        Dim pm As New profMan
        pm.Show()
        Application.DoEvents()
        Return pm
    End Function

    ''' <summary>
    ''' This is the folder holding the .dpp packages, the text profiles and packages.dat.
    ''' </summary>
    Private Function Profiles() As String
        Return Path.Combine(common.dtxPath, "profiles")
    End Function

    ''' <summary>
    ''' Writes a text profile made from the shipped one under another package id, name and type.
    ''' </summary>
    Private Function TextProfile(ByVal id As String, ByVal name As String, ByVal type As String) As String
        ' Three replacements in the shipped dtx.txt give a package with its own id, display name
        ' and quoted type, so it can be imported beside the shipped one without clashing.
        Dim p As String = Path.Combine(Profiles(), id & ".txt")
        File.WriteAllText(p, File.ReadAllText(Path.Combine(Profiles(), "dtx.txt")).Replace("package dtx", "package " & id).Replace("DynaTrax Standard", name).Replace("""public""", """" & type & """"))
        Return p
    End Function

    Private Function Pick(ByVal pm As profMan, ByVal name As String) As profMan
        ' Only top-level nodes are searched, and Single fails the test if the name is missing or
        ' appears twice.
        pm.packageTree.SelectedNode = pm.packageTree.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = name)
        Return pm
    End Function

    <Fact>
    Public Sub ListsFillAndDefaultProfileSurvivesRestart()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        ' On a first start no profile set is selected. Choosing one fills the profile list and
        ' sets common.selectedProfile to the package id joined to the profile id.
        Assert.Equal(-1, f.profileSetList.SelectedIndex)
        f.profileSetList.SelectedIndex = f.profileSetList.Items.IndexOf("DynaTrax Standard")
        Assert.Equal("Standard Track", f.profileList.Text)
        Assert.Equal("dtx.std", common.selectedProfile)
        ' Set As Default is stored and must survive the restart: the set is re-selected and the
        ' menu item shown checked.
        f.menuSetProfileAsDefault.PerformClick()
        f.Close()
        f = Stage.Start()
        Assert.Equal("DynaTrax Standard", f.profileSetList.Text)
        Assert.Equal("dtx.std", common.selectedProfile)
        Assert.True(f.menuSetProfileAsDefault.Checked)
        f.Close()
    End Sub

    <Fact>
    Public Sub StartWithoutPackageFilesEndsTheLoadingStatus()
        Dim t As String = Stage.Prepare()
        ' Removing the only package file must still leave the status text cleared once loading
        ' ends.
        File.Delete(Path.Combine(t, "dtx", "profiles", "dtx.dpp"))
        Dim f As Form1 = Stage.Start()
        Assert.Equal("", f.status.Text)
        f.Close()
    End Sub

    <Fact>
    Public Sub DamagedPackageIsReportedAndTheOthersStillLoad()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        ' A package head (token 2) with a name but no id before it.
        Dim data As Byte() = common.writeByteToken(2, common.writeByteToken(4, common.wrapStringToBytes(New String("x"c, 100))))
        Dim bytes As New List(Of Byte) From {255, 254}
        bytes.AddRange(common.asciiToBytes("DTX_PP"))
        bytes.AddRange(common.uint32ToBytes(data.Length))
        Dim hash As Byte() = common.MD5hash(data)
        common.ZlibCompress(data)
        bytes.AddRange(common.uint32ToBytes(data.Length))
        bytes.AddRange(data)
        bytes.AddRange(hash)
        File.WriteAllBytes(Path.Combine(Profiles(), "bad.dpp"), bytes.ToArray)
        ' The form is closed so the next start loads bad.dpp. That start must show exactly one
        ' dialog naming it, while the shipped package still lists.
        f.Close()
        Assert.Contains("bad.dpp", Stage.Dialogs(Sub() f = Stage.Start(), DialogResult.OK).Single)
        Assert.Contains("DynaTrax Standard", f.profileSetList.Items.Cast(Of String))
        f.Close()
    End Sub

    <Fact>
    Public Sub TreeShowsPackageAndProfileDetails()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim pm As profMan = Manager()
        ' Top-level nodes are packages. A package's first child holds details such as the gauge,
        ' and its second child is a profile with Details, Materials, Parts and Lods beneath.
        Dim pkg As TreeNode = pm.packageTree.Nodes(0)
        Assert.Equal("DynaTrax Standard", pkg.Text)
        Assert.Contains("Gauge ( 1.435m )", pkg.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal({"Details", "Materials", "Parts", "Lods"}, pkg.Nodes(1).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray)
        pm.Close()
        f.Close()
    End Sub

    <Fact>
    Public Sub HiddenPackageShowsItsLodObjectsWithTheDroppedIcon()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim pm As profMan = Pick(Manager(), "DynaTrax Standard")
        pm.packageMenuHide.PerformClick()
        ' The path goes profile node, then Lods (the fourth child), then the first LOD, then its
        ' first object. Once the package is hidden, that object is expected to show image 1.
        Dim main As TreeNode = pm.packageTree.Nodes(0).Nodes(1).Nodes(3).Nodes(0).Nodes(0)
        Assert.Equal("main", main.Text)
        Assert.Equal(1, main.ImageIndex)
        pm.Close()
        f.Close()
    End Sub

    <Fact>
    Public Sub ProtectedMaterialsIconFollowsTheirOwnPackagesOwner()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        ' regKey is what tells owners apart here. "mine" is imported under key 1-2-3-4 and the
        ' protected package under 5-6-7-8, and the key is set back before the reload.
        common.userData.regKey = New Byte() {1, 2, 3, 4}
        Dim pm As profMan = Manager()
        Stage.Dialogs(Sub() pm.fileImport.PerformClick(), TextProfile("mine", "My Track", "user"))
        Dim p As String = TextProfile("prot", "Protected Track", "user")
        File.WriteAllText(p, File.ReadAllText(p).Replace("Materials {", "Materials {" & vbCrLf & "protect;"))
        common.userData.regKey = New Byte() {5, 6, 7, 8}
        Stage.Dialogs(Sub() pm.fileImport.PerformClick(), p)
        common.userData.regKey = New Byte() {1, 2, 3, 4}
        ' Reloading puts the package of the other owner after the user's own one.
        Pick(pm, "Protected Track").packageMenuReload.PerformClick()
        Dim materials As TreeNode = pm.packageTree.Nodes(2).Nodes(1).Nodes(1)
        ' After the reload, node 0 is the shipped package, node 1 is "mine" and node 2 is the
        ' protected package. Its Materials node is expected to use image 0.
        Assert.Equal("Protected Track", pm.packageTree.Nodes(2).Text)
        Assert.Equal("Materials", materials.Text)
        Assert.Equal(0, materials.ImageIndex)
        pm.Close()
        f.Close()
    End Sub

    <Fact>
    Public Sub HiddenPackageLeavesTheListsAfterSaveAndRestart()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim pm As profMan = Pick(Manager(), "DynaTrax Standard")
        pm.packageMenuHide.PerformClick()
        ' Hide is saved with fileSave, and UpdateProfileSets is called so the main window's list
        ' reflects it at once. After the restart the package is still loaded (count 1) but not
        ' listed.
        pm.fileSave.PerformClick()
        pm.Close()
        f.UpdateProfileSets()
        Assert.Equal(0, f.profileSetList.Items.Count)
        f.Close()
        f = Stage.Start()
        Assert.Equal(1, common.dtxProf.packages.count)
        Assert.Equal(0, f.profileSetList.Items.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub HiddenProfileLeavesTheTrackProfileListAfterSaveAndRestart()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim pm As profMan = Manager()
        ' Nodes(0).Nodes(1) is the profile under the shipped package, so Hide applies to the
        ' profile rather than the package.
        pm.packageTree.SelectedNode = pm.packageTree.Nodes(0).Nodes(1)
        pm.profileMenuHide.PerformClick()
        pm.fileSave.PerformClick()
        pm.Close()
        f.UpdateProfileSets()
        f.profileSetList.SelectedIndex = 0
        Assert.Equal(0, f.profileList.Items.Count)
        f.Close()
        f = Stage.Start()
        f.profileSetList.SelectedIndex = 0
        Assert.Equal(0, f.profileList.Items.Count)
        f.Close()
    End Sub

    <Fact>
    Public Sub ReloadPackageReadsTheDppAgain()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim pm As profMan = Pick(Manager(), "DynaTrax Standard")
        ' A dtx.dpp kept under stubs/web/files replaces the installed one, and Reload must show
        ' that file's name with its version.
        File.Copy(Path.Combine(Stage.Root, "stubs", "web", "files", "profiles", "dtx.dpp"), Path.Combine(Profiles(), "dtx.dpp"), True)
        pm.packageMenuReload.PerformClick()
        Assert.Equal("DynaTrax Standard 1.1", pm.packageTree.Nodes(0).Text)
        pm.Close()
        f.Close()
    End Sub

    <Fact>
    Public Sub PrivatePackageStaysLockedUntilTheRightCode()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        ' The package is imported as private under one regKey, and its access code is set to
        ' "sesame" and saved. Deleting packages.dat then makes the next start treat it as locked:
        ' it is missing from the profile sets, Access is hidden and Unlock asks for the code.
        common.userData.regKey = New Byte() {1, 2, 3, 4}
        Dim pm As profMan = Manager()
        Stage.Dialogs(Sub() pm.fileImport.PerformClick(), TextProfile("priv", "Private Track", "private"))
        Pick(pm, "Private Track")
        Assert.True(pm.packageMenuAccess.Visible)
        Stage.Dialogs(Sub() pm.packageMenuAccess.PerformClick(), "sesame")
        pm.fileSave.PerformClick()
        pm.Close()
        f.Close()
        File.Delete(Path.Combine(Profiles(), "packages.dat"))
        f = Stage.Start()
        Assert.DoesNotContain("Private Track", f.profileSetList.Items.Cast(Of String))
        pm = Pick(Manager(), "Private Track")
        Assert.False(pm.packageMenuAccess.Visible)
        ' The code prompt is the first dialog and the verdict message is the second, hence index
        ' 1.
        Assert.Contains("Invalid Access Code", Stage.Dialogs(Sub() pm.packageMenuUnlock.PerformClick(), "wrong", DialogResult.OK)(1))
        Assert.Contains("Valid Access Code", Stage.Dialogs(Sub() pm.packageMenuUnlock.PerformClick(), "sesame", DialogResult.OK)(1))
        pm.Close()
        f.UpdateProfileSets()
        Assert.Contains("Private Track", f.profileSetList.Items.Cast(Of String))
        f.Close()
    End Sub

    <Fact>
    Public Sub ImportedTextProfileLoadsAtNextStart()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim pm As profMan = Manager()
        ' Import must both add the package to the tree at once and keep it so the next start lists
        ' it complete.
        Stage.Dialogs(Sub() pm.fileImport.PerformClick(), TextProfile("mine", "My Track", "user"))
        Assert.Contains("My Track", pm.packageTree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        pm.Close()
        f.Close()
        f = Stage.Start()
        Assert.Contains("My Track", f.profileSetList.Items.Cast(Of String))
        Assert.True(common.dtxProf.packages.getById("mine").profiles.profile(0).isComplete)
        f.Close()
    End Sub

    <Fact>
    Public Sub TextFormKeepsDecimalPointsUnderACommaCulture()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim p As String = TextProfile("org", "Origin Track", "user")
        ' An origin with a decimal point is added to the profile's main object before import.
        File.WriteAllText(p, File.ReadAllText(p).Replace("Object main {", "Object main {" & vbCrLf & "origin=0.5,0,0;"))
        Dim pm As profMan = Manager()
        Stage.Dialogs(Sub() pm.fileImport.PerformClick(), p)
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE the decimal separator is a comma. getText must still write points, with the
        ' origin in parentheses, and the Finally block puts the thread culture back for the other
        ' tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim text As String = common.dtxProf.packages.getById("org").getText
            Assert.Contains("origin=(0.5,0,0);", text)
            Assert.Contains("vertices.add(-1.7,0.25,0,0.2,0);", text)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        pm.Close()
        f.Close()
    End Sub

    <Fact>
    Public Sub InheritingProfileTakesItsParentsMaterialsPartsAndLods()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim p As String = Path.Combine(Profiles(), "kid.txt")
        ' The child profile declares nothing but inherits dtx.std, so its two materials, parts and
        ' LODs, and completeness, all come from the parent.
        File.WriteAllText(p, "package kid {" & vbCrLf & "name=""Kid"";" & vbCrLf & "Profile alt {" & vbCrLf & "inherits dtx.std;" & vbCrLf & "}" & vbCrLf & "}" & vbCrLf)
        Dim pm As profMan = Manager()
        Stage.Dialogs(Sub() pm.fileImport.PerformClick(), p)
        Dim alt As dtxProfileClass.dtxPrfProfile = common.dtxProf.packages.getById("kid").profiles.profile(0)
        Assert.Equal(2, alt.materials.count)
        Assert.Equal("dtx_rail.ace", alt.materials.getByName("rail").image.value)
        Assert.Equal(2, alt.parts.count)
        Assert.Equal(2, alt.lods.count)
        Assert.True(alt.isComplete)
        pm.Close()
        f.Close()
    End Sub

    <Fact>
    Public Sub InheritedVerticesAreLeftOutOfTheStoredVertexCount()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim p As String = Path.Combine(Profiles(), "kid.txt")
        ' The child overrides only the left extrusion of the rails part with one vertex.
        File.WriteAllText(p, "package kid {" & vbCrLf & "name=""Kid"";" & vbCrLf & "Profile alt {" & vbCrLf & "inherits dtx.std;" & vbCrLf & "Parts {" & vbCrLf & "Part rails {" & vbCrLf & "Extrusion left {" & vbCrLf & "vertices.add(0,0,0,0,0);" & vbCrLf & "}" & vbCrLf & "}" & vbCrLf & "}" & vbCrLf & "}" & vbCrLf & "}" & vbCrLf)
        Dim pm As profMan = Manager()
        Stage.Dialogs(Sub() pm.fileImport.PerformClick(), p)
        Dim left As dtxProfileClass.dtxPrfVertices = common.dtxProf.packages.getById("kid").profiles.profile(0).parts.part(0).tools.tool(0).vertices
        ' In memory the extrusion counts five vertices including the inherited ones, yet the
        ' stored bytes must record only the one vertex it adds.
        Assert.Equal(5, left.count)
        ' The count follows the token's id, length and label length.
        Assert.Equal(1, BitConverter.ToInt32(left.getBytes, 9))
        pm.Close()
        f.Close()
    End Sub
End Class
