''' <summary>
''' The shapes that the sample shape menu writes, read back from the file: sub_object
''' headers and levels of detail.
''' </summary>
<Collection("program")>
Public Class ShapeTests
    ''' <summary>
    ''' Writes sample.s (uncompressed) with the profile of the given package name.
    ''' </summary>
    Private Function Sample(ByVal f As Form1, ByVal package As String) As String
        f.UpdateProfileSets()
        f.profileSetList.SelectedIndex = f.profileSetList.Items.IndexOf(package)
        f.menuShapeSaveUB.PerformClick()
        f.menuSampleStraight.PerformClick()
        Return common.dtxPath & "sample.s"
    End Function

    ''' <summary>
    ''' The flags of each sub_object_header (token 40, no label) of an uncompressed shape, told
    ''' apart by the source vertex flags 000001d2 that follow them.
    ''' </summary>
    Private Function HeaderFlags(ByVal shape As String) As Integer()
        Dim b As Byte() = File.ReadAllBytes(shape)
        Dim flags As New List(Of Integer)
        For i As Integer = 0 To b.Length - 25
            If BitConverter.ToInt32(b, i) = 40 AndAlso b(i + 8) = 0 AndAlso BitConverter.ToInt32(b, i + 21) = &H1D2 Then flags.Add(BitConverter.ToInt32(b, i + 9))
        Next
        Return flags.ToArray
    End Function

    <Fact>
    Public Sub SubObjectWithoutSpecularMaterialIsFlagged()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim shape As String = Sample(f, "DynaTrax Standard")
        ' The near level draws the rails (OptSpecular25), the far one the ballast alone.
        Assert.Equal({0, &H400}, HeaderFlags(shape))
        Assert.Equal("dtx.std", common.readShape(shape))
        f.Close()
    End Sub

    <Fact>
    Public Sub LevelsWithEqualFacesKeepOnlyTheFarthest()
        Stage.Prepare()
        Dim f As Form1 = Stage.Start()
        Dim p As String = Path.Combine(common.dtxPath, "profiles", "dup.txt")
        File.WriteAllText(p, File.ReadAllText(Path.Combine(common.dtxPath, "profiles", "dtx.txt")).Replace("package dtx", "package dup").Replace("DynaTrax Standard", "Ballast Only").Replace("draw(rails);", ""))
        Dim pm As New profMan
        pm.Show()
        Stage.Dialogs(Sub() pm.fileImport.PerformClick(), p)
        pm.Close()
        Dim shape As String = Sample(f, "Ballast Only")
        Assert.Single(HeaderFlags(shape))
        Assert.Equal(2000.0F, mstsShapeClass.tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(0).distance_level_header.dlevel_selection.distance)
        Assert.Equal("dup.std", common.readShape(shape))
        f.Close()
    End Sub
End Class
