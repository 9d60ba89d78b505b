''' <summary>
''' Import Text Profile: how the text of a profile is read.
''' </summary>
<Collection("program")>
Public Class ProfileTextTests
    ''' <summary>
    ''' Writes the text profile into the program's profiles folder, imports it through the Package
    ''' Manager and returns the text of each dialog shown, the file dialog first.
    ''' </summary>
    Private Function Import(ByVal file As String, ByVal ParamArray lines() As String) As List(Of String)
        Dim p As String = Path.Combine(common.dtxPath, "profiles", file)
        System.IO.File.WriteAllText(p, String.Join(vbCrLf, lines) & vbCrLf)
        Dim pm As New profMan
        pm.Show()
        Application.DoEvents()
        Dim texts As List(Of String) = Stage.Dialogs(Sub() pm.fileImport.PerformClick(), p, DialogResult.OK, DialogResult.OK)
        pm.Close()
        Return texts
    End Function

    <Fact>
    Public Sub QuotedBraceInACommentStartsNoBlock()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Assert.Equal(1, Import("kid.txt", "# made from ""dtx {std}""", "package kid {", "name=""Kid"";", "Profile alt {", "inherits dtx.std;", "}", "}").Count)
        f.Close()
        f = Stage.Start()
        Assert.Contains("Kid", f.profileSetList.Items.Cast(Of String))
        f.Close()
    End Sub

    <Fact>
    Public Sub PackageWithAnErrorIsNotSaved()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim texts As List(Of String) = Import("bad.txt", "package bad {", "name=""Bad"";", "colour=""red"";", "}")
        Assert.Equal(2, texts.Count)
        Assert.Contains("7 - Unknown parameter", texts(1))
        Assert.False(File.Exists(Path.Combine(common.dtxPath, "profiles", "bad.dpp")))
        f.UpdateProfileSets()
        Assert.DoesNotContain("Bad", f.profileSetList.Items.Cast(Of String))
        ' A file whose package id differs adds no package, and the loaded ones stay.
        texts = Import("mine.txt", "package other {", "name=""Other"";", "}")
        Assert.Contains("10 - package ID does not match filename", texts(1))
        Assert.True(common.dtxProf.packages.exists("dtx"))
        f.Close()
    End Sub
End Class
