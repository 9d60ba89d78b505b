''' <summary>
''' The Batch Shape Generator.
''' </summary>
<Collection("program")>
Public Class BatchTests
    ''' <summary>
    ''' Each test starts from a freshly prepared stage and a started main form, then opens the
    ''' generator non-modally so its menus can be clicked directly; the tests close common.frm at
    ''' the end rather than the generator.
    ''' </summary>
    Private Function Generator() As batchGenerator
        Stage.Prepare()
        Stage.Start()
        Dim b As New batchGenerator
        b.Show()
        Return b
    End Function

    Private Function Built() As String()
        ' Only the file names are returned, sorted, so that the assertions compare against a fixed
        ' array whatever order the directory lists them in.
        Return Directory.GetFiles(common.dtxPath & "batch/shapes").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n).ToArray
    End Function

    <Fact>
    Public Sub ScriptBuildsItsShapesReportsItsErrorAndSavesAndLoads()
        Dim b As batchGenerator = Generator()
        ' The profile set on the first line carries into the second, so curve.s is built with
        ' dtx.std. The sd=on line yields both straight.s and straight.sd. The third line names an
        ' unknown profile and is the one error.
        b.batchText.Text = "profile=dtx.std l1=20 f=straight sd=on" & vbCrLf & "r1=100 a1=10 f=curve sd=off" & vbCrLf & "profile=dtx.nothing l1=10 f=bad"
        b.menuVerify.PerformClick()
        Assert.Contains(">Error - Unknown profile 'dtx.nothing'", b.batchStatus.Text)
        ' Verify only checks the script, so the shapes folder must still be absent afterwards.
        Assert.False(Directory.Exists(common.dtxPath & "batch/shapes"))
        ' No is the answer to the prompt Run raises. The two good lines still build their three
        ' files despite the bad third line.
        Stage.Dialogs(Sub() b.menuRun.PerformClick(), DialogResult.No)
        Assert.Equal({"curve.s", "straight.s", "straight.sd"}, Built())
        ' Splitting on ">Error" gives n+1 pieces for n occurrences, so one piece left after
        ' skipping the first means exactly one error was reported.
        Assert.Single(Split(b.batchStatus.Text, ">Error").Skip(1))
        Assert.Equal("dtx.std", common.readShape(common.dtxPath & "batch/shapes/curve.s"))
        Dim script As String = b.batchText.Text
        Dim saved As String = common.dtxPath & "batch/three.txt"
        Stage.Dialogs(Sub() b.menuSaveAs.PerformClick(), saved)
        b.menuNew.PerformClick()
        Assert.Equal("", b.batchText.Text)
        Stage.Dialogs(Sub() b.menuLoad.PerformClick(), saved)
        Assert.Equal(script, b.batchText.Text)
        ' The selection runs up to but not including the first CRLF, so cut-and-paste at the end
        ' moves only the first line's text there.
        b.batchText.Select(0, script.IndexOf(vbCrLf))
        b.menuCut.PerformClick()
        b.batchText.Select(b.batchText.TextLength, 0)
        b.menuPaste.PerformClick()
        Assert.EndsWith("profile=dtx.std l1=20 f=straight sd=on", b.batchText.Text)
        ' No at the save prompt closes the generator without saving the edited script.
        Stage.Dialogs(Sub() b.Close(), DialogResult.No)
        common.frm.Close()
    End Sub

    <Fact>
    Public Sub SegmentOverridesLastOneRun()
        Dim b As batchGenerator = Generator()
        ' maxseglength=1 on the first line carries into the next, so fine.s is cut into more
        ' segments than plain.s and ends up larger.
        b.batchText.Text = "profile=dtx.std maxseglength=1" & vbCrLf & "l1=20 f=fine"
        Stage.Dialogs(Sub() b.menuRun.PerformClick(), DialogResult.No)
        b.batchText.Text = "profile=dtx.std l1=20 f=plain"
        Stage.Dialogs(Sub() b.menuRun.PerformClick(), DialogResult.No)
        Dim size = Function(n As String) New FileInfo(common.dtxPath & "batch/shapes/" & n).Length
        Assert.True(size("fine.s") > size("plain.s"))
        common.frm.Close()
    End Sub

    <Fact>
    Public Sub CancelInTheSavePromptOrDialogKeepsTheGeneratorOpen()
        Dim b As batchGenerator = Generator()
        b.batchText.Text = "l1=20 f=x"
        ' With unsaved text, Close asks first. Cancel there stops at one dialog. Yes then Cancel
        ' in the save dialog stops at two. No closes and disposes the form, and the second No is
        ' left unused.
        Assert.Single(Stage.Dialogs(Sub() b.Close(), DialogResult.Cancel, DialogResult.Cancel))
        Assert.True(b.Visible)
        Assert.Equal(2, Stage.Dialogs(Sub() b.Close(), DialogResult.Yes, DialogResult.Cancel, DialogResult.Cancel).Count)
        Assert.True(b.Visible)
        Assert.Single(Stage.Dialogs(Sub() b.Close(), DialogResult.No, DialogResult.No))
        Assert.True(b.IsDisposed)
        common.frm.Close()
    End Sub

    <Fact>
    Public Sub VerifyAfterEscapeChecksEveryLineAndShowsTheNewOutputFolder()
        Dim b As batchGenerator = Generator()
        b.batchText.Text = "output=c:\yard" & vbCrLf & "profile=dtx.std l1=20 f=straight"
        ' OnKeyDown is protected, so it is invoked through reflection to give the status box an
        ' Escape key press before Verify runs.
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(b.batchStatus, {New KeyEventArgs(Keys.Escape)})
        b.menuVerify.PerformClick()
        Assert.Contains(">Output path set to c:\yard" & vbCrLf, b.batchStatus.Text)
        Assert.Contains(">All lines verified Ok.", b.batchStatus.Text)
        common.frm.Close()
    End Sub

    <Fact>
    Public Sub GoToIgnoresTextAndMovesToTheLine()
        Dim b As batchGenerator = Generator()
        b.batchText.Text = "l1=20 f=a" & vbCrLf & "l1=30 f=b"
        Dim answer As String = ""
        Dim t As New Timer With {.Interval = 50}
        ' Go To shows a modal prompt that blocks PerformClick, so this timer fills the prompt's
        ' first text box with the current answer and presses its OK button.
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
                                   f.Controls.OfType(Of TextBox).First.Text = answer
                                   f.Controls.OfType(Of Button).First(Function(k) k.Text = "OK").PerformClick()
                               Next
                           End Sub
        t.Start()
        ' "two" is not a number, so this Go To is expected to leave the caret where it is.
        answer = "two"
        b.menuGoto.PerformClick()
        answer = "2"
        b.menuGoto.PerformClick()
        t.Stop()
        ' Line two starts after "l1=20 f=a" (9 characters) and its CRLF (2), so the caret is at
        ' 11.
        Assert.Equal(11, b.batchText.SelectionStart)
        common.frm.Close()
    End Sub
End Class
