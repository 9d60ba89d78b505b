''' <summary>
''' Job 15: the Batch Shape Generator.
''' </summary>
<Collection("program")>
Public Class BatchTests
    Private Function Generator() As batchGenerator
        Stage.Prepare()
        Stage.Start()
        Dim b As New batchGenerator
        b.Show()
        Return b
    End Function

    Private Function Built() As String()
        Return Directory.GetFiles(common.dtxPath & "batch/shapes").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n).ToArray
    End Function

    <Fact>
    Public Sub ScriptBuildsItsShapesReportsItsErrorAndSavesAndLoads()
        Dim b As batchGenerator = Generator()
        b.batchText.Text = "profile=dtx.std l1=20 f=straight sd=on" & vbCrLf & "r1=100 a1=10 f=curve sd=off" & vbCrLf & "profile=dtx.nothing l1=10 f=bad"
        b.menuVerify.PerformClick()
        Assert.Contains(">Error - Unknown profile 'dtx.nothing'", b.batchStatus.Text)
        Assert.False(Directory.Exists(common.dtxPath & "batch/shapes"))
        Stage.Dialogs(Sub() b.menuRun.PerformClick(), DialogResult.No)
        Assert.Equal({"curve.s", "straight.s", "straight.sd"}, Built())
        Assert.Single(Split(b.batchStatus.Text, ">Error").Skip(1))
        Assert.Equal("dtx.std", common.readShape(common.dtxPath & "batch/shapes/curve.s"))
        Dim script As String = b.batchText.Text
        Dim saved As String = common.dtxPath & "batch/three.txt"
        Stage.Dialogs(Sub() b.menuSaveAs.PerformClick(), saved)
        b.menuNew.PerformClick()
        Assert.Equal("", b.batchText.Text)
        Stage.Dialogs(Sub() b.menuLoad.PerformClick(), saved)
        Assert.Equal(script, b.batchText.Text)
        b.batchText.Select(0, script.IndexOf(vbCrLf))
        b.menuCut.PerformClick()
        b.batchText.Select(b.batchText.TextLength, 0)
        b.menuPaste.PerformClick()
        Assert.EndsWith("profile=dtx.std l1=20 f=straight sd=on", b.batchText.Text)
        Stage.Dialogs(Sub() b.Close(), DialogResult.No)
        common.frm.Close()
    End Sub

    <Fact>
    Public Sub SegmentOverridesLastOneRun()
        Dim b As batchGenerator = Generator()
        b.batchText.Text = "profile=dtx.std maxseglength=1" & vbCrLf & "l1=20 f=fine"
        Stage.Dialogs(Sub() b.menuRun.PerformClick(), DialogResult.No)
        b.batchText.Text = "profile=dtx.std l1=20 f=plain"
        Stage.Dialogs(Sub() b.menuRun.PerformClick(), DialogResult.No)
        Dim size = Function(n As String) New FileInfo(common.dtxPath & "batch/shapes/" & n).Length
        Assert.True(size("fine.s") > size("plain.s"))
        common.frm.Close()
    End Sub
End Class
