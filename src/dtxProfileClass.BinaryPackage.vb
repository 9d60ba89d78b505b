Imports System.IO, System.Text
Imports System.Threading

Partial Public Class dtxProfileClass
    '==============================================================================================================================
#Region "loadProfilePackage - Load current version profile packages"
    '---[ Загрузить новый формат профильного пакета]-----------------------------------------------------------------------
    Function loadProfilePackage(ByVal fname As String, ByVal [file] As String) As Boolean
        ' Sets the culture of the calling thread before any parsing. It stays in effect for that
        ' thread after this function returns.
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-GB")
        Dim i, s, attr, PackCount As Integer
        Dim flag As Boolean
        Dim rval, dat As Byte()
        Dim iar, idiff, icnt As Long
        Dim dtxPackStat As Boolean
        Dim tstr, pName As String
        Dim hd As Byte()
        Dim btmp As Byte
        Dim last_token As Long
        Dim token As Integer
        Dim II, JJ As Integer
        Dim uStat As Byte
        Dim curvtx As dtxPrfVertex
        Dim ms As MemoryStream
        Dim tmpbuf, gen As Byte()
        Dim cblk As Long
        Dim oldblock As Long
        Dim uvtmp As dtxPrfVertex

        '---Инициализация структуры пакета---
        '-----------------------------------
        Dim fs As FileStream = System.IO.File.OpenRead(fname)
        ' Closed in Finally, also when a read or the decompression of a corrupt package throws.
        Dim z() As Byte
        Dim PackageMD5(DTXPRF_TOKEN_PARTS - 1) As Byte
        Try
            fs.Position = 0
            ' Or evaluates both reads, so exactly two bytes are consumed. Anything other than 255
            ' followed by 254 is handed to loadTextPackage, which gets the file name, so this
            ' stream is closed first. Finally closes it again on the way out.
            If fs.ReadByte() <> 255 Or fs.ReadByte() <> 254 Then
                fs.Close()
                Return loadTextPackage(fname, [file])
            End If

            ReDim hd(5)
            ' The six bytes after the marker must spell DTX_PP, one character per byte.
            fs.Read(hd, 0, 6)
            '-----[ Проверка это ли файл профиля DynaTrax ]--------------
            tstr = ""
            For i = 0 To 5
                tstr &= Chr(hd(i))
            Next
            If tstr <> "DTX_PP" Then
                fs.Close()
                ' Exit Function returns False, the Boolean default, and Finally still closes the
                ' stream.
                MsgBox("Invalid package header") : Exit Function
            End If
            '----------------------------------------------------------
            s = fs.Length
            i = 0
            flag = False '--- Для того, чтобы не ругалось раньше времени, что переменная не проинициализирована
            ReDim dat(DTXPRF_TOKEN_ACCESS - 1)

            '--[ Various state flags ]------
            iar = 0 : dtxPackStat = False : uStat = 0
            ' -1 means no block has been opened yet. A value token met before any block falls to
            ' its Case Else message.
            oldblock = -1
            '------------------------------

            '==============================================================================================================================
            '-----[ Unzip profile packages ]-----------------------------
            Dim b1(3), b2(3) As Byte
            Dim L1, L2 As Long
            ' Two 4-byte lengths follow the header. L1 is the size after decompression, and L2 is
            ' the number of compressed bytes that come next.
            fs.Read(b1, 0, 4)
            fs.Read(b2, 0, 4)
            L1 = cvLong(b1)
            L2 = cvLong(b2)
            ' Rejects negative sizes, compressed data larger than the buffer that will hold it (L2
            ' > L1), and compressed data longer than the rest of the file. Return inside Try still
            ' runs Finally.
            If L1 < 0 OrElse L2 < 0 OrElse L2 > L1 OrElse L2 > fs.Length - fs.Position Then fs.Close() : MsgBox("Package size error - packaged not loaded") : Return False
            ' The buffer is sized for the decompressed result. For example, with L1 = 1000 and L2
            ' = 400, the next read fills only the first 400 bytes.
            ReDim z(L1 - 1)
            fs.Read(z, 0, L2)
            ' ZlibUncompress works on z and returns a byte count, which trims z. A count other
            ' than L1 rejects the package: 998 against an L1 of 1000 fails.
            Dim zFactor As Long = ZlibUncompress(z)
            ReDim Preserve z(zFactor - 1)
            If zFactor <> L1 Then fs.Close() : MsgBox("Package decompression error - packaged not loaded") : Return False
            '=================================================================================================

            fs.Read(PackageMD5, 0, DTXPRF_TOKEN_PARTS)
        Finally
            fs.Close()
        End Try
        ' The hash is taken over the decompressed bytes, so it checks the data the token loop will
        ' read rather than the bytes on disk.
        If compareBytes(PackageMD5, common.MD5hash(z)) = False Then
            MsgBox("Package MD5 mismatch - profile package not loaded") : Return False
        End If
            ' The decompressed data is copied into a MemoryStream so the token loop can read it by
            ' position from offset 0.
            ms = New MemoryStream
            ms.Position = 0
            ms.Write(z, 0, z.Length)
            ms.Position = 0
            ' Stays -1 until block 2's ID token registers the package. All package-level tokens
            ' index the package through this number.
            currentPackageNum = -1
            Dim profName As String = ""
            Dim last_parent As Long = -1
            ' Remembered only so the unknown-token message can name the token that came before.
            last_token = -1

            While ms.Position < ms.Length
                Dim bl1(3), bl2(3) As Byte
                Dim LL1, LL2 As Long
                ms.Read(bl1, 0, 4) : ms.Read(bl2, 0, 4)
                LL1 = cvLong(bl1) : LL2 = cvLong(bl2)
                ms.ReadByte()
                '------------------------------------------------------
                Select Case LL1
                    Case 1
                        ' Tokens 1 and 2 carry no payload of their own; they only open a block for
                        ' the tokens that follow.
                        oldblock = 1
                    Case 2
                        oldblock = 2
                    Case 3
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        ' On a length that is negative or longer than the remaining data,
                        ' blockLengthValid has already shown its message, and the load jumps to
                        ' bailout.
                        If Not blockLengthValid(ms, ll) Then GoTo bailout
                        ReDim bs(ll - 1)
                        ms.Read(bs, 0, ll)
                        Dim profid As String = getStringFromBytes(bs)
                        Select Case oldblock
                            Case 2
                                ' A plain case-sensitive string comparison. For example, ID "abc"
                                ' is accepted only when fname is exactly dtxPath &
                                ' "profiles\abc.dpp".
                                If common.dtxPath & "profiles\" & profid & ".dpp" <> fname Then
                                    MsgBox("Package ID does not match filename - profile not loaded")
                                    GoTo bailout
                                End If
                                ' From here on, every package-level token addresses this entry.
                                ' The profile index is cleared until block 13 supplies an ID.
                                currentPackageNum = dtxProf.packages.add(profid & ".dpp", profid, True)
                                currentProfileNum = -1
                            Case 13
                                ' Inside a profile block, the ID token is what creates the profile
                                ' and makes it current.
                                currentProfileNum = dtxProf.packages.package(currentPackageNum).profiles.add(profid)
                                profName = profid
                            Case Else
                                ' The message is shown but loading goes on with the next token.
                                MsgBox("Unexpected ID parameter in block " & CStr(oldblock))
                        End Select

                    Case 4
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        If Not blockLengthValid(ms, ll) Then GoTo bailout
                        ReDim bs(ll - 1)
                        ms.Read(bs, 0, ll)
                        Dim nm As String = getStringFromBytes(bs)
                        ' In blocks 18, 26, 58, 52, 57 and 30, a name token is what creates the
                        ' material, part, LOD, object, draw part or tool and makes it current.
                        ' Every later token for that child depends on this one coming first: block
                        ' 18, then name, then shader.
                        Select Case oldblock
                            Case 2 : dtxProf.packages.package(currentPackageNum).name = nm
                            Case 10 : dtxProf.packages.package(currentPackageNum).owner_name = nm
                            Case 13 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).name = nm
                            Case 18 : currentMaterialNum = dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.add(nm)
                            Case 26 : currentPartNum = dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.add(nm, False)
                            Case 58 : currentLodNum = dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.add(nm)
                            ' Objects are added to the current LOD, so a LOD name must come before
                            ' them.
                            Case 52 : currentObjectNum = dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.add(nm, False)
                            Case 57 : currentDrawPartNum = dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).drawparts.add(nm, False)
                            ' A tool is added to the part made current by the last name token in
                            ' block 26.
                            Case 30 : currentToolNum = dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.add(nm, 0)
                            Case Else
                                MsgBox("Unexpected name parameter in block " & CStr(oldblock))
                        End Select

                    Case 5
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        If Not blockLengthValid(ms, ll) Then GoTo bailout
                        ReDim bs(ll - 1)
                        ms.Read(bs, 0, ll)
                        Dim nm As String = getStringFromBytes(bs)
                        Select Case oldblock
                            Case 2 : dtxProf.packages.package(currentPackageNum).support_email = nm
                            Case 10 : dtxProf.packages.package(currentPackageNum).owner_email = nm
                            Case Else : MsgBox("Unexpected email parameter in block " & CStr(oldblock))
                        End Select

                    Case 53
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        If Not blockLengthValid(ms, ll) Then GoTo bailout
                        ReDim bs(ll - 1)
                        ms.Read(bs, 0, ll)
                        ' Token 53 has no block check and always sets the parent of the current
                        ' object.
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).parent.value = getStringFromBytes(bs)

                    Case 6
                        ' Unlike the string tokens, the owner key takes its length from the
                        ' header's second value, which counts the skipped byte. An LL2 of 33 gives
                        ' 32 key bytes, and an LL2 of 1 gives an empty key.
                        Dim ll As Long = LL2 - 1
                        If Not blockLengthValid(ms, ll) Then GoTo bailout
                        Dim bk(CInt(ll - 1)) As Byte
                        ms.Read(bk, 0, CInt(ll))
                        dtxProf.packages.package(currentPackageNum).owner_key = bk

                    Case 7
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        If Not blockLengthValid(ms, ll) Then GoTo bailout
                        ReDim bs(ll - 1)
                        ms.Read(bs, 0, ll)
                        Dim nm As String = getStringFromBytes(bs)
                        Select Case oldblock
                            Case 2 : dtxProf.packages.package(currentPackageNum).support_url = nm
                            ' Each URL token inside block 11 adds one more update URL instead of
                            ' replacing the last.
                            Case 11 : dtxProf.packages.package(currentPackageNum).update_urls.add(nm)
                            Case Else : MsgBox("Unexpected url parameter in block " & CStr(oldblock))
                        End Select

                    Case 8
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim f As Single = BitConverter.ToSingle(bs, 0)
                        ' The gauge is not checked against oldblock and always goes to the current
                        ' package.
                        dtxProf.packages.package(currentPackageNum).gauge = f

                    Case 10
                        oldblock = 10

                    Case 11
                        Dim bs(3) As Byte
                        ' The four-byte value that follows this block number is read only to move
                        ' past it.
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        oldblock = 11

                    Case 9
                        '-- Get next token
                        Dim curtk As Byte = ms.ReadByte
                        Select Case oldblock
                            Case 2
                                ' Inside block 2 the type byte goes to the package; inside a tool
                                ' block it goes to the tool.
                                dtxProf.packages.package(currentPackageNum).type.setByte(curtk)
                            Case 30
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).type.value = curtk
                            Case Else : MsgBox("Unexpected type parameter in block " & CStr(oldblock))
                        End Select

                    Case 12
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        oldblock = 12

                    Case 13
                        ' A new profile clears the child indices so that they no longer point into
                        ' the previous profile's materials, parts, LODs and objects.
                        currentMaterialNum = -1 : currentPartNum = -1 : currentLodNum = -1 : currentObjectNum = -1
                        oldblock = 13

                    Case 14
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        If Not blockLengthValid(ms, ll) Then GoTo bailout
                        ReDim bs(ll - 1)
                        ms.Read(bs, 0, ll)
                        Dim nm As String = getStringFromBytes(bs)
                        Select Case oldblock
                            Case 13 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).inherit.value = nm
                            Case 15 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.inherit.value = nm
                            Case 18 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).inherit.value = nm
                            Case 26 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).inherit.value = nm
                            Case 58 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).inherit.value = nm
                            Case 52 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).inherit.value = nm
                            Case 30 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).inherit.value = nm
                            Case Else : MsgBox("Unexpected inherit parameter in block " & CStr(oldblock))
                        End Select

                    Case 15
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        oldblock = 15

                    Case 18
                        Select Case oldblock
                            Case 15, 18 ' значения могут быть порождены как в секции материалов так и в секции отдельного материала
                                oldblock = 18
                            ' Inside a tool, token 18 does not open a block. It carries the tool's
                            ' material name as a length-prefixed string, and oldblock stays 30.
                            Case 30
                                Dim cset(3) As Byte
                                ms.Read(cset, 0, 4)
                                Dim cv As Long = cvLong(cset)
                                If Not blockLengthValid(ms, cv) Then GoTo bailout
                                ReDim cset(cv - 1)
                                ms.Read(cset, 0, cv)
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).material.value = getStringFromBytes(cset)
                            Case Else
                                MsgBox("Unexpected material parameter in block " & CStr(oldblock))
                        End Select

                    Case 16
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        oldblock = 16

                    Case 26
                        oldblock = 26
                        ' Clearing last_parent makes vertex, UV and scale tokens report an error
                        ' until a tool block sets it again.
                        last_parent = -1

                    Case 17
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        oldblock = 17

                    Case 58
                        oldblock = 58

                    Case 51
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        oldblock = 51

                    Case 52
                        oldblock = 52

                    Case 56
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        oldblock = 56

                    Case 57
                        oldblock = 57

                    Case 29
                        Dim bs(3) As Byte
                        ms.Read(bs, 0, 4)
                        Dim ll As Long = cvLong(bs)
                        oldblock = 29

                    Case 30
                        ' last_parent stays 30 through block 44, so vertex and UV tokens after
                        ' block 44 still reach this tool. Tokens that test oldblock instead
                        ' (mirrorX, mirrorZ, offset, interval) have to come before block 44.
                        last_parent = 30
                        oldblock = 30
                        ' The vertex index restarts, so UV and isEnd tokens apply to vertices of
                        ' this tool only once token 43 has added one.
                        currentVertexNum = -1

                    Case 19
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        Dim ll As Long = cvLong(bt)
                        If Not blockLengthValid(ms, ll) Then GoTo bailout
                        ReDim bt(ll - 1)
                        ms.Read(bt, 0, ll)
                        ' Shader, filter and image tokens are not checked against oldblock; they
                        ' always go to the current material.
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).shader.value = getStringFromBytes(bt)

                    Case 20
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        Dim ll As Long = cvLong(bt)
                        If Not blockLengthValid(ms, ll) Then GoTo bailout
                        ReDim bt(ll - 1)
                        ms.Read(bt, 0, ll)
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).filter.value = getStringFromBytes(bt)

                    '-- Please note - name token is used at package-level as well!
                    Case 21
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        Dim ll As Long = cvLong(bt)
                        If Not blockLengthValid(ms, ll) Then GoTo bailout
                        ReDim bt(CInt(ll - 1))
                        ms.Read(bt, 0, ll)
                        Dim bn As String = getStringFromBytes(bt)
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).image.value = bn

                    Case 22
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        Dim ll As Integer = BitConverter.ToInt32(bt, 0)
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).lightMatIdx.value = ll

                    Case 23
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        Dim ll As Integer = BitConverter.ToInt32(bt, 0)
                        ' CByte throws for a value outside 0 to 255, and nothing in this loop
                        ' catches it.
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).zbm.value = CByte(ll)

                    Case 24
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        Dim ll As Integer = BitConverter.ToInt32(bt, 0)
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).atm.value = CByte(ll)

                    Case 25
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        Dim f As Single = BitConverter.ToSingle(bt, 0)
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).bias.value = f

                    Case 35
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).minSegLen.value = BitConverter.ToSingle(bt, 0)

                    Case 36
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).maxSegLen.value = BitConverter.ToSingle(bt, 0)

                    Case 37
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).minSegAng.value = BitConverter.ToSingle(bt, 0)

                    Case 38
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        ' Scale tokens are routed by last_parent rather than oldblock, so they are
                        ' accepted anywhere after a tool block has opened.
                        Select Case last_parent
                            Case 30 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).uScale.value = BitConverter.ToSingle(bt, 0)
                            Case Else : MsgBox("Unexpected uscale parameter in block " & CStr(oldblock))
                        End Select

                    Case 39
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        Select Case last_parent
                            Case 30 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).vScale.value = BitConverter.ToSingle(bt, 0)
                            Case Else : MsgBox("Unexpected vscale parameter in block " & CStr(oldblock))
                        End Select

                    Case 48
                        Dim bt(1) As Byte
                        ' One payload byte is read into a two-byte array, and ToBoolean treats any
                        ' non-zero byte as True.
                        ms.Read(bt, 0, 1)
                        Dim bval As Boolean = BitConverter.ToBoolean(bt, 0)
                        Select Case oldblock
                            Case 26 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).drop.value = bval
                            Case 18 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).drop.value = bval
                            Case 58 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).drop.value = bval
                            Case 52 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).drop.value = bval
                            Case 57 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).drawparts.drawpart(currentDrawPartNum).drop.value = bval
                            Case 30 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).drop.value = bval
                            Case Else
                                MsgBox("Unexpected drop parameter in block " & CStr(oldblock))
                        End Select

                    Case 40
                        Dim bt(1) As Byte
                        ms.Read(bt, 0, 1)
                        Dim bval As Boolean = BitConverter.ToBoolean(bt, 0)
                        Select Case oldblock
                            Case 30
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).clear.value = bval
                            Case Else
                                MsgBox("Unexpected clear parameter in block " & CStr(oldblock))
                        End Select

                    Case 41
                        ' The smoothing group is a single raw byte with no length prefix.
                        Dim intr_byte As Byte = ms.ReadByte()
                        Select Case oldblock
                            Case 30
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).smoothing_group.value = intr_byte
                            Case Else
                                MsgBox("Unexpected clear parameter in block " & CStr(oldblock))
                        End Select

                    Case 42
                        Dim bv(3) As Byte
                        ms.Read(bv, 0, 4)
                        ' The four-byte value of token 42 is read only to step past it.
                        Dim ll As Long = cvLong(bv)

                    Case 43
                        Dim bf(3) As Byte
                        ms.Read(bf, 0, 4)
                        ' curvtx is reused for every vertex, and all three coordinates are
                        ' overwritten before each add.
                        curvtx.x = BitConverter.ToSingle(bf, 0)
                        ms.Read(bf, 0, 4)
                        curvtx.y = BitConverter.ToSingle(bf, 0)
                        ms.Read(bf, 0, 4)
                        curvtx.z = BitConverter.ToSingle(bf, 0)
                        Select Case last_parent
                            Case 30
                                ' The index returned by add is what the following UV and isEnd
                                ' tokens use to reach this vertex.
                                currentVertexNum = dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).vertices.add(curvtx, False)
                            Case Else
                                MsgBox("Unexpected vertex parameter in block " & CStr(oldblock))
                        End Select

                    Case 44
                        ' Block 44 has no payload and leaves last_parent at 30.
                        oldblock = 44

                    Case 45
                        Dim bf(3) As Byte
                        ms.Read(bf, 0, 4)
                        uvtmp.u = BitConverter.ToSingle(bf, 0)
                        ms.Read(bf, 0, 4)
                        uvtmp.v = BitConverter.ToSingle(bf, 0)
                        Select Case last_parent
                            Case 30
                                ' The UV pair is written onto the vertex added most recently by
                                ' token 43.
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).vertices.vertex(currentVertexNum).u = uvtmp.u
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).vertices.vertex(currentVertexNum).v = uvtmp.v
                            Case Else
                                MsgBox("Unexpected uv parameter in block " & CStr(oldblock))
                        End Select

                    Case 31
                        Dim bf(1) As Byte
                        ms.Read(bf, 0, 1)
                        Dim bval As Boolean = BitConverter.ToBoolean(bf, 0)
                        ' isEnd is not checked against any block and always marks the current
                        ' vertex.
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).vertices.vertex(currentVertexNum).isEnd = bval

                    Case 46
                        Dim bf(1) As Byte
                        ms.Read(bf, 0, 1)
                        Dim bval As Boolean = BitConverter.ToBoolean(bf, 0)
                        Select Case oldblock
                            Case 30 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).mirrorX.value = bval
                            Case Else
                                MsgBox("Unexpected mirrorx command in block " & CStr(oldblock))
                        End Select

                    Case 47
                        Dim bf(1) As Byte
                        ms.Read(bf, 0, 1)
                        Dim bval As Boolean = BitConverter.ToBoolean(bf, 0)
                        Select Case oldblock
                            Case 30 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).mirrorZ.value = bval
                            Case Else
                                MsgBox("Unexpected mirrorz command in block " & CStr(oldblock))
                        End Select

                    Case 59
                        Dim bf(3) As Byte
                        ms.Read(bf, 0, 4)
                        Select Case oldblock
                            ' The LOD distance is one Single, taken only inside a LOD block.
                            Case 58 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).distance.value = BitConverter.ToSingle(bf, 0)
                            Case Else : MsgBox("Unexpected uscale parameter in block " & CStr(oldblock))
                        End Select

                    Case 60
                        '-- Get next token
                        Dim btk As Byte = ms.ReadByte()
                        Select Case oldblock
                            Case 58 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).quality.value = btk
                            Case Else : MsgBox("Unexpected uscale parameter in block " & CStr(oldblock))
                        End Select

                    Case 54
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        ' The Int32 from the payload is widened to Long for subobjectid.
                        Dim sid As Long = BitConverter.ToInt32(bt, 0)
                        Select Case oldblock
                            Case 52 : dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).subobjectid.value = sid
                            Case Else : MsgBox("Unexpected subobjectid parameter in block " & CStr(oldblock))
                        End Select

                    Case 55
                        ' Four Singles in a row: origin x, y, z, then the angle.
                        Dim ox, oy, oz, oa As Single
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        ox = BitConverter.ToSingle(bt, 0)
                        ms.Read(bt, 0, 4)
                        oy = BitConverter.ToSingle(bt, 0)
                        ms.Read(bt, 0, 4)
                        oz = BitConverter.ToSingle(bt, 0)
                        ms.Read(bt, 0, 4)
                        oa = BitConverter.ToSingle(bt, 0)
                        Select Case oldblock
                            Case 52
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).origin_x.value = ox
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).origin_y.value = oy
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).origin_z.value = oz
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).origin_angle.value = oa
                            Case Else : MsgBox("Unexpected uscale parameter in block " & CStr(oldblock))
                        End Select

                    Case 49
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        Select Case oldblock
                            Case 30
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).offset.value = BitConverter.ToSingle(bt, 0)
                            Case Else : MsgBox("Unexpected offset parameter in block " & CStr(oldblock))
                        End Select

                    Case 50
                        Dim bt(3) As Byte
                        ms.Read(bt, 0, 4)
                        Select Case oldblock
                            Case 30
                                dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).interval.value = BitConverter.ToSingle(bt, 0)
                            Case Else : MsgBox("Unexpected offset parameter in block " & CStr(oldblock))
                        End Select

                    Case 61
                        ' Materials protect flag, one byte.
                        Dim bf(1) As Byte
                        ms.Read(bf, 0, 1)
                        dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.protect.value = BitConverter.ToBoolean(bf, 0)

                    Case 27
                        ' Light material config: the 24-byte record that tsLightMat.getBytes writes.
                        Dim bt(23) As Byte
                        ' The 24 bytes are a UInt32 of flags at offset 0, four Int32 colour
                        ' indexes at offsets 4, 8, 12 and 16, and a Single for the specular power
                        ' at offset 20.
                        ms.Read(bt, 0, 24)
                        With dtxProf.packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).lightMatCfg
                            .flags = BitConverter.ToUInt32(bt, 0)
                            .diffColIdx = BitConverter.ToInt32(bt, 4)
                            .ambColIdx = BitConverter.ToInt32(bt, 8)
                            .specColIdx = BitConverter.ToInt32(bt, 12)
                            .emissiveColIdx = BitConverter.ToInt32(bt, 16)
                            .specPower = BitConverter.ToSingle(bt, 20)
                            ' Marks the configuration as read from the package rather than left at
                            ' its defaults.
                            .isLoaded = True
                        End With

                    Case 65
                        Dim bt(DTXPRF_TOKEN_PARTS - 1) As Byte
                        ms.Read(bt, 0, DTXPRF_TOKEN_PARTS)
                        ' The access bytes are stored exactly as read, DTXPRF_TOKEN_PARTS of them.
                        dtxProf.packages.package(currentPackageNum).access = bt

                    Case Else
                        ' The message names this token, the token before it and the current block.
                        ' The loop then reads the next header straight after, because an unknown
                        ' token's payload size is not known here.
                        MsgBox("Package Error: Unknown token value " & CStr(LL1) & " after token " & CStr(last_token) & " (parent=" & CStr(oldblock) & ")", , "DynaTrax - " & file)
                End Select
                last_token = LL1
            End While
            ms.Close()
            ' True only when every token up to the end of the decompressed data was read without a
            ' jump to bailout.
            Return True

bailout:
            ' Returns False. Any package, profile or child already added from earlier tokens stays
            ' in dtxProf, since nothing here removes it.
            ms.Close()
            Exit Function
    End Function

    Private Function blockLengthValid(ByVal ms As MemoryStream, ByVal ll As Long) As Boolean
        ' For a stream of length 100 at position 90, lengths 0 to 10 pass, while -1 or 11 show the
        ' message and return False.
        If ll >= 0 AndAlso ll <= ms.Length - ms.Position Then Return True
        MsgBox("Package data length error - profile package not loaded")
        Return False
    End Function
#End Region

End Class
