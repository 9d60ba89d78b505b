Imports System.IO

Partial Public Module common
#Region "Settings"
    ''' <summary>
    ''' The program's settings, kept as name=value lines in settings.ini in dtxPath.
    ''' </summary>
    Public Class settingsClass
        Public mstsPaths As New mstsPathsList
        Public autoUpdateCheck As Boolean = False
        Public lastExeCheck As DateTime = DateTime.MinValue
        Public lock As Boolean = False
        Public saveRouteCacheOnExit As Boolean = True
        Public hideNonDynamicRoutes As Boolean = False
        Public wfFormat As String = ""
        Public shapeFormat As String = "CB"
        Public compressionLevel As String = "N"
        Public convertMethod As String = "T"
        Public defaultRoute As String = ""
        Public defaultProfile As String = ""

        ''' <summary>
        ''' Does nothing when settings.ini is missing, so every field keeps the default set in its
        ''' declaration. Lines are matched to fields by key, so the file's line order does not
        ''' matter except for the order of the mstsPath lines.
        ''' </summary>
        Public Sub load()
            Dim f As String = dtxPath & "settings.ini"
            If Not File.Exists(f) Then Exit Sub
            ' The list is replaced only once the file is known to exist, so after loading it holds
            ' exactly the installations named in the file.
            mstsPaths = New mstsPathsList
            For Each line As String In File.ReadAllLines(f)
                ' The line is split at its first "=", so a value may itself contain "=":
                ' "defaultRoute=a=b" gives key "defaultRoute" and value "a=b". With p > 0, lines
                ' with no "=" and lines that begin with "=" are skipped.
                Dim p As Integer = line.IndexOf("=")
                If p > 0 Then
                    Dim v As String = line.Substring(p + 1)
                    ' Keys are compared case-sensitively, and a key that matches no Case is
                    ' ignored.
                    Select Case line.Substring(0, p)
                        ' A path that appears twice is kept once, because add refuses duplicates.
                        Case "mstsPath" : mstsPaths.add(v)
                        ' This sets an index into the list without checking it against the number
                        ' of paths read.
                        Case "currentMstsPath" : mstsPaths.current = CInt(v)
                        ' CBool reads the "True"/"False" text that save writes. A value that does
                        ' not convert makes the conversion throw out of load.
                        Case "autoUpdateCheck" : autoUpdateCheck = CBool(v)
                        ' This reverses the ToBinary value that save writes, which keeps the
                        ' DateTime kind as well as its ticks.
                        Case "lastExeCheck" : lastExeCheck = DateTime.FromBinary(CLng(v))
                        Case "lock" : lock = CBool(v)
                        Case "saveRouteCacheOnExit" : saveRouteCacheOnExit = CBool(v)
                        Case "hideNonDynamicRoutes" : hideNonDynamicRoutes = CBool(v)
                        Case "wfFormat" : wfFormat = v
                        Case "shapeFormat" : shapeFormat = v
                        Case "compressionLevel" : compressionLevel = v
                        Case "convertMethod" : convertMethod = v
                        Case "defaultRoute" : defaultRoute = v
                        Case "defaultProfile" : defaultProfile = v
                    End Select
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes every field, even when it still holds its default, and rewrites the whole file on
        ''' each call.
        ''' </summary>
        Public Sub save()
            Dim s As New System.Text.StringBuilder
            ' One line is written per path, in list order, so each path keeps its index after a
            ' reload and currentMstsPath still points at the same installation.
            For i As Integer = 0 To mstsPaths.count - 1
                s.AppendLine("mstsPath=" & mstsPaths.path(i))
            Next
            s.AppendLine("currentMstsPath=" & mstsPaths.current)
            ' Concatenating a Boolean gives "True" or "False", which is the text CBool in load
            ' accepts.
            s.AppendLine("autoUpdateCheck=" & autoUpdateCheck)
            s.AppendLine("lastExeCheck=" & lastExeCheck.ToBinary)
            s.AppendLine("lock=" & lock)
            s.AppendLine("saveRouteCacheOnExit=" & saveRouteCacheOnExit)
            s.AppendLine("hideNonDynamicRoutes=" & hideNonDynamicRoutes)
            s.AppendLine("wfFormat=" & wfFormat)
            s.AppendLine("shapeFormat=" & shapeFormat)
            s.AppendLine("compressionLevel=" & compressionLevel)
            s.AppendLine("convertMethod=" & convertMethod)
            s.AppendLine("defaultRoute=" & defaultRoute)
            s.AppendLine("defaultProfile=" & defaultProfile)
            File.WriteAllText(dtxPath & "settings.ini", s.ToString)
        End Sub
    End Class

    ''' <summary>
    ''' An ordered list of installation folders with no duplicates. current is a plain index that
    ''' this class neither checks nor moves.
    ''' </summary>
    Public Class mstsPathsList
        Private paths As New List(Of String)
        Public current As Integer = 0

        ''' <summary>
        ''' False when the installation is already listed.
        ''' </summary>
        Public Function add(ByVal p As String) As Boolean
            ' List.Contains compares strings case-sensitively, so "C:\MSTS" and "c:\msts" are both
            ' kept as separate entries.
            If paths.Contains(p) Then Return False
            paths.Add(p)
            Return True
        End Function

        Public Sub delete(ByVal i As Integer)
            ' Every later path moves down one place. current is left unchanged.
            paths.RemoveAt(i)
        End Sub

        Public ReadOnly Property count() As Integer
            Get
                Return paths.Count
            End Get
        End Property

        Public ReadOnly Property path(ByVal i As Integer) As String
            Get
                ' Throws ArgumentOutOfRangeException when i is outside 0 to count - 1.
                Return paths(i)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The registered user, kept in user.dat in dtxPath.
    ''' </summary>
    Public Class userDataClass
        Public name As String = ""
        ''' <summary>
        ''' regKey and regCode stay Nothing when no user.dat has been loaded or when its line for
        ''' them is empty.
        ''' </summary>
        Public regKey As Byte()
        Public regCode As Byte()

        ''' <summary>
        ''' Reads the same three lines that save writes, in this order: name, key as hex, code as
        ''' hex. The file needs at least three lines.
        ''' </summary>
        Public Sub load()
            Dim f As String = dtxPath & "user.dat"
            If Not File.Exists(f) Then Exit Sub
            Dim l() As String = File.ReadAllLines(f)
            name = l(0)
            regKey = hexToBytes(l(1))
            regCode = hexToBytes(l(2))
        End Sub

        Public Sub save()
            ' A Nothing array is written as an empty line, and hexToBytes reads that back as
            ' Nothing, so an unregistered user round-trips unchanged.
            File.WriteAllLines(dtxPath & "user.dat", New String() {name, bytesToHex(regKey), bytesToHex(regCode)})
        End Sub

        Private Shared Function bytesToHex(ByVal b As Byte()) As String
            If b Is Nothing Then Return ""
            ' BitConverter.ToString gives "0A-FF" for the bytes 10 and 255; removing the dashes
            ' gives "0AFF".
            Return BitConverter.ToString(b).Replace("-", "")
        End Function

        Private Shared Function hexToBytes(ByVal s As String) As Byte()
            If s = "" Then Return Nothing
            ' Each pair of digits makes one byte: "0AFF" makes b(1), which has two elements. With
            ' an odd length such as "0AF", the last digit is not read.
            Dim b(s.Length \ 2 - 1) As Byte
            For i As Integer = 0 To b.Length - 1
                ' Convert.ToByte with base 16 accepts both upper- and lower-case digits.
                b(i) = Convert.ToByte(s.Substring(i * 2, 2), 16)
            Next
            Return b
        End Function
    End Class
