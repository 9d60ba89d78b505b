' Keeps in-memory lists of profile indexes, files and packages, and saves and loads each package's
' hidden flag, access key and per-profile hidden flags in a compressed binary file under
' dtxPath\profiles. saveSettings builds nested tokens with writeByteToken, hashes and compresses
' the result, and writes it after a fixed header. loadSettings reverses those steps: it checks
' sizes and hash, then walks the tokens in order and applies values to packages already held in
' dtxProf. The last container token seen decides whether an id or hidden value belongs to a
' package or to a profile. The tokens module keeps a name-to-id registry that init must fill
' before its write helpers can turn names into ids, and most collections here grow one slot per
' add, with count reporting 0 while the array is Nothing.
Imports System.IO
Imports System.Threading

Partial Public Class dtxProfileClass
#Region "Structures"
    Public Structure dtxPrfProfileIndex
        Public item() As dtxPrfProfileIndexItem
        ''' <summary>
        ''' Appends at position count: with an empty index count is 0, so ReDim creates item(0);
        ''' with three entries it creates item(3) and keeps the first three.
        ''' </summary>
        Function add(ByVal id As String, ByVal setNum As Short, ByVal prfNum As Short) As Boolean
            Dim index As Integer = count
            ReDim Preserve item(index)
            item(index).Id = id
            item(index).setNum = setNum
            item(index).prfNum = prfNum
        End Function
        ReadOnly Property count() As Integer
            Get
                Try
                    ' item.Length throws while item is Nothing, so the Catch turns the empty state
                    ' into 0, which lets add and loops start from an unallocated array.
                    count = item.Length
                Catch
                    count = 0
                End Try
            End Get
        End Property
        Function clear()
            ' Dropping the array makes count return 0 again, so the next add starts at item(0).
            item = Nothing
        End Function
    End Structure
    Structure dtxPrfProfileIndexItem
        Public Id As String
        Public setNum As Short
        Public prfNum As Short
        Sub clear()
            ' Id is a String, so it receives the text "-1"; all three fields are marked unset the
            ' same way.
            Id = -1
            setNum = -1
            prfNum = -1
        End Sub
    End Structure
    Public Structure dtxProfileFile
        Public filename As String
        Public file As String
        Public isPackage As Boolean
    End Structure
    Public Structure dtxprofileFiles
        Public file() As dtxProfileFile
        ''' <summary>
        ''' addPackage and addPlain differ only in the isPackage flag; both grow file by one slot at
        ''' index count.
        ''' </summary>
        Sub addPackage(ByVal fname As String, ByVal fstr As String)
            Dim fid As Integer
            fid = count
            ReDim Preserve file(fid)
            file(fid).filename = fname
            file(fid).file = fstr
            file(fid).isPackage = True
        End Sub
        Sub addPlain(ByVal fname As String, ByVal fstr As String)
            Dim fid As Integer
            fid = count
            ReDim Preserve file(fid)
            file(fid).filename = fname
            file(fid).file = fstr
            file(fid).isPackage = False
        End Sub
        ReadOnly Property count() As Integer
            Get
                Try
                    count = file.Length
                Catch
                    count = 0
                End Try
            End Get
        End Property
    End Structure
    Partial Public Structure dtxPrfPackages
        Public package() As dtxPrfPackage
        ''' <summary>
        ''' Returns the first package whose name matches; with no match it returns a newly created
        ''' package rather than signalling failure, so callers tell absence apart only by that
        ''' package's fields.
        ''' </summary>
        Function getByName(ByVal name As String) As dtxPrfPackage
            Dim p As Integer
            For p = 0 To count - 1
                If package(p).name = name Then Return package(p)
            Next
            Dim pkg As New dtxPrfPackage
            Return pkg
        End Function
        Function getById(ByVal id As String) As dtxPrfPackage
            Dim p As Integer
            For p = 0 To count - 1
                If package(p).id = id Then Return package(p)
            Next
            Dim pkg As New dtxPrfPackage
            Return pkg
        End Function
        ''' <summary>
        ''' Saves only packages flagged modified and keeps going after a failure. The result stays
        ''' True unless a save fails, and the flag is cleared only on success, so a failed package
        ''' is tried again on the next call.
        ''' </summary>
        Function save() As Boolean
            Dim p As Integer
            save = True
            For p = 0 To count - 1
                If package(p).modified Then
                    If package(p).save() = False Then
                        save = False
                        MsgBox("Unable to save package " + package(p).id + ".dpp")
                    Else
                        package(p).modified = False
                    End If
                End If
            Next
        End Function
        Function saveSettings()
            Dim membuf() As Byte
            Dim p, pi As Integer
            Dim packagebuf() As Byte
            Dim buf() As Byte
            Dim tokenbuf() As Byte
            Dim profilebuf() As Byte

            Dim md5buf() As Byte
            Dim md5len As Long
            Dim zipcnt As Long
            Dim fs As Stream
            For p = 0 To count - 1
                ' Reset for every package so one package's profile records are not carried into
                ' the next package's list token.
                packagebuf = Nothing
                ' Token 4 carries the package id, and token 41 its hidden flag, at the start of
                ' the package record.
                tokenbuf = writeByteToken(4, wrapStringToBytes(package(p).id), -1, "")
                appendBytes(tokenbuf, writeByteToken(41, booleanToByte(package(p).hidden), -1, ""))
                ' access_key.Length throws when no key is set; the empty Catch then leaves token
                ' 42 out. A key of any other length is also left out, so loadSettings can read the
                ' key as a fixed DTXPRF_TOKEN_PARTS bytes.
                Try
                    If package(p).access_key.Length = DTXPRF_TOKEN_PARTS Then
                        appendBytes(tokenbuf, writeByteToken(42, package(p).access, -1, ""))
                    End If
                Catch
                End Try
                ' Each profile becomes a token 40 record holding its own id (4) and hidden flag
                ' (41), collected in packagebuf.
                For pi = 0 To package(p).profiles.count - 1
                    profilebuf = writeByteToken(4, wrapStringToBytes(package(p).profiles.profile(pi).id), -1, "")
                    appendBytes(profilebuf, writeByteToken(41, booleanToByte(package(p).profiles.profile(pi).hidden), -1, ""))
                    appendBytes(packagebuf, writeByteToken(40, profilebuf, -1, ""))
                Next
                ' The profile list token 39 carries the profile count, and loadSettings reads it
                ' as an extra 4 bytes after the token header.
                appendBytes(tokenbuf, writeByteToken(39, packagebuf, package(p).profiles.count, ""))
                ' Token 38 wraps one whole package record and is appended to membuf, in package
                ' order.
                appendBytes(membuf, writeByteToken(38, tokenbuf, -1, ""))
            Next

            ' The outer token 37 carries the package count, which loadSettings reads as 4 bytes
            ' after the header.
            appendBytes(buf, writeByteToken(37, membuf, count, ""))
            ' Hash and length are taken from the uncompressed bytes, because loadSettings sizes
            ' its buffer from that length and checks the hash after decompressing.
            md5buf = MD5hash(buf)
            md5len = buf.Length
            ' ZlibCompress returns the compressed length, and buf is trimmed to it before writing,
            ' so only compressed bytes reach the file.
            zipcnt = ZlibCompress(buf)
            ReDim Preserve buf(zipcnt - 1)

            ' FileMode.Create replaces any existing packages.dat.
            fs = File.Open(dtxPath + "\profiles\packages.dat", FileMode.Create, FileAccess.Write)
            ' Layout: two marker bytes and the six bytes of "DTX_PS" fill offsets 0 to 7, the
            ' uncompressed length sits at 8, the compressed length at 12, then the data, then the
            ' hash. A 300-byte stream compressed to 120 bytes gives a file of 8+4+4+120 bytes plus
            ' DTXPRF_TOKEN_PARTS.
            fs.WriteByte(&HFF)
            fs.WriteByte(&HFE)
            fs.Write(asciiToBytes("DTX_PS"), 0, 6)
            fs.Write(uint32ToBytes(md5len), 0, 4)
            fs.Write(uint32ToBytes(zipcnt), 0, 4)
            fs.Write(buf, 0, buf.Length)
            ' Writes the first DTXPRF_TOKEN_PARTS bytes of the hash, the same count loadSettings
            ' reads back after the data.
            fs.Write(md5buf, 0, DTXPRF_TOKEN_PARTS)
            fs.Close()
        End Function
        Function loadSettings() As Boolean
            Dim mem As MemoryStream
            Dim s As String
            Dim buf() As Byte
            Dim token As Long
            Dim token_length As Long
            Dim data() As Byte
            Dim udata As Single
            Dim token_last As Long
            Dim i2 As Integer
            Dim zipsize As Long
            Dim result As Integer
            Dim min_seg_angle As Integer
            Dim container_token As Integer
            Dim i1 As Integer
            Dim bref As Boolean
            Dim patiallen As Long
            Dim uncompsize As Long
            Dim t As Long
            Dim val() As Byte
            Dim packageCount As Object
            Dim profileCount As Object

            ' read individual entries
            Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-GB")

            Dim ifilename As String = dtxPath & "\profiles\packages.dat"
            ' With no file the function ends without a Return, so it yields False.
            If File.Exists(ifilename) Then
                Dim fs As FileStream = File.OpenRead(ifilename)
                Dim data1(3) As Byte
                Dim data2(3) As Byte
                ' Jumps over the eight marker and name bytes to the two length fields written by
                ' saveSettings.
                fs.Position = 8
                fs.Read(data1, 0, 4)
                fs.Read(data2, 0, 4)

                uncompsize = cvLong(data1)
                zipsize = cvLong(data2)
                mem = New MemoryStream
                ' buf gets the uncompressed size and also serves as the decompression target. With
                ' uncompsize 300 and zipsize 120, 120 bytes are read into a 300-byte buffer; a
                ' zipsize above 300 is rejected before reading.
                ReDim buf(uncompsize - 1)
                If zipsize > buf.Length Then
                    fs.Close()
                    Return False
                End If
                fs.Read(buf, 0, zipsize)
                ' ZlibUncompress returns the decompressed length, which must equal the header's
                ' value, or the load fails.
                t = ZlibUncompress(buf)
                ReDim Preserve buf(t - 1)
                If t <> uncompsize Then
                    MsgBox("Settings file decompression error")
                    fs.Close()
                    Return False
                End If
                Dim md5hash1(DTXPRF_TOKEN_PARTS - 1) As Byte
                ' The hash sits right after the compressed data and is compared with a hash of the
                ' decompressed bytes, in the same order saveSettings used.
                fs.Read(md5hash1, 0, DTXPRF_TOKEN_PARTS)
                If compareBytes(md5hash1, MD5hash(buf)) = False Then
                    MsgBox("Settings file checksum error")
                    fs.Close()
                    Return False
                End If
                fs.Close()
                mem.Position = 0
                ' The verified bytes are copied into a MemoryStream and rewound so the token loop
                ' reads from offset 0.
                mem.Write(buf, 0, buf.Length)
                mem.Position = 0

                ' -1 means no record has been opened yet and no package (i1) or profile (i2) is
                ' selected.
                container_token = -1
                udata = 0
                min_seg_angle = -1
                token_last = -1
                result = -1

                bref = False
                frm.progress.Minimum = 0
                frm.progress.Value = 0
                i1 = -1
                i2 = -1
                ' Runs while at least two bytes remain; a single trailing byte is ignored.
                While mem.Position < mem.Length - 1

                    ' Each token starts with a 4-byte id, a 4-byte length and one more byte that
                    ' is read and discarded. The cases below size their payloads themselves rather
                    ' than using token_length.
                    buf = New Byte(3) {}
                    mem.Read(buf, 0, 4)
                    data = New Byte(3) {}
                    mem.Read(data, 0, 4)
                    mem.ReadByte()
                    token = cvLong(buf)
                    token_length = cvLong(data)
                    Select Case token
                        ' An id carries its own 4-byte length and then that many bytes. Under a
                        ' package record it selects the package index. Under a profile record it
                        ' selects the profile within the current package, but only once a package
                        ' was found.
                        Case 4
                            data = New Byte(3) {}
                            mem.Read(data, 0, 4)
                            patiallen = cvLong(data)
                            val = New Byte(patiallen - 1) {}
                            mem.Read(val, 0, patiallen)
                            s = getStringFromBytes(val)
                            Select Case container_token
                                Case 38
                                    ' The -1 checks below treat -1 as not found, so values for an
                                    ' unknown package are read and skipped.
                                    i1 = dtxProf.packages.getIndexById(s)
                                Case 40
                                    If i1 <> -1 Then
                                        i2 = dtxProf.packages.package(i1).profiles.getIndexById(s)
                                    End If
                                Case 39
                            End Select
                        Case 37
                            ' Each record sets container_token to its own number. The id and hidden
                            ' cases compare it with 38 and 40 to tell a package's values from a
                            ' profile's.
                            container_token = 37
                            data = New Byte(3) {}
                            mem.Read(data, 0, 4)
                            packageCount = cvLong(data)
                        Case 38
                            ' A new package record clears both indexes, so its hidden flag or key
                            ' cannot land on the previous package before its own id is read.
                            container_token = 38
                            i1 = -1
                            i2 = -1
                        Case 39
                            container_token = 39
                            data = New Byte(3) {}
                            mem.Read(data, 0, 4)
                            profileCount = cvLong(data)
                        Case 40
                            container_token = 40
                            ' Only the profile index is cleared; i1 stays so the next id is looked
                            ' up inside the enclosing package.
                            i2 = -1
                        Case 42
                            ' The key has no length prefix and is always DTXPRF_TOKEN_PARTS bytes,
                            ' matching the length check in saveSettings.
                            val = New Byte(DTXPRF_TOKEN_PARTS - 1) {}
                            mem.Read(val, 0, DTXPRF_TOKEN_PARTS)
                            If i1 <> -1 Then
                                dtxProf.packages.package(i1).access_key = val
                            End If
                        Case 41
                            ' Only one byte is read; ToBoolean gives True for any nonzero byte.
                            val = New Byte(1) {}
                            mem.Read(val, 0, 1)
                            Select Case container_token
                                Case 38
                                    If Not (i1 = -1) Then
                                        dtxProf.packages.package(i1).hidden = BitConverter.ToBoolean(val, 0)
                                    End If
                                Case 40
                                    If Not (i1 = -1) And Not (i2 = -1) Then
                                        dtxProf.packages.package(i1).profiles.profile(i2).hidden = BitConverter.ToBoolean(val, 0)
                                    End If
                                Case 39
                            End Select
                        Case Else
                            ' An unknown token aborts the whole load and names the previous token.
                            ' Values applied before that point stay in place.
                            MsgBox("Unknown token " + CStr(token) + " in packages.dat.  Last token=" + CStr(token_last))
                            Return False
                    End Select
                    token_last = token
                End While
                Return True
            End If
        End Function
        ''' <summary>
        ''' True only when every package reports ismerged; with no packages it stays True.
        ''' </summary>
        ReadOnly Property ismerged() As Boolean
            Get
                Dim p As Integer
                ismerged = True
                For p = 0 To count - 1
                    If package(p).ismerged = False Then
                        ismerged = False
                    End If
                Next
            End Get
        End Property
        ''' <summary>
        ''' True as soon as any package is flagged modified; with no packages it is False.
        ''' </summary>
        ReadOnly Property isModified() As Boolean
            Get
                Dim p As Integer
                isModified = False
                For p = 0 To count - 1
                    If package(p).modified Then
                        isModified = True
                    End If
                Next
            End Get
        End Property
    End Structure
