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

#Region "Later issues"
    Public Function makeShape(ByVal profile As String, ByVal paths As shapePaths, ByVal shapeName As String, ByVal folder As String, ByVal writeSd As Boolean) As Boolean
        Throw New NotImplementedException("Convert, Restore, Rebuild and the sample shapes")
    End Function

    Public Function readShape(ByVal filename As String) As String
        Throw New NotImplementedException("Pick a route: the dynamic-track list, its tools, the data viewer and the route cache")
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