#End Region

#Region "Names read from the installation"
    Public Class namesList
        Public name As New List(Of String)

        Public Sub add(ByVal n As String)
            name.Add(n)
        End Sub
    End Class

    Public Structure lightMatData
        Public name As String
    End Structure

    Public Class lightMatsList
        ''' <summary>
        ''' Starts as an empty array rather than Nothing, so Length is 0 and add can grow it at
        ''' once.
        ''' </summary>
        Public lightMat() As lightMatData = New lightMatData() {}

        Public Sub add(ByVal n As String)
            ' Grows the array by one element and copies the old entries on each call.
            ReDim Preserve lightMat(lightMat.Length)
            lightMat(lightMat.Length - 1).name = n
        End Sub

        ''' <summary>
        ''' The negated place of the named light material in lightmat.pal; 1 when it is not
        ''' listed.
        ''' </summary>
        Default Public ReadOnly Property index(ByVal n As String) As Integer
            Get
                ' Names are compared without regard to case through LCase, and the first match
                ' wins.
                For i As Integer = 0 To lightMat.Length - 1
                    ' The first entry gives 0, and the third gives -2.
                    If LCase(lightMat(i).name) = LCase(n) Then Return -i
                Next
                ' A match only ever gives 0 or a negative number, so 1 cannot be mistaken for a
                ' found entry.
                Return 1
            End Get
        End Property
    End Class
