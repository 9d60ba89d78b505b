''' <summary>
''' Register, Check for update (also at start) and Update Package,
''' against the web stand-in of stubs/web.
''' </summary>
<Collection("program")>
Public Class WebTests
    Implements IClassFixture(Of WebStandInServer)

    ''' <summary>
    ''' One server instance is shared by every test in this class through the class fixture, and the
    ''' constructor receives it.
    ''' </summary>
    Private ReadOnly web As WebStandInServer

    Public Sub New(ByVal web As WebStandInServer)
        Me.web = web
    End Sub

    <Fact>
    Public Sub RegisterIsRefusedAndTheCopyStaysUnregistered()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim texts As List(Of String) = Nothing
        ' The registration form is modal, so a timer polls the open forms. It stops at the first
        ' regForm, fills in the name and email, and clicks Ok while answering that click's
        ' dialogs.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each r As regForm In Application.OpenForms.OfType(Of regForm).ToList
                                   t.Stop()
                                   r.userName.Text = "A User"
                                   r.userEmail.Text = "user@mail.example"
                                   ' Setting DialogResult.None on the first dialog records its
                                   ' text without closing it. OK closes the second, and index 1
                                   ' holds that second dialog's text.
                                   texts = Stage.Dialogs(Sub() r.okButton.PerformClick(), DialogResult.None, DialogResult.OK)
                                   r.Close()
                               Next
                           End Sub
        t.Start()
        f.menuRegCode.PerformClick()
        Assert.Contains("Unable to register", texts(1))
        ' The server prints the requests it receives, and the name must arrive URL-encoded, with
        ' the space as %20.
        Assert.Contains(web.Lines.ToArray, Function(l) l.Contains("/register/index.php?name=A%20User&email=user"))
        Assert.Equal("Unregistered", f.regLabel.Text)
        Assert.True(f.menuRegCode.Visible)
        ' A refused registration must leave no key in memory and write no user.dat.
        Assert.Null(common.userData.regKey)
        Assert.False(File.Exists(common.dtxPath & "user.dat"))
        f.Close()
    End Sub

    <Fact>
    Public Sub CheckForUpdateReportsTheNewerVersion()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        ' Single requires the check to show exactly one dialog.
        Assert.Contains("DynaTrax 1.1.0.0 is available", Stage.Dialogs(Sub() f.menuCheckForExeUpdate.PerformClick(), DialogResult.OK).Single)
        f.Close()
    End Sub

    <Fact>
    Public Sub CheckForUpdateWithoutTheServerSaysItFailed()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim proxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
        ' The default proxy is pointed at port 1 on the local machine, so the request is expected
        ' to fail. The Finally block restores the proxy so later tests reach the server again.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:1/")
        Try
            Assert.Contains("Unable to check", Stage.Dialogs(Sub() f.menuCheckForExeUpdate.PerformClick(), DialogResult.OK).Single)
        Finally
            Net.WebRequest.DefaultWebProxy = proxy
        End Try
        f.Close()
    End Sub

    <Fact>
    Public Sub AutomaticCheckRunsAtStartAtMostOnceADay()
        Dim t As String = Stage.Prepare()
        ' The last check is written in Date.ToBinary form, 25 hours ago, so the first start is due
        ' for a check and shows exactly one dialog. The second start, moments later, must show
        ' none.
        File.WriteAllLines(Path.Combine(t, "dtx", "settings.ini"), {"autoUpdateCheck=True", "lastExeCheck=" & Now.AddHours(-25).ToBinary})
        Dim f As Form1 = Nothing
        Assert.Single(Stage.Dialogs(Sub() f = Stage.Start(), DialogResult.OK))
        f.Close()
        Assert.Empty(Stage.Dialogs(Sub() f = Stage.Start(), DialogResult.OK))
        f.Close()
    End Sub

    <Fact>
    Public Sub UpdatePackageFetchesTheNewerOneThenKeepsIt()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim pm As New profMan
        pm.Show()
        Application.DoEvents()
        pm.packageTree.SelectedNode = pm.packageTree.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "DynaTrax Standard")
        Assert.Contains("Package downloaded Ok", Stage.Dialogs(Sub() pm.packageMenuUpdate.PerformClick(), DialogResult.OK).Single)
        ' The downloaded package must equal, byte for byte, the dtx.dpp that the server serves.
        Assert.Equal(File.ReadAllBytes(Path.Combine(Stage.Root, "stubs", "web", "files", "profiles", "dtx.dpp")), File.ReadAllBytes(common.dtxPath & "profiles/dtx.dpp"))
        ' After the update the tree shows the package under its new name, "DynaTrax Standard 1.1".
        ' Updating it again must report that it is current.
        pm.packageTree.SelectedNode = pm.packageTree.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "DynaTrax Standard 1.1")
        Assert.Contains("You have the current package file", Stage.Dialogs(Sub() pm.packageMenuUpdate.PerformClick(), DialogResult.OK).Single)
        pm.Close()
        f.Close()
    End Sub

    <Fact>
    Public Sub UpdatePackageStopsAtTheFirstDownloadWhenOtherPackagesFollow()
        Dim t As String = Stage.Prepare()
        Dim profiles As String = Path.Combine(t, "dtx", "profiles")
        ' Removing dtx.dpp makes the import build the package from dtx.txt.
        File.Delete(Path.Combine(profiles, "dtx.dpp"))
        Dim text As String = File.ReadAllText(Path.Combine(profiles, "dtx.txt"))
        ' The text is split on both CRLF and LF. Single requires exactly one update_url line,
        ' which is then written three times, while mine.txt copies the original with one url under
        ' another id and name.
        Dim url As String = text.Split({vbCrLf, vbLf}, StringSplitOptions.None).Single(Function(l) l.Contains("update_url="))
        File.WriteAllText(Path.Combine(profiles, "dtx.txt"), text.Replace(url, url & vbLf & url & vbLf & url))
        File.WriteAllText(Path.Combine(profiles, "mine.txt"), text.Replace("package dtx", "package mine").Replace("DynaTrax Standard", "My Track"))
        Dim f As Form1 = Stage.Start()
        Dim pm As New profMan
        pm.Show()
        Application.DoEvents()
        Stage.Dialogs(Sub() pm.fileImport.PerformClick(), Path.Combine(profiles, "dtx.txt"))
        Stage.Dialogs(Sub() pm.fileImport.PerformClick(), Path.Combine(profiles, "mine.txt"))
        ' Reloading puts My Track (one update url) after the package to update (three urls).
        pm.packageTree.SelectedNode = pm.packageTree.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "My Track")
        pm.packageMenuReload.PerformClick()
        pm.packageTree.SelectedNode = pm.packageTree.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "DynaTrax Standard")
        ' Despite three urls, Single expects exactly one dialog, and the updated package must end
        ' up as the second node.
        Assert.Contains("Package downloaded Ok", Stage.Dialogs(Sub() pm.packageMenuUpdate.PerformClick(), DialogResult.OK).Single)
        Assert.Equal("DynaTrax Standard 1.1", pm.packageTree.Nodes(1).Text)
        pm.Close()
        f.Close()
    End Sub
End Class

''' <summary>
''' Starts the web stand-in of stubs/web on a free port and points http_proxy at it before the
''' program's first web request; keeps the lines it prints and stops it afterwards.
''' </summary>
Public Class WebStandInServer
    Implements IDisposable

    ''' <summary>
    ''' OutputDataReceived fires on another thread, so the lines go into a concurrent queue. The
    ''' first line printed is taken as the port.
    ''' </summary>
    Public ReadOnly Lines As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly server As Diagnostics.Process

    Public Sub New()
        Dim web As String = Path.Combine(Stage.Root, "stubs", "web")
        ' UseShellExecute must be False for output redirection. Both paths are quoted so that
        ' spaces in them survive.
        server = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(web, "bin", "Debug", "net48", "WebStandIn.exe") & """ """ & Path.Combine(web, "files") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler server.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then Lines.Enqueue(e.Data)
        server.BeginOutputReadLine()
        ' The constructor waits until the server prints its first line, then sets http_proxy for
        ' this process to that port on the local machine.
        Do While Lines.IsEmpty
            Threading.Thread.Sleep(50)
        Loop
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & Lines.First & "/")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill stops the server when the class's tests are done.
        server.Kill()
    End Sub
End Class