#End Region
End Class
Module tokens
    ''' <summary>
    ''' Shared registry that init fills and that the write helpers use to turn names into ids.
    ''' </summary>
    Public dtxPrfTokens As dtxPrfProfileTokens
    Public Structure dtxPrfProfileToken
        Public name As String
        Public id As Integer
        Public type As Char
        Function toBytes() As Byte()
            ' The id becomes the 4-byte token code that the write helpers put at the start of each
            ' token.
            toBytes = integerToBytes(id)
        End Function
    End Structure
    Public Structure dtxPrfProfileTokens
        Public tokens() As dtxPrfProfileToken
        Sub add(ByVal name As String, ByVal id As Integer, ByVal type As Char)
            Dim i As Integer
            Dim c As Integer
            c = count
            For i = 0 To count - 1
                ' A match on either the id or the name rejects the entry, and End then stops the
                ' whole program.
                If Me.tokens(i).id = id Or Me.tokens(i).name = name Then
                    MsgBox("Cannot add token " + name)
                    End
                End If
            Next
            ReDim Preserve Me.tokens(c)
            Me.tokens(c).name = name
            Me.tokens(c).type = type
            Me.tokens(c).id = id
        End Sub
        ''' <summary>
        ''' With no match nothing is assigned, so the caller gets a default token with id 0 and no
        ''' name.
        ''' </summary>
        Function getById(ByVal id As Integer) As dtxPrfProfileToken
            Dim i As Integer
            For i = 0 To count - 1
                If Me.tokens(i).id = id Then
                    getById = Me.tokens(i)
                    Exit Function
                End If
            Next
        End Function
        Sub init()
            ' Clearing first lets init run again without tripping the duplicate check in add, but
            ' every id and name in this list must stay unique or startup ends the program.
            tokens = Nothing
            add("ProfileFile", 250, "C")
            add("EOF", 254, "M")
            add("ProfileSets", 1, "C")
            add("ProfileSet", 2, "C")
            add("Profiles", 3, "C")
            add("Profile", 4, "C")
            add("ProfileName", 5, "S")
            add("SetSupportUrl", 6, "S")
            add("Materials", 7, "C")
            add("Material", 8, "C")
            add("MaterialFilename", 9, "S")
            add("MaterialShader", 10, "S")
            add("MaterialFilter", 11, "S")
            add("MaterialBias", 12, "s")
            add("MaterialLighting", 13, "S")
            add("MaterialATM", 14, "S")
            add("MaterialZBM", 15, "S")
            add("MaterialuScale", 16, "s")
            add("MaterialvScale", 17, "s")
            add("MaterialuOffset", 18, "s")
            add("MaterialvOffset", 19, "s")
            add("ProfileId", 21, "S")
            add("ProfileOwner", 22, "S")
            add("ProfileInheritId", 23, "S")
            add("SetType", 24, "b")
            add("ProfileGauge", 25, "s")
            add("ObjectMinSegAngle", 26, "s")
            add("ObjectMaxSegAngle", 27, "s")
            add("ObjectMinSegLength", 28, "s")
            add("ObjectMaxSegLength", 29, "s")
            add("MaterialsList", 30, "C")
            add("MaterialsListItem", 31, "C")
            add("VariablesListOverrideData", 33, "S")
            add("VariablesList", 34, "C")
            add("VariablesListItem", 35, "C")
            add("VariablesListData", 36, "S")
            add("Lods", 37, "C")
            add("Lod", 38, "C")
            add("LodDistance", 39, "I")
            add("LodDegrade", 40, "I")
            add("SubObjects", 41, "C")
            add("SubObject", 42, "C")
            add("SubObjectId", 43, "I")
            add("Objects", 44, "C")
            add("Object", 45, "C")
            add("Parts", 46, "C")
            add("Part", 47, "C")
            add("PartText", 50, "S")
            add("SetName", 51, "S")
            add("ObjectName", 52, "S")
            add("PartName", 53, "S")
            add("PartType", 54, "S")
            add("Length", 55, "I")
            add("Variables", 56, "C")
            add("Variable", 57, "C")
            add("OriginalText", 58, "S")
            add("Points", 59, "C")
            add("Point", 60, "p")
            add("UVPoints", 61, "C")
            add("UVPoint", 62, "u")
            add("UpdateUrls", 63, "C")
            add("UpdateUrl", 64, "S")
            add("Version", 65, "I")
            add("CMPData", 66, "C")
            add("VariableName", 67, "S")
            add("MaterialName", 68, "S")
            add("ProfileSetName", 69, "S")
            add("VariablesListName", 70, "S")
            add("VariableData", 72, "S")
            add("ProfileMinSegAngle", 73, "s")
            add("ProfileMaxSegAngle", 74, "s")
            add("ProfileMinSegLength", 75, "s")
            add("ProfileMaxSegLength", 76, "s")
            add("MaterialsListName", 77, "S")
            add("MaterialsListInheritId", 78, "S")
            add("VariablesListInheritId", 79, "S")
            add("MaterialsListOverrideFilename", 80, "S")
            add("MaterialsListOverrideShader", 81, "S")
            add("MaterialsListOverrideFilter", 82, "S")
            add("MaterialsListOverrideBias", 83, "s")
            add("MaterialsListOverrideLighting", 84, "S")
            add("MaterialsListOverrideATM", 85, "S")
            add("MaterialsListOverrideZBM", 86, "S")
            add("MaterialsListOverrideuScale", 87, "s")
            add("MaterialsListOverridevScale", 88, "s")
            add("MaterialsListOverrideuOffset", 89, "s")
            add("MaterialsListOverridevOffset", 90, "s")
            add("DefaultProfileId", 91, "S")
            add("SetGauge", 92, "s")
            add("SetOwner", 93, "S")
            add("ProfileType", 94, "b")
        End Sub
        ReadOnly Property count() As Integer
            Get
                Try
                    ' Same pattern as the other count properties: Nothing makes Length throw, and
                    ' the Catch reports 0.
                    count = tokens.Length
                Catch
                    count = 0
                End Try
            End Get
        End Property
        Function getBinaryToken(ByVal name As String) As Byte()
            Dim i As Integer
            For i = 0 To count - 1
                ' Linear search by name. An unknown name only shows a message, and the function
                ' then returns Nothing.
                If tokens(i).name = name Then
                    Return tokens(i).toBytes()
                End If
            Next
            MsgBox("Unknown token " + name)
        End Function
        ''' <summary>
        ''' Writes only the 4-byte id and 4-byte length; the caller must then write exactly length
        ''' payload bytes.
        ''' </summary>
        Function writeToken(ByRef mem As MemoryStream, ByVal tokenname As String, ByVal length As UInt32)
            mem.Write(getBinaryToken(tokenname), 0, 4)
            mem.Write(BitConverter.GetBytes(length), 0, 4)
        End Function
        Function writeIntegerToken(ByRef mem As MemoryStream, ByVal tokenname As String, ByVal data As Integer)
            ' Zero produces no bytes at all. Any other value gives 12 bytes: id, a length of 4,
            ' and the value.
            If data <> 0 Then
                Try
                    mem.Write(getBinaryToken(tokenname), 0, 4)
                    mem.Write(integerToBytes(4), 0, 4)
                    mem.Write(BitConverter.GetBytes(data), 0, 4)
                Catch
                    MsgBox("Error writing integer token " + tokenname + "=" + CStr(data))
                End Try
            End If
        End Function
        Function writeUint16Token(ByRef mem As MemoryStream, ByVal tokenname As String, ByVal data As UInt16)
            ' Unlike the short variant, zero is written too, giving 10 bytes: id, a length of 2,
            ' and two value bytes.
            Try
                mem.Write(getBinaryToken(tokenname), 0, 4)
                mem.Write(integerToBytes(2), 0, 4)
                mem.Write(BitConverter.GetBytes(data), 0, 2)
            Catch
                MsgBox("Error writing uint16 token " + tokenname + "=" + data.ToString)
            End Try
        End Function
        Function writeUint32Token(ByRef mem As MemoryStream, ByVal tokenname As String, ByVal data As UInt32)
            Try
                mem.Write(getBinaryToken(tokenname), 0, 4)
                mem.Write(integerToBytes(4), 0, 4)
                mem.Write(BitConverter.GetBytes(data), 0, 4)
            Catch
                MsgBox("Error writing uint32 token " + tokenname + "=" + data.ToString)
            End Try
        End Function
        Function writeShortToken(ByRef mem As MemoryStream, ByVal tokenname As String, ByVal data As Short)
            ' Skipped for zero; otherwise 10 bytes: id, a length of 2, and two value bytes.
            If data <> 0 Then
                Try
                    mem.Write(getBinaryToken(tokenname), 0, 4)
                    mem.Write(integerToBytes(2), 0, 4)
                    mem.Write(BitConverter.GetBytes(data), 0, 2)
                Catch
                    MsgBox("Error writing short token " + tokenname + "=" + CStr(data))
                End Try
            End If
        End Function
        Function writeSingleToken(ByRef mem As MemoryStream, ByVal tokenname As String, ByVal data As Single)
            ' Skipped for 0.0; otherwise 12 bytes with a length of 4.
            If data <> 0 Then
                Try
                    mem.Write(getBinaryToken(tokenname), 0, 4)
                    mem.Write(integerToBytes(4), 0, 4)
                    mem.Write(BitConverter.GetBytes(data), 0, 4)
                Catch
                    MsgBox("Error writing single token " + tokenname + "=" + CStr(data))
                End Try
            End If
        End Function
        Function writeBooleanToken(ByRef mem As MemoryStream, ByVal tokenname As String, ByVal data As Boolean)
            ' Only True is written. Here the length field is a single byte, the first byte of
            ' integerToBytes(1), so the record is 6 bytes.
            If data Then
                Try
                    mem.Write(getBinaryToken(tokenname), 0, 4)
                    mem.Write(integerToBytes(1), 0, 1)
                    mem.Write(BitConverter.GetBytes(data), 0, 1)
                Catch
                    MsgBox("Error writing boolean token " + tokenname + "=" + CStr(data))
                End Try
            End If
        End Function
        Function writeVertexToken(ByRef mem As MemoryStream, ByVal tokenname As String, ByVal data As dtxvector)
            Try
                mem.Write(getBinaryToken(tokenname), 0, 4)
                ' The length field is one byte, followed by five singles (x, y, z, u, v) making 20
                ' payload bytes, 25 bytes in all.
                mem.Write(integerToBytes(20), 0, 1)
                mem.Write(singleToBytes(data.point.x), 0, 4)
                mem.Write(singleToBytes(data.point.y), 0, 4)
                mem.Write(singleToBytes(data.point.z), 0, 4)
                mem.Write(singleToBytes(data.uvpoint.u), 0, 4)
                mem.Write(singleToBytes(data.uvpoint.v), 0, 4)
            Catch
                MsgBox("Error writing vector token " + tokenname)
            End Try
        End Function
        Function writeStringToken(ByRef mem As MemoryStream, ByVal tokenname As String, ByVal data As String)
            Dim u As Integer

            ' An empty string writes nothing. Otherwise the length is the character count and each
            ' character is stored as one Asc byte, so "Rail" becomes 4+4+4 = 12 bytes.
            If data <> "" Then
                mem.Write(getBinaryToken(tokenname), 0, 4)
                mem.Write(integerToBytes(data.Length), 0, 4)
                For u = 1 To data.Length
                    mem.WriteByte(Asc(Mid(data, u, 1)))
                Next
            End If
        End Function
        Function writeByteToken(ByRef mem As MemoryStream, ByVal tokenname As String, ByVal data As Byte)
            ' Always written, zero included: 9 bytes of id, a length of 1, and the byte itself.
            mem.Write(getBinaryToken(tokenname), 0, 4)
            mem.Write(integerToBytes(1), 0, 4)
            mem.WriteByte(data)
        End Function
    End Structure
End Module