#End Region

#Region "Routes"
    Public Class routesStructure
        Public route() As routeData = New routeData() {}
        ''' <summary>
        ''' Set whenever add creates a route or setChanged is called; loadCache and saveCache clear
        ''' it again.
        ''' </summary>
        Public changed As Boolean = False

        Public ReadOnly Property count() As Integer
            Get
                Return route.Length
            End Get
        End Property

        Public Sub setChanged()
            changed = True
        End Sub

        ''' <summary>
        ''' Adds a route, or refreshes the one of the same installation and ID.
        ''' </summary>
        Public Function add(ByVal name As String, ByVal ID As String, ByVal filename As String, ByVal mstsPath As String, ByVal hasTsection As Boolean) As Integer
            ' A route is identified by the pair of ID and installation path, so the same ID under
            ' two installations makes two routes.
            Dim i As Integer
            For i = 0 To count - 1
                If route(i).ID = ID And route(i).mstsPath = mstsPath Then Exit For
            Next
            ' When the loop finds no match it ends with i = count. For example, with three routes
            ' and no match, i is 3, and ReDim makes four entries with the new route at index 3.
            If i = count Then
                ReDim Preserve route(i)
                ' Each new route gets its own routeData. A matched route keeps its cached
                ' tsection, tdb and world-file data, and only the five fields below are
                ' overwritten.
                route(i) = New routeData
                ' Only a new route marks the list as changed; refreshing an existing route does
                ' not.
                setChanged()
            End If
            route(i).name = name
            route(i).ID = ID
            route(i).filename = filename
            route(i).mstsPath = mstsPath
            route(i).hasTsection = hasTsection
            Return i
        End Function

        ''' <summary>
        ''' Reads the route cache (routes.dat in dtxPath): each route's tsection.dat and .tdb data
        ''' with the md5, time and size they were read at, and its world files as wfClass.getBytes
        ''' wrote them.
        ''' </summary>
        Public Sub loadCache()
            Dim f As String = dtxPath & "routes.dat"
            If Not File.Exists(f) Then Exit Sub
            Using r As New BinaryReader(File.OpenRead(f))
                ' The route count comes first. A For loop evaluates its upper bound once, so this
                ' Int32 is read a single time.
                For n As Integer = 1 To r.ReadInt32
                    ' Visual Basic evaluates arguments from left to right, so the five reads
                    ' happen in parameter order. That order matches saveCache's write order (name,
                    ' ID, filename, mstsPath, hasTsection). Reordering either the parameters or
                    ' the writes shifts every field that follows.
                    Dim k As Integer = add(r.ReadString, r.ReadString, r.ReadString, r.ReadString, r.ReadBoolean)
                    Dim rt As routeData = route(k)
                    With rt.tsectionData
                        ' md5 is length-prefixed through readBytes, followed by the ToBinary time
                        ' and the Int64 size, mirroring saveCache.
                        .md5 = readBytes(r) : .modified = DateTime.FromBinary(r.ReadInt64) : .size = r.ReadInt64
                        For i As Integer = 1 To r.ReadInt32
                            ' Nine values per path, in the order saveCache writes them. They are
                            ' appended to the route's existing list.
                            .paths.add(r.ReadInt32, r.ReadInt32, r.ReadInt32, r.ReadInt32, r.ReadInt32, r.ReadInt32, r.ReadInt32, r.ReadBoolean, r.ReadChar)
                        Next
                        For i As Integer = 1 To r.ReadInt32
                            ' sectionId is read as Int64 and comes first, followed by length,
                            ' radius and angle in the order add takes them. That differs from the
                            ' order in which sectionData declares its fields.
                            .sections.add(r.ReadInt64, r.ReadSingle, r.ReadSingle, r.ReadSingle, r.ReadBoolean, r.ReadSingle, r.ReadSingle, r.ReadSingle)
                        Next
                    End With
                    With rt.tdbData
                        .md5 = readBytes(r) : .modified = DateTime.FromBinary(r.ReadInt64) : .size = r.ReadInt64
                        For i As Integer = 1 To r.ReadInt32
                            ' Thirteen values per tdb section, in the same order that saveCache
                            ' writes the sectionList fields.
                            .add(r.ReadInt32, r.ReadInt32, r.ReadInt32, r.ReadSingle, r.ReadSingle, r.ReadSingle, r.ReadString, r.ReadInt32, r.ReadInt32, r.ReadInt32, r.ReadInt32, r.ReadInt32, r.ReadInt32)
                        Next
                    End With
                    Dim wfb As Byte() = readBytes(r)
                    ' A zero-length world-file block comes back as Nothing, and then the route's
                    ' worldFiles are left as they were.
                    If wfb IsNot Nothing Then readWorldFiles(rt.worldFiles, New MemoryStream(wfb))
                Next
            End Using
            ' add has marked the list as changed for every route it created during the read. That
            ' flag is cleared here because the list now matches the file.
            changed = False
        End Sub

        Public Sub saveCache()
            ' When the setting is off, nothing is written and changed keeps its value.
            If Not settings.saveRouteCacheOnExit Then Exit Sub
            ' FileMode.Create truncates any existing routes.dat, so the cache is always rewritten
            ' in full.
            Using w As New BinaryWriter(File.Open(dtxPath & "routes.dat", FileMode.Create))
                w.Write(count)
                For Each rt As routeData In route
                    w.Write(rt.name) : w.Write(rt.ID) : w.Write(rt.filename) : w.Write(rt.mstsPath) : w.Write(rt.hasTsection)
                    With rt.tsectionData
                        ' md5 goes through writeBytes so that a Nothing hash is stored as length
                        ' 0.
                        writeBytes(w, .md5) : w.Write(.modified.ToBinary) : w.Write(.size)
                        w.Write(.paths.count)
                        For Each p As pathData In .paths.path
                            w.Write(p.pathId) : w.Write(p.sections) : w.Write(p.section1) : w.Write(p.section2) : w.Write(p.section3)
                            w.Write(p.section4) : w.Write(p.section5) : w.Write(p.verified) : w.Write(p.flag)
                        Next
                        w.Write(.sections.count)
                        For Each s As sectionData In .sections.section
                            w.Write(s.sectionId) : w.Write(s.length) : w.Write(s.radius) : w.Write(s.angle)
                            w.Write(s.isCurve) : w.Write(s.x) : w.Write(s.y) : w.Write(s.z)
                        Next
                    End With
                    With rt.tdbData
                        writeBytes(w, .md5) : w.Write(.modified.ToBinary) : w.Write(.size)
                        w.Write(.count)
                        For Each s As tdbSection In .sectionList
                            w.Write(s.idx) : w.Write(s.vecTileX) : w.Write(s.vecTileY) : w.Write(s.vecX) : w.Write(s.vecY) : w.Write(s.vecZ)
                            w.Write(s.name) : w.Write(s.vecShapeId) : w.Write(s.flags) : w.Write(s.vecUid) : w.Write(s.wfNum)
                            w.Write(s.entryNum) : w.Write(s.tsRef)
                        Next
                    End With
                    ' The world files are stored as one length-prefixed block, which
                    ' readWorldFiles takes apart again on load.
                    writeBytes(w, rt.worldFiles.getBytes)
                Next
            End Using
            changed = False
        End Sub

        Private Shared Sub writeBytes(ByVal w As BinaryWriter, ByVal b As Byte())
            ' Nothing is written as length 0. readBytes turns length 0 back into Nothing, so an
            ' empty array and Nothing both load as Nothing.
            If b Is Nothing Then b = New Byte() {}
            w.Write(b.Length)
            w.Write(b)
        End Sub

        Private Shared Function readBytes(ByVal r As BinaryReader) As Byte()
            Dim b As Byte() = r.ReadBytes(r.ReadInt32)
            If b.Length = 0 Then Return Nothing
            Return b
        End Function

        ''' <summary>
        ''' One record as writeByteToken writes it, without a label: its id and its data.
        ''' </summary>
        Private Shared Function readRecord(ByVal m As Stream, ByRef id As Integer) As Byte()
            ' The header is 8 bytes: an Int32 id at offset 0 and an Int32 length at offset 4.
            Dim b(7) As Byte
            m.Read(b, 0, 8)
            id = BitConverter.ToInt32(b, 0)
            ' The stored length counts one byte before the data, which the next line skips. For
            ' example, a length of 5 gives 4 data bytes, and the whole record spans 8 + 5 = 13
            ' bytes, leaving the stream at the start of the next record.
            Dim data(BitConverter.ToInt32(b, 4) - 2) As Byte
            m.ReadByte()
            m.Read(data, 0, data.Length)
            Return data
        End Function

        ''' <summary>
        ''' Reads back what wfClass.getBytes wrote: a record 19 per world file holding its size
        ''' (11), time (10), md5 (21) and the rest (20).
        ''' </summary>
        Private Shared Sub readWorldFiles(ByVal wf As wfClass, ByVal m As MemoryStream)
            ' The world-file set is reset before any entries are appended.
            wf.init()
            Dim id As Integer
            ' Each outer record becomes one new world-file entry. Its own id is not checked.
            While m.Position < m.Length
                Dim rec As New MemoryStream(readRecord(m, id))
                ' The new entry goes at index wf.count, growing the array by one.
                Dim i As Integer = wf.count
                ReDim Preserve wf.worldFiles(i)
                With wf.worldFiles(i)
                    ' Inner records are read until the outer record's bytes run out. An inner id
                    ' that matches no Case is simply passed over, because readRecord has already
                    ' consumed it.
                    While rec.Position < rec.Length
                        Dim d As Byte() = readRecord(rec, id)
                        Select Case id
                            ' Only the first four bytes are used, read as a UInt32.
                            Case &HB : .filesize = BitConverter.ToUInt32(d, 0)
                            ' The time is stored as an Int64 ToBinary value.
                            Case &HA : .modified = DateTime.FromBinary(BitConverter.ToInt64(d, 0))
                            Case &H15 : .fileMd5 = d
                            Case &H14
                                ' The payload holds, in order: tileX and tileY; four
                                ' length-prefixed UTF-16 strings; hasDynamic; one UInt32 that is
                                ' read and dropped; an Int32 length; and that many bytes of data.
                                Dim r As New BinaryReader(New MemoryStream(d))
                                .tileX = r.ReadInt32 : .tileY = r.ReadInt32
                                .format = readText(r) : .wfLtext = readText(r) : .filename = readText(r) : .shortfile = readText(r)
                                .hasDynamic = r.ReadBoolean
                                r.ReadUInt32()
                                .length = r.ReadInt32
                                .data = r.ReadBytes(.length)
                                ' createIndex runs only after data and length are set, because it
                                ' is given the loaded bytes.
                                .hasLoaded = True
                                .createIndex()
                        End Select
                    End While
                End With
            End While
        End Sub

        Private Shared Function readText(ByVal r As BinaryReader) As String
            ' An Int32 byte count followed by little-endian UTF-16 bytes, so "AB" is stored with a
            ' count of 4.
            Return System.Text.Encoding.Unicode.GetString(r.ReadBytes(r.ReadInt32))
        End Function
    End Class

    Public Class routeData
        Public name As String = ""
        Public ID As String = ""
        Public filename As String = ""
        Public mstsPath As String = ""
        Public hasTsection As Boolean
        Public tsectionData As New tsectionStructure
        Public tdbData As New tdbStructure
        Public worldFiles As New wfClass
        ''' <summary>
        ''' Not written to routes.dat by saveCache, so it is empty after loadCache.
        ''' </summary>
        Public shapesTable As New shapesTableStructure
    End Class

    Public Class tsectionStructure
        Public md5 As Byte()
        Public modified As DateTime
        Public size As Long
        Public paths As New pathsStructure
        Public sections As New sectionsStructure
    End Class

    Public Structure pathData
        Public pathId As Integer
        Public sections As Integer
        Public section1 As Integer
        Public section2 As Integer
        Public section3 As Integer
        Public section4 As Integer
        Public section5 As Integer
        Public verified As Boolean
        Public flag As Char
    End Structure

    Public Class pathsStructure
        Public path() As pathData = New pathData() {}

        Public Sub clear()
            path = New pathData() {}
        End Sub

        Public ReadOnly Property count() As Integer
            Get
                Return path.Length
            End Get
        End Property

        Public Sub add(ByVal pathId As Integer, ByVal sections As Integer, ByVal section1 As Integer, ByVal section2 As Integer, ByVal section3 As Integer, ByVal section4 As Integer, ByVal section5 As Integer, ByVal verified As Boolean, ByVal flag As Char)
            Dim i As Integer = count
            ' Each add grows the array by one and copies the existing entries.
            ReDim Preserve path(i)
            path(i).pathId = pathId
            path(i).sections = sections
            path(i).section1 = section1
            path(i).section2 = section2
            path(i).section3 = section3
            path(i).section4 = section4
            path(i).section5 = section5
            path(i).verified = verified
            path(i).flag = flag
        End Sub
    End Class

    Public Structure sectionData
        Public sectionId As Long
        Public angle As Single
        Public length As Single
        Public radius As Single
        Public isCurve As Boolean
        Public x As Single
        Public y As Single
        Public z As Single
    End Structure

    Public Class sectionsStructure
        Public section() As sectionData = New sectionData() {}

        Public Sub clear()
            section = New sectionData() {}
        End Sub

        Public ReadOnly Property count() As Integer
            Get
                Return section.Length
            End Get
        End Property

        ''' <summary>
        ''' When the caller gives no position, x, y and z default to Single.MaxValue. The parameters
        ''' come in the order length, radius, angle, which differs from the order of the fields.
        ''' </summary>
        Public Sub add(ByVal sectionId As Long, ByVal length As Single, ByVal radius As Single, ByVal angle As Single, Optional ByVal isCurve As Boolean = False, Optional ByVal x As Single = Single.MaxValue, Optional ByVal y As Single = Single.MaxValue, Optional ByVal z As Single = Single.MaxValue)
            Dim i As Integer = count
            ReDim Preserve section(i)
            section(i).sectionId = sectionId
            section(i).angle = angle
            section(i).length = length
            section(i).radius = radius
            section(i).isCurve = isCurve
            section(i).x = x
            section(i).y = y
            section(i).z = z
        End Sub
    End Class

    Public Structure tdbSection
        Public idx As Integer
        Public vecTileX As Integer
        Public vecTileY As Integer
        Public vecX As Single
        Public vecY As Single
        Public vecZ As Single
        Public name As String
        Public vecShapeId As Integer
        Public flags As Integer
        Public vecUid As Integer
        Public wfNum As Integer
        Public entryNum As Integer
        Public tsRef As Integer
    End Structure

    Public Class tdbStructure
        Public md5 As Byte()
        Public modified As DateTime
        Public size As Long
        Public sectionList() As tdbSection = New tdbSection() {}

        Public Sub clear()
            sectionList = New tdbSection() {}
        End Sub

        Public ReadOnly Property count() As Integer
            Get
                Return sectionList.Length
            End Get
        End Property

        Public Sub add(ByVal idx As Integer, ByVal tileX As Integer, ByVal tileY As Integer, ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal name As String, ByVal shapeId As Integer, ByVal flags As Integer, ByVal uid As Integer, ByVal wfNum As Integer, ByVal entryNum As Integer, ByVal tsRef As Integer)
            Dim i As Integer = count
            ReDim Preserve sectionList(i)
            With sectionList(i)
                .idx = idx : .vecTileX = tileX : .vecTileY = tileY
                .vecX = x : .vecY = y : .vecZ = z : .name = name
                .vecShapeId = shapeId : .flags = flags : .vecUid = uid
                .wfNum = wfNum : .entryNum = entryNum : .tsRef = tsRef
            End With
        End Sub
    End Class

    Public Structure shapeData
        Public type As String
        Public shapeFormat As String
        Public listIdx As Integer
        Public wfNum As Integer
        Public entryNum As Integer
        Public shapeId As Integer
        Public uid As Integer
        Public wfile As String
        Public tdbIdx As Integer
        Public tileX As Integer
        Public tileY As Integer
        Public profile As String
        Public sections As Integer
        Public filesize As Long
    End Structure

    Public Class shapesTableStructure
        Public shape() As shapeData = New shapeData() {}

        Public Sub clear()
            shape = New shapeData() {}
        End Sub

        Public ReadOnly Property count() As Integer
            Get
                Return shape.Length
            End Get
        End Property

        Public Sub add(ByVal type As String, ByVal shapeFormat As String, ByVal listIdx As Integer, ByVal wfNum As Integer, ByVal entryNum As Integer, ByVal shapeId As Integer, ByVal uid As Integer, ByVal wfile As String, ByVal tdbIdx As Integer, ByVal tileX As Integer, ByVal tileY As Integer, ByVal profile As String, ByVal sections As Integer, ByVal filesize As Long)
            Dim i As Integer = count
            ReDim Preserve shape(i)
            With shape(i)
                .type = type : .shapeFormat = shapeFormat : .listIdx = listIdx
                .wfNum = wfNum : .entryNum = entryNum : .shapeId = shapeId
                .uid = uid : .wfile = wfile : .tdbIdx = tdbIdx : .tileX = tileX
                .tileY = tileY : .profile = profile : .sections = sections : .filesize = filesize
            End With
        End Sub
    End Class
#End Region

#Region "Shape paths"
    ''' <summary>
    ''' A profile vertex: its point and its texture point.
    ''' </summary>
    Public Structure dtxvector
        Public point As shapeClass.xyzStruct
        Public uvpoint As shapeClass.uvStruct
    End Structure

    ''' <summary>
    ''' The track paths that makeShape builds a shape along, each a row of sections.
    ''' </summary>
    Public Structure shapePaths
        ''' <summary>
        ''' Nothing until the first add. clear returns it to Nothing rather than to an empty array,
        ''' so readers have to check for Nothing.
        ''' </summary>
        Public path() As shapePath

        Public Sub clear()
            path = Nothing
        End Sub

        ''' <summary>
        ''' shapePaths is a Structure, so add and clear change only the variable they are called on.
        ''' Because ReDim Preserve makes a new array, a copy taken earlier keeps the old array.
        ''' </summary>
        Public Sub add(ByVal pathId As Long, ByVal x As Single, ByVal z As Single, ByVal angle As Single)
            Dim i As Integer = 0
            If path IsNot Nothing Then i = path.Length
            ReDim Preserve path(i)
            path(i).pathId = pathId
            path(i).x = x
            path(i).z = z
            path(i).angle = angle
            ' Each path gets its own section list. Without it, addSection would reach a Nothing
            ' sectionsStructure.
            path(i).sections = New sectionsStructure
        End Sub
    End Structure

    Public Structure shapePath
        Public pathId As Long
        Public x As Single
        Public z As Single
        Public angle As Single
        ''' <summary>
        ''' sectionsStructure is a class, so copies of a shapePath share one list, and addSection
        ''' called on a copy still adds to the original path.
        ''' </summary>
        Public sections As sectionsStructure

        Public Sub addSection(ByVal sectionId As Long, ByVal length As Single, ByVal radius As Single, ByVal angle As Single)
            ' A section counts as a curve exactly when its radius is non-zero; straight sections
            ' are given radius 0.
            sections.add(sectionId, length, radius, angle, radius <> 0)
        End Sub
    End Structure
#End Region
End Module
