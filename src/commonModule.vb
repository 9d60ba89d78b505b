Imports System.IO
Imports System.Security.Cryptography
Imports ICSharpCode.SharpZipLib.Zip.Compression
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams

''' <summary>
''' Shared state and helpers of the program: paths, the main window, settings, the loaded
''' profiles, the routes and the byte helpers of the binary formats.
''' </summary>
Public Module common
    Public Const tab As String = vbTab
    Public Const crlf As String = vbCrLf

    Public dtxPath As String = ""
    Public mstsPath As String = ""
    Public routepath As String = ""
    Public currentRouteIdx As Integer = -1
    Public frm As Form1
    Public prfman As New profMan
    Public dtxProf As New dtxProfileClass
    Public settings As New settingsClass
    Public userData As New userDataClass
    Public routes As New routesStructure
    Public filters As New namesList
    Public shaders As New namesList
    Public lightMats As New lightMatsList
    Public selectedProfile As String = ""
    Public selectedPackage As String = ""
    Public cancelSwap As Boolean = False
    Public dynGenPaths As New sectionsStructure
    Public ovrMinSegAngle As Single = 0
    Public ovrMinSegLength As Single = 0
    Public ovrMaxSegLength As Single = 0

#Region "Locations"
    ''' <summary>
    ''' dtxPath is the program's own folder, where profiles\ lives, unless the registry names
    ''' another one.
    ''' </summary>
    Public Sub fetchDynaTraxLocationKey()
        Dim p As Object = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\DynaTrax", "Path", Nothing)
        If p Is Nothing OrElse CStr(p) = "" Then p = Application.StartupPath
        dtxPath = CStr(p)
        If Not dtxPath.EndsWith("\") And Not dtxPath.EndsWith("/") Then dtxPath &= "\"
    End Sub

    ''' <summary>
    ''' The simulator's own registry value for its install path; "" when it is not installed.
    ''' </summary>
    Public Sub fetchMstsKey()
        Dim p As Object = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Microsoft Games\Train Simulator\1.0", "Path", Nothing)
        mstsPath = ""
        If p Is Nothing OrElse CStr(p) = "" Then Exit Sub
        mstsPath = CStr(p)
        If Not mstsPath.EndsWith("\") And Not mstsPath.EndsWith("/") Then mstsPath &= "\"
    End Sub

    Public Function directoryExists(ByVal path As String) As Boolean
        Return Directory.Exists(path)
    End Function

    ''' <summary>
    ''' Lists the routes of the installation at mstsPath: each folder of routes\ with a .trk
    ''' file, named from that file's Name entry.
    ''' </summary>
    Public Sub findRoutes()
        If mstsPath = "" OrElse Not Directory.Exists(mstsPath & "routes") Then Exit Sub
        For Each d As String In Directory.GetDirectories(mstsPath & "routes")
            Dim trk() As String = Directory.GetFiles(d, "*.trk")
            If trk.Length > 0 Then
                Dim text As String = File.ReadAllText(trk(0))
                Dim name As String = Path.GetFileName(d)
                Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(text, "\bName\s*\(\s*""?([^"")]*)""?\s*\)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If m.Success Then name = m.Groups(1).Value.Trim
                routes.add(name, Path.GetFileName(d), Path.GetFileNameWithoutExtension(trk(0)), mstsPath, File.Exists(d & "\tsection.dat"))
            End If
        Next
    End Sub
#End Region

#Region "Byte helpers"
    Public Sub appendBytes(ByRef bytes As Byte(), ByVal more As Byte())
        If more Is Nothing Then Exit Sub
        If bytes Is Nothing Then bytes = New Byte() {}
        Dim n As Integer = bytes.Length
        ReDim Preserve bytes(n + more.Length - 1)
        Array.Copy(more, 0, bytes, n, more.Length)
    End Sub

    ''' <summary>
    ''' One record of the binary formats: the token id (4 bytes), the length of what follows
    ''' (4 bytes), the label's length in one byte, the label (2 bytes a character), the count
    ''' (4 bytes) when one is given, then the data.
    ''' </summary>
    Public Function writeByteToken(ByVal id As Long, ByVal data As Byte(), Optional ByVal count As Long = -1, Optional ByVal label As String = "") As Byte()
        Dim body As Byte() = New Byte() {CByte(Len(label))}
        If label <> "" Then appendBytes(body, stringToBytes(label))
        If count <> -1 Then appendBytes(body, integerToBytes(CInt(count)))
        appendBytes(body, data)
        Dim result As Byte() = integerToBytes(CInt(id))
        appendBytes(result, integerToBytes(body.Length))
        appendBytes(result, body)
        Return result
    End Function

    Public Function writeBinaryToken(ByVal id As Long, ByVal data As MemoryStream, Optional ByVal count As Long = -1, Optional ByVal label As String = "") As MemoryStream
        Return New MemoryStream(writeByteToken(id, data.ToArray, count, label))
    End Function

    ''' <summary>
    ''' A string as its byte count (4 bytes) followed by one byte a character.
    ''' </summary>
    Public Function wrapStringToBytes(ByVal text As String) As Byte()
        If text Is Nothing Then text = ""
        Dim result As Byte() = integerToBytes(text.Length)
        appendBytes(result, asciiToBytes(text))
        Return result
    End Function

    Public Function getStringFromBytes(ByVal bytes As Byte()) As String
        Dim s As New System.Text.StringBuilder
        If bytes IsNot Nothing Then
            For Each b As Byte In bytes
                s.Append(Chr(b))
            Next
        End If
        Return s.ToString
    End Function

    Public Function asciiToBytes(ByVal text As String) As Byte()
        Dim bytes(Len(text) - 1) As Byte
        For i As Integer = 0 To Len(text) - 1
            bytes(i) = CByte(Asc(text.Chars(i)) And &HFF)
        Next
        Return bytes
    End Function

    Public Function booleanToByte(ByVal value As Boolean) As Byte()
        Return New Byte() {CByte(IIf(value, 1, 0))}
    End Function

    Public Function integerToBytes(ByVal value As Integer) As Byte()
        Return BitConverter.GetBytes(value)
    End Function

    Public Function int32ToBytes(ByVal value As Int32) As Byte()
        Return integerToBytes(value)
    End Function

    Public Function dwordToBytes(ByVal value As Long) As Byte()
        Return wfClass.uint32ToBytes(value)
    End Function

    Public Function dateToBytes(ByVal value As DateTime) As Byte()
        Return BitConverter.GetBytes(value.ToBinary)
    End Function

    Public Function uint32ToBytes(ByVal value As Long) As Byte()
        Return wfClass.uint32ToBytes(value)
    End Function

    Public Function sint32ToBytes(ByVal value As Int32) As Byte()
        Return wfClass.sint32ToBytes(value)
    End Function

    Public Function uint16ToBytes(ByVal value As Long) As Byte()
        Return wfClass.uint16ToBytes(value)
    End Function

    Public Function singleToBytes(ByVal value As Single) As Byte()
        Return wfClass.singleToBytes(value)
    End Function

    Public Function stringToBytes(ByVal text As String) As Byte()
        Return wfClass.stringToBytes(text)
    End Function

    Public Function cvLong(ByVal bytes As Byte()) As Long
        Return wfClass.cvLong(bytes)
    End Function

    Public Function MD5hash(ByVal bytes As Byte()) As Byte()
        Using m As MD5 = MD5.Create()
            Return m.ComputeHash(bytes)
        End Using
    End Function

    Public Function getFileMd5Hash(ByVal filename As String) As Byte()
        If Not File.Exists(filename) Then Return Nothing
        Return MD5hash(File.ReadAllBytes(filename))
    End Function

    Public Function compareBytes(ByVal a As Byte(), ByVal b As Byte()) As Boolean
        If a Is Nothing Or b Is Nothing Then Return False
        If a.Length <> b.Length Then Return False
        For i As Integer = 0 To a.Length - 1
            If a(i) <> b(i) Then Return False
        Next
        Return True
    End Function

    Public Function indent(ByVal n As Integer) As String
        Return New String(CChar(vbTab), Math.Max(n, 0))
    End Function

    ''' <summary>
    ''' Compresses buf in place (zlib format) and returns the compressed length; buf may be
    ''' longer than that.
    ''' </summary>
    Public Function ZlibCompress(ByRef buf As Byte()) As Long
        Dim level As Integer = IIf(settings.compressionLevel = "H", Deflater.BEST_COMPRESSION, Deflater.DEFAULT_COMPRESSION)
        Dim out As New MemoryStream
        Using z As New DeflaterOutputStream(out, New Deflater(level))
            z.IsStreamOwner = False
            z.Write(buf, 0, buf.Length)
        End Using
        buf = out.ToArray
        Return buf.Length
    End Function

    ''' <summary>
    ''' Uncompresses the zlib stream at the start of buf in place and returns its length.
    ''' </summary>
    Public Function ZlibUncompress(ByRef buf As Byte()) As Long
        Dim out As New MemoryStream
        Try
            Using z As New InflaterInputStream(New MemoryStream(buf))
                z.CopyTo(out)
            End Using
        Catch
            Return 0
        End Try
        buf = out.ToArray
        Return buf.Length
    End Function
#End Region

#Region "Shapes and profiles"
    ''' <summary>
    ''' Builds a track shape from a profile ("package.profile") along the sections of each path and
    ''' writes it as folder &amp; shapeName (with its .sd when asked), in the shape format chosen in
    ''' the Settings menu. Each level of detail of the profile draws the parts that its objects
    ''' name; each extrusion tool of a part sweeps its cross-section (x across, y up) along the
    ''' path. A section turns by its angle in radians, a positive angle to the left (-x). The
    ''' prim_state tags carry the profile ("package.profile:material"), which readShape reads back.
    ''' </summary>
    Public Function makeShape(ByVal profile As String, ByVal paths As shapePaths, ByVal shapeName As String, ByVal folder As String, ByVal writeSd As Boolean) As Boolean
        Dim ids() As String = Split(profile & ".", ".")
        Dim prof As dtxProfileClass.dtxPrfProfile = dtxProf.packages.getById(ids(0)).profiles.getById(ids(1))
        If prof.id = "" Then Return False
        Dim sh As New mstsShapeClass()
        mstsShapeClass.tsShape.objects.profileId = profile
        For m As Integer = 0 To prof.materials.count - 1
            With prof.materials.material(m)
                If Not .drop.value Then mstsShapeClass.tsShape.materials.add(profile & ":" & .name, .shader.value & "", .filter.value & "", .image.value & "", _
                    New mstsShapeClass.tsShape.tsLightMats.tsLightMat, New mstsShapeClass.tsShape.tsLightModelCfgs.tsLightModelCfg, _
                    CStr(.lightMatIdx.value), CInt(.bias.value), .atm.value, .zbm.value)
            End With
        Next
        ' Levels of detail nearest first, as the shape lists them.
        Dim order As New List(Of Integer)
        For l As Integer = 0 To prof.lods.count - 1
            If Not prof.lods.lod(l).drop.value Then order.Add(l)
        Next
        order.Sort(Function(a, b) prof.lods.lod(a).distance.value.CompareTo(prof.lods.lod(b).distance.value))
        For Each l As Integer In order
            Dim lod As dtxProfileClass.dtxPrfLod = prof.lods.lod(l)
            For o As Integer = 0 To lod.objects.count - 1
                Dim obj As dtxProfileClass.dtxPrfObject = lod.objects.obj(o)
                If obj.drop.value Then Continue For
                Dim faces As New mstsShapeClass.tsFaces
                For d As Integer = 0 To obj.drawparts.count - 1
                    If obj.drawparts.drawpart(d).drop.value Then Continue For
                    Dim part As dtxProfileClass.dtxPrfPart = prof.parts.getByName(obj.drawparts.drawpart(d).name)
                    If part.drop.value Then Continue For
                    For t As Integer = 0 To part.tools.count - 1
                        If Not part.tools.tool(t).drop.value And part.tools.tool(t).type.value = 0 Then extrude(part.tools.tool(t), profile, paths, faces)
                    Next
                Next
                If faces.count = 0 Then Continue For
                mstsShapeClass.tsShape.objects.add(lod.distance.value, obj.name, CByte(obj.subobjectid.value), obj.parent.value & "", obj.origin_x.value, obj.origin_y.value, obj.origin_z.value)
                mstsShapeClass.tsShape.objects.lods.lod(mstsShapeClass.tsShape.objects.lods.add(lod.distance.value)).objects.addfaces(obj.name, faces)
            Next
        Next
        sh.populate()
        Return sh.saveBinary(shapeName, folder & shapeName, sh.getBinary(), writeSd)
    End Function

    ''' <summary>
    ''' Sweeps an extrusion tool's cross-section along every path: one quad for each pair of
    ''' neighbouring vertices (not across a vertices.break) and each step of the path. A step is
    ''' at most maxSegLength long, turns at most minSegAngle and is at least minSegLength long; the
    ''' batch overrides (ovr*) replace the tool's values when set. Texture u is the vertex's u
    ''' times uScale, v runs along the track by vScale metres per unit.
    ''' </summary>
    Private Sub extrude(ByVal tool As dtxProfileClass.dtxPrfTool, ByVal profile As String, ByVal paths As shapePaths, ByRef faces As mstsShapeClass.tsFaces)
        Dim mat As Integer = mstsShapeClass.tsShape.materials.getIdxByName(profile & ":" & tool.material.value)
        If mat = -1 Or tool.vertices.count < 2 Then Exit Sub
        Dim maxLen As Single = If(ovrMaxSegLength > 0, ovrMaxSegLength, tool.maxSegLen.value)
        Dim minLen As Single = If(ovrMinSegLength > 0, ovrMinSegLength, tool.minSegLen.value)
        Dim minAng As Single = If(ovrMinSegAngle > 0, toRad(ovrMinSegAngle), tool.minSegAng.value)
        Dim uScale As Single = If(tool.uScale.isEmpty, 1, tool.uScale.value)
        Dim vScale As Single = If(tool.vScale.isEmpty, 1, tool.vScale.value)
        For p As Integer = 0 To paths.path.Length - 1
            Dim x As Double = paths.path(p).x, z As Double = paths.path(p).z, h As Double = paths.path(p).angle, run As Double = 0
            For Each s As sectionData In paths.path(p).sections.section
                Dim turn As Double = If(s.isCurve, s.angle, 0)
                Dim length As Double = If(s.isCurve, Math.Abs(s.radius * s.angle), s.length)
                If length <= 0 Then Continue For
                Dim n As Integer = 1
                If maxLen > 0 Then n = Math.Max(n, CInt(Math.Ceiling(length / maxLen)))
                If minAng > 0 Then n = Math.Max(n, CInt(Math.Ceiling(Math.Abs(turn) / minAng)))
                If minLen > 0 Then n = Math.Max(1, Math.Min(n, CInt(Math.Floor(length / minLen))))
                For k As Integer = 1 To n
                    ' A chord of the arc (or a piece of the straight), taken at the mean heading.
                    Dim chord As Double = If(s.isCurve, 2 * s.radius * Math.Sin(Math.Abs(turn) / n / 2), length / n)
                    Dim h2 As Double = h - turn / n
                    Dim x2 As Double = x + chord * Math.Sin((h + h2) / 2), z2 As Double = z + chord * Math.Cos((h + h2) / 2)
                    For v As Integer = 0 To tool.vertices.count - 2
                        If tool.vertices.vertex(v).isEnd Then Continue For
                        Dim a As dtxProfileClass.dtxPrfVertex = tool.vertices.vertex(v), b As dtxProfileClass.dtxPrfVertex = tool.vertices.vertex(v + 1)
                        Dim a0 = corner(a, x, z, h, run, uScale, vScale), b0 = corner(b, x, z, h, run, uScale, vScale)
                        Dim a1 = corner(a, x2, z2, h2, run + length / n, uScale, vScale), b1 = corner(b, x2, z2, h2, run + length / n, uScale, vScale)
                        faces.add(face(mat, tool.smoothing_group.value, a0, a1, b0))
                        faces.add(face(mat, tool.smoothing_group.value, b0, a1, b1))
                    Next
                    x = x2 : z = z2 : h = h2 : run += length / n
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' A cross-section vertex placed at a point of the path with heading h (0 along +z).
    ''' </summary>
    Private Function corner(ByVal pv As dtxProfileClass.dtxPrfVertex, ByVal x As Double, ByVal z As Double, ByVal h As Double, ByVal run As Double, ByVal uScale As Single, ByVal vScale As Single) As mstsShapeClass.vertex
        Dim c As New mstsShapeClass.vertex
        c.x = CSng(x + pv.x * Math.Cos(h)) : c.y = pv.y : c.z = CSng(z - pv.x * Math.Sin(h))
        c.setuv(pv.u * uScale, CSng(pv.v + run * vScale))
        Return c
    End Function

    Private Function face(ByVal mat As Integer, ByVal smooth As Byte, ByVal v1 As mstsShapeClass.vertex, ByVal v2 As mstsShapeClass.vertex, ByVal v3 As mstsShapeClass.vertex) As mstsShapeClass.tsObjFace
        Dim f As New mstsShapeClass.tsObjFace
        f.materialIdx = CByte(mat) : f.smoothGroup = smooth
        f.vertex1 = v1 : f.vertex2 = v2 : f.vertex3 = v3
        Return f
    End Function

    ''' <summary>
    ''' The profile ("package.profile") that made a shape file, from the prim_state tags that
    ''' makeShape writes; "-1" when the shape names none. Reads compressed and uncompressed files.
    ''' </summary>
    Public Function readShape(ByVal filename As String) As String
        Dim data As Byte() = File.ReadAllBytes(filename)
        If data.Length > 16 AndAlso Text.Encoding.ASCII.GetString(data, 0, 8) = "SIMISA@F" Then
            Dim z(data.Length - 17) As Byte
            Array.Copy(data, 16, z, 0, z.Length)
            ZlibUncompress(z)
            data = z
        End If
        ' Labels are UTF-16 and may start at an odd offset of a binary file.
        For start As Integer = 0 To 1
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Text.Encoding.Unicode.GetString(data, start, data.Length - start), "([a-z0-9_]+\.[a-z0-9_]+):")
            If m.Success Then Return m.Groups(1).Value
        Next
        Return "-1"
    End Function

    ''' <summary>
    ''' The format of a shape file as wfClass tells it for world files: UT, CT, UB or CB.
    ''' </summary>
    Public Function getShapeFormat(ByVal filename As String) As String
        Return New wfClass().getFormat(filename)
    End Function

    ''' <summary>
    ''' One inherit pass for one profile: merges the profile that its "inherits" names
    ''' ("package.profile", or "profile" in the same package) into it. The merges themselves
    ''' wait until that profile is complete, so a chain resolves over several passes.
    ''' </summary>
    Public Sub inheritMerge(ByVal packageIdx As Integer, ByVal profileIdx As Integer)
        Dim inh As dtxProfileClass.dtxPrfProfileInherit = dtxProf.packages.package(packageIdx).profiles.profile(profileIdx).inherit
        If inh.value = "" Then Exit Sub
        Dim parentIdx As Integer = packageIdx
        If inh.package <> "" Then parentIdx = dtxProf.packages.getIndexById(inh.package)
        If parentIdx = -1 OrElse Not dtxProf.packages.package(parentIdx).profiles.exists(inh.profile) Then Exit Sub
        dtxProf.packages.package(packageIdx).profiles.profile(profileIdx).merge(dtxProf.packages.package(parentIdx).profiles.getById(inh.profile))
    End Sub

    Public Function toRad(ByVal degrees As Double) As Single
        Return degsToRads(degrees)
    End Function
#End Region
End Module
