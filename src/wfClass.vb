Imports System.IO

''' <summary>
''' Keeps every loaded world file and converts each one between text form (UT, CT) and binary form
''' (UB, CB). The binary records sit in memory in wfStructure.data. The text form is produced by
''' toAscii and getBlock and read back by parse.
''' </summary>
Public Class wfClass
    ''' <summary>
    ''' load and loadAll test this flag and call init when it is False, so the token table exists
    ''' before any parse or token lookup runs.
    ''' </summary>
    Public initialised As Boolean

    ''' <summary>
    ''' One world file. Its top-level records are held back to back in data. Each record is a 4-byte
    ''' token id, then a 4-byte little-endian length that counts everything after that length field.
    ''' Next come a 1-byte short-description character count n, then 2n description bytes (low byte
    ''' then zero for each character), then the payload or the child records.
    ''' </summary>
    Public Structure wfStructure
        Dim modified As DateTime                'date/time file was last modified (on disc)
        Dim filesize As Int64                   'size of file on disc in bytes
        ''' <summary>
        ''' Hash of the file on disc, set by load and refreshed by save through
        ''' common.getFileMd5Hash. The separate md5 field covers only the in-memory data buffer.
        ''' </summary>
        Dim fileMd5 As Byte()
        Dim tileX As Int64                      'Tile easting
        Dim tileY As Int64                      'Tile northing
        Dim format As String                    'file format: UT, UB, CT, CB
        ''' <summary>
        ''' Built by createIndex. It holds one element per top-level record, giving its start
        ''' offset, the value of its length field (which excludes the 8-byte header) and its token
        ''' name. The array keeps spare slots, so loops must stop at count, not at index.Length.
        ''' </summary>
        Dim index As indexStructure()           'Index of entries
        Dim wfLtext As String                   'ltext for Tr_Worldfile
        Dim filename As String                  'full path and filename
        Dim shortfile As String                 'short filename w-------.w
        Dim hasChanged As Boolean               'set to true when a parameter change has been made
        Dim hasLoaded As Boolean                'set to true when file has been loaded
        ''' <summary>
        ''' The outer getBytes property serialises only the world files whose flag is True.
        ''' </summary>
        Dim hasDynamic As Boolean
        ''' <summary>
        ''' Number of valid elements in index. It is set by createIndex and reset to 0 by clear.
        ''' </summary>
        Dim count As Int32
        ''' <summary>
        ''' write and writeByte grow this buffer in 8192-byte steps, so data.Length can exceed
        ''' length; bytes at or past length are not part of the file.
        ''' </summary>
        Dim data As Byte()
        ''' <summary>
        ''' Hash of the data buffer, recomputed by add, createIndex and the getBytes property.
        ''' </summary>
        Dim md5 As Byte()

        Dim length As Int32         'current length of data - pointer has to be clear of length when performing comparisons
        Dim pointer As Int32        'pointer to current location within data
        Dim canRead As Boolean      'flag to indicate when EOF() reached
        ''' <summary>
        ''' findByType sets this to 0 before it searches, so after a failed search it reads 0, the
        ''' same as a match on the first entry.
        ''' </summary>
        Dim findLoc As Integer      'index of last search (offset by first occurence of search item)


        ''' <summary>
        ''' Serialises the file's state with common.writeByteToken. File size, modified time and
        ''' fileMd5 are each wrapped on their own. Tiles, strings, flags, count, the logical data
        ''' bytes and their hash are packed into s and wrapped once more at the end.
        ''' </summary>
        ReadOnly Property getBytes() As Byte()
            Get
                Dim result As Byte()
                ' Every writeByteToken call here passes -1L and an empty string as its last two
                ' arguments. Their meaning lies in common.
                result = common.writeByteToken(&HBL, uint32ToBytes(filesize), -1L, "")

                common.appendBytes(result, common.writeByteToken(&HAL, common.dateToBytes(modified), -1L, ""))
                common.appendBytes(result, common.writeByteToken(&H15L, fileMd5, -1L, ""))

                Dim s As Byte()
                ' Each string below is written as a 4-byte byte count (characters × 2) and then
                ' its two-bytes-per-character form, with no bytes when it is empty; for example
                ' format "UB" gives a count of 4 followed by 4 bytes.
                s = common.int32ToBytes(tileX)
                common.appendBytes(s, common.int32ToBytes(tileY))
                common.appendBytes(s, uint32ToBytes(Len(format) * 2))
                If format <> "" Then
                    common.appendBytes(s, stringToBytes(format))
                End If

                common.appendBytes(s, uint32ToBytes(Len(wfLtext) * 2))
                If wfLtext <> "" Then
                    common.appendBytes(s, stringToBytes(wfLtext))
                End If

                common.appendBytes(s, uint32ToBytes(Len(filename) * 2))
                If filename <> "" Then
                    common.appendBytes(s, stringToBytes(filename))
                End If
                common.appendBytes(s, uint32ToBytes(Len(shortfile) * 2))
                If shortfile <> "" Then
                    common.appendBytes(s, stringToBytes(shortfile))
                End If


                ' BitConverter.GetBytes on a Boolean yields a single byte.
                common.appendBytes(s, BitConverter.GetBytes(Me.hasDynamic))
                common.appendBytes(s, uint32ToBytes(count))

                common.appendBytes(s, uint32ToBytes(length))
                ' t starts as the same array as data. ReDim Preserve then allocates a new array of
                ' exactly length elements and copies into it, so data keeps its spare capacity
                ' while only the logical bytes are written and hashed.
                Dim t As Byte()
                t = data
                ReDim Preserve t(0 To length - 1)
                common.appendBytes(s, t)
                ' Reading this property has a side effect: it overwrites md5 with the hash of the
                ' trimmed bytes.
                md5 = common.MD5hash(t)
                common.appendBytes(s, md5)

                common.appendBytes(result, common.writeByteToken(&H14L, s, -1L, ""))
                Return result

            End Get
        End Property


        ''' <summary>
        ''' offset is the record's first byte (its token id). length is the value read from the
        ''' record's length field, so the following record begins at offset + 8 + length.
        ''' </summary>
        Public Structure indexStructure
            Dim offset As Int64
            Dim length As Int64
            Dim type As String
        End Structure

        ''' <summary>
        ''' Stores a reference to the caller's array, not a copy, and treats its first len bytes as
        ''' valid. pointer is left past the end, so callers must reposition before reading;
        ''' createIndex resets it to 0.
        ''' </summary>
        Function add(ByVal bytes As Byte(), ByVal len As Int32) As Object
            data = bytes
            length = len

            pointer = len + 1
            canRead = False
            md5 = common.MD5hash(data)

        End Function

        ''' <summary>
        ''' Leaves data and index as one-element arrays rather than Nothing, so later write,
        ''' writeByte and index(0) calls still have an array to work on. The filename, format and
        ''' hashes are left untouched.
        ''' </summary>
        Public Function clear()
            pointer = 0
            ReDim data(0 To 0)
            length = 0
            ReDim index(0 To 0)
            index(0).offset = 0
            index(0).length = 0
            index(0).type = ""
            count = 0
        End Function

        ''' <summary>
        ''' Returns the byte at pointer boxed as Object and advances by one. The caller must keep
        ''' pointer below data.Length.
        ''' </summary>
        Function readByte() As Object
            Dim tmp As Byte
            tmp = data(pointer)
            pointer += 1
            Return tmp
        End Function

        ''' <summary>
        ''' Overwrites n bytes at pointer, grows the buffer if needed and moves pointer past them.
        ''' For example, with pointer 100, length 100, data.Length 101 and n 4, data is resized to
        ''' 0..8292, length becomes 104 and pointer ends at 104. parse uses this both to append
        ''' records and to patch a length field in place.
        ''' </summary>
        Function write(ByVal bytes As Byte(), ByVal n As Int32)
            Dim i As Object
            If pointer + n >= data.Length Then
                ReDim Preserve data(0 To pointer + 8192)
            End If
            ' length only ever grows here, so rewriting earlier bytes (as parse does when it fixes
            ' a nest's length field) leaves the logical size unchanged.
            If pointer + n > length Then
                length = pointer + n
            End If

            For i = 0 To n - 1
                data(pointer) = bytes(i)
                pointer += 1
            Next i
        End Function

        ''' <summary>
        ''' Same growth and length rules as write, applied to a single byte.
        ''' </summary>
        Function writeByte(ByVal wByte As Byte)
            If pointer + 1 >= data.Length Then
                ReDim Preserve data(0 To pointer + 8192)
            End If
            If pointer + 1 > length Then
                length = pointer + 1
            End If
            data(pointer) = wByte
            pointer = pointer + 1
        End Function

        ''' <summary>
        ''' When offset is not -1 the cursor first jumps there. The method returns a new array of
        ''' len bytes taken from pointer onward, and a len of 0 yields an empty array.
        ''' </summary>
        Function read(ByVal len As Int64, Optional ByVal offset As Int64 = -1) As Object
            Dim n As Object

            If offset <> -1 Then
                pointer = offset
            End If
            Dim temp(0 To len - 1) As Byte
            For n = 0 To len - 1
                temp(n) = data(pointer)
                pointer += 1
            Next n
            ' canRead is decided by comparing the advanced pointer with len, the requested count,
            ' not with the buffer's length.
            If pointer < len Then
                canRead = True
            Else
                canRead = False
            End If

            Return temp
        End Function

        ''' <summary>
        ''' Linear scan over the first count index entries, with an exact, case-sensitive match on
        ''' token name such as "Dyntrack". It returns the first matching position, or -1.
        ''' </summary>
        Public Function findByType(ByVal typeString As String) As Object

            findLoc = 0
            Dim l As Int32

            For l = 0 To count - 1
                If index(l).type = typeString Then
                    findLoc = l
                    Return l
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Returns the value of the UiD child inside top-level entry idx, or -1 if none is met. It
        ''' skips the entry header and description, then hops from child to child using each child's
        ''' length field.
        ''' </summary>
        Function getUiD(ByVal idx As Int32) As Int64
            Dim shortDesc As Byte

            ' The two reads that follow discard the entry's token id and length field.
            pointer = index(idx).offset
            read(4)
            read(4)

            shortDesc = readByte()
            ' The description takes two bytes per character, so a count of 3 skips 6 bytes.
            pointer = pointer + (shortDesc + shortDesc)

            ' Each child's length counts from just after its length field, so adding le once the
            ' 8-byte header has been read lands on the next child's token id.
            While pointer < index(idx).offset + index(idx).length
                Dim le As Byte()
                Dim t As Byte()

                t = read(4)

                le = read(4)

                ' &H4006C is the id registered as UiD in initTokens. The two reads skip that
                ' child's own description (2n bytes in total), and the next 4 bytes are its uint
                ' value.
                If CType(getTokenByBytes(t), token).tokenId = &H4006CL Then
                    shortDesc = readByte()
                    If shortDesc > 0 Then
                        read(shortDesc)
                        read(shortDesc)
                    End If
                    Return cvLong(read(4))

                End If

                pointer += cvLong(le)
            End While
            Return -1
        End Function

        ''' <summary>
        ''' Renders one top-level record as indented text lines of the form "Name desc ( values )",
        ''' with a nest's children on deeper lines and a closing ")" line after them. It returns ""
        ''' when there are no entries or idx is -1, and "-999" when any formatter fails.
        ''' </summary>
        Function toAscii(ByVal idx As Int64) As Object
            Dim l As Long, tok As token, tmp As Object, s As Byte()
            Dim entryLen As Object, entryPos As Int64
            Dim ulen As Int32, bits As Object

            ' An empty world file renders as nothing, so save writes only the wrapper lines.
            If count = 0 Then
                Return ""
            End If
            If idx = -1 Then Return ""

            pointer = index(idx).offset

            ' bits holds the raw token id. entryLen is the length field, and the record ends at
            ' entryPos + entryLen.
            bits = read(4)
            entryLen = cvLong(read(4))


            entryPos = pointer
            Dim shortDescLen As Integer = readByte
            Dim shortDescription As String = ""

            If shortDescLen > 0 Then
                ' Each description character is stored as its low byte followed by a zero byte;
                ' the second readByte throws the zero away.
                For ulen = 0 To shortDescLen - 1
                    shortDescription = shortDescription & Chr(readByte)
                    readByte()
                Next ulen
            End If


            ReDim s(0 To 3)
            tok = CType(getTokenByBytes(bits), token)
            tmp = ""

            l = entryPos + entryLen ' end of datablock for current token

            If tok.isNest = True Then   ' is nest 

                ' For a nest, s is four zero bytes. Every isEntry nest registered in initTokens
                ' has dataType "", so toVal produces just the "Name (" opening line.
                Dim value2 As Object = toVal(s, entryLen, tok, shortDescription)
                If value2 = "-999" Then
                    Return "-999"
                End If

                tmp = tmp & tabIndents(0) & value2

                'go down.....
                Dim tmp2 As String = getBlock(1, l)
                If tmp2 = "-999" Then
                    Return "-999"
                Else
                    tmp = tmp & tmp2
                End If

                ' The closing bracket uses one tab, matching the opening line written with
                ' tabIndents(0).
                tmp = tmp & vbTab & ")" & vbNewLine
            Else 'else is not nest

                ' A non-nest top-level record (for example Tr_Watermark) has its 4-byte value read
                ' here. entryLen is passed unreduced, so a record with no description has entryLen
                ' 5 and passes toVal's ">= 4" check.
                If tok.dataType <> "" Then
                    s = read(4)

                Else
                    ReDim s(0 To 0)
                End If

                Dim value2 As Object = toVal(s, entryLen, tok, shortDescription)
                If value2 = "-999" Then
                    Return "-999"
                End If
                tmp = tmp & tabIndents(0) & value2

            End If

            Return tmp
        End Function


        ''' <summary>
        ''' Rebuilds entry idx in place as a Dyntrack record, copying children and replacing
        ''' FileName with a generated TrackSections block. The result is spliced back into data, and
        ''' the index is rebuilt so that every later offset shifts.
        ''' </summary>
        Function restoreDynamicTrack(ByVal idx As Int64, ByVal shapeId As Int32) As Boolean
            Dim bytes() As Byte
            Dim ok As Boolean
            Dim shortDecsLen As Byte
            Dim ms As New System.IO.MemoryStream

            ' An entry that is already a Dyntrack is left untouched and False is returned.
            If index(idx).type = "Dyntrack" Then Return False

            pointer = index(idx).offset
            Dim bytes2 As Byte()
            Dim tempToken As token
            ReDim bytes2(0 To 3)
            ' Skips the source record's token id, length and short description; the rebuilt record
            ' is given an empty description instead.
            read(4)

            ms.Position = 0
            read(4)
            shortDecsLen = readByte()
            If shortDecsLen > 0 Then
                read(shortDecsLen + shortDecsLen)
            End If

            ' New header: the Dyntrack id, a placeholder length of 5 and a zero description count.
            ' The real length is patched in once every child has been written to ms.
            tempToken = CType(getTokenByString("Dyntrack"), token)
            ms.Write(uint32ToBytes(tempToken.tokenId), 0, 4)
            ms.Write(uint32ToBytes(5), 0, 4)
            ms.WriteByte(0)


            Dim s As Object

            ' The scan stops once pointer reaches offset + length - 1 of the source entry,
            ' measured from the entry's token id.
            While pointer < index(idx).offset + index(idx).length - 1
                bytes2 = read(4)
                s = cvLong(bytes2)


                Dim le As Object
                Dim t As Byte()
                ReDim t(0 To 3)
                t = read(4)
                le = cvLong(t)
                Dim tk As token
                tk = CType(getTokenByBytes(bytes2), token)
                ' Meeting an isEntry token means the scan has run into another top-level record. A
                ' message is shown and control jumps to fail, so the function returns False and
                ' data is left unchanged.
                If tk.isEntry = True Then
                    MsgBox("Overrun occured when restoring track")
                    GoTo fail
                End If

                Select Case s

                    ' FileName is replaced by a TrackSections block of five TrackSection children,
                    ' each holding one SectionCurve. A SectionCurve takes 8 + 1 + 16 = 25 bytes
                    ' although its length field says 5, the ×4 convention that getBlock reads
                    ' back. That makes each TrackSection length 26 (1 + 25) and TrackSections 171
                    ' (1 + 5 × 34). The old FileName payload is skipped with pointer += le.
                    Case &H4005F   ' FileName
                        bytes2 = uint32ToBytes(&H4006DL)
                        ms.Write(bytes2, 0, 4)
                        ms.Write(uint32ToBytes(171), 0, 4)
                        ms.WriteByte(0)
                        Dim i As Object
                        For i = 0 To 4
                            bytes2 = uint32ToBytes(&H4006EL)
                            ms.Write(bytes2, 0, 4)
                            ms.Write(uint32ToBytes(26), 0, 4)
                            ms.WriteByte(0)
                            bytes2 = uint32ToBytes(&H40078L)

                            ms.Write(bytes2, 0, 4)
                            ms.Write(uint32ToBytes(5), 0, 4)
                            ms.WriteByte(0)


                            Dim singleBytes As Byte()
                            Dim singleBytes2 As Byte()
                            ReDim singleBytes(0 To 3)
                            ReDim singleBytes2(0 To 3)
                            ' A curved section writes 1, then sectionId, angle and radius. A
                            ' straight one writes four zero bytes (singleToBytes(0)), then
                            ' sectionId, length and 0. This order matches the uint, uint, float,
                            ' float order that toVal prints for SectionCurve.
                            If dynGenPaths.section(i).isCurve = True Then
                                ms.Write(uint32ToBytes(1), 0, 4)
                                singleBytes = singleToBytes(dynGenPaths.section(i).angle)
                                singleBytes2 = singleToBytes(dynGenPaths.section(i).radius)
                            Else
                                ms.Write(singleToBytes(0), 0, 4)
                                singleBytes = singleToBytes(dynGenPaths.section(i).length)
                                singleBytes2 = uint32ToBytes(0)
                            End If

                            ' Written after the flag and before the two values, so the sectionId
                            ' lands second in the SectionCurve payload.
                            ms.Write(uint32ToBytes(dynGenPaths.section(i).sectionId), 0, 4)
                            ms.Write(singleBytes, 0, 4)
                            ms.Write(singleBytes2, 0, 4)

                        Next i
                        pointer = pointer + le


                    ' StaticFlags keeps its header and description but gets a fixed dword value.
                    ' pointer += 4 skips the old value, which is never copied.
                    Case &H40068 ' StaticFlags
                        ms.Write(bytes2, 0, 4)
                        ms.Write(t, 0, 4)
                        shortDecsLen = readByte()
                        ms.WriteByte(shortDecsLen)
                        If shortDecsLen > 0 Then
                            ms.Write(read(shortDecsLen + shortDecsLen), 0, shortDecsLen + shortDecsLen)
                        End If
                        ' dwordtobytes turns the 8 hex digits into 4 bytes with the last digit
                        ' pair first.
                        bytes2 = dwordtobytes("00100000")


                        ms.Write(bytes2, 0, 4)
                        pointer += 4

                    ' le covers the description count byte, the description and the payload, so
                    ' one read copies the rest of the child unchanged.
                    Case Else
                        ms.Write(bytes2, 0, 4)
                        ms.Write(t, 0, 4)
                        ms.Write(read(le), 0, le)

                End Select


            End While

            Dim temp As New System.IO.MemoryStream
            ' Patches the Dyntrack length field to the total size minus the 8-byte header; for
            ' example, ms.Length 209 becomes 201.
            ms.Position = 4
            ms.Write(uint32ToBytes(ms.Length - 8), 0, 4)

            ms.Position = 0
            ms.Read(bytes2, 0, 4)
            ok = True
            ' Checks that the first 4 bytes still hold the Dyntrack id. A mismatch is reported and
            ' ok becomes False, but the splice still goes ahead.
            If cvLong(bytes2) <> &H40006L Then
                MsgBox("Error: Entry not converted", 0, "convertToTrackObj")
                ok = False
            End If

            temp.Position = 0
            ms.Position = 0
            ReDim bytes(0 To ms.Length - 1)
            ms.Read(bytes, 0, ms.Length)
            ms.Close()

            ' numWritten is where the scan stopped in the old buffer. The new buffer is built from
            ' the bytes before the entry, then the rebuilt entry, then a tail read from the next
            ' entry's offset.
            Dim numWritten As Int64
            Dim remaining As Int64
            numWritten = pointer
            pointer = 0

            If index(idx).offset > 0 Then
                temp.Write(read(index(idx).offset), 0, index(idx).offset)
            End If

            temp.Write(bytes, 0, bytes.Length)

            ' remaining is length - numWritten bytes, read from index(idx + 1).offset onward.
            If idx < count Then
                pointer = index(idx + 1).offset
                remaining = length - numWritten
                temp.Write(read(remaining), 0, remaining)
            End If

            ' data is replaced by a fresh array of exactly the new length, so no spare capacity is
            ' left after a conversion.
            length = temp.Length
            ReDim data(0 To temp.Length - 1)
            temp.Position = 0
            temp.Read(data, 0, temp.Length)
            temp.Close()
            ms.Close()
            ' createIndex must run because every offset after idx has moved. Callers must not
            ' reuse index positions or offsets taken before the call.
            createIndex()
            Return ok
' Reached only through the overrun GoTo; the function then ends with its default return value,
' False.
fail:
        End Function
        ''' <summary>
        ''' Turns a Dyntrack entry into a TrackObj entry. The TrackSections child becomes a FileName
        ''' that points at a shape built from routeFolder and shapeId, StaticFlags gets a different
        ''' fixed value, and the result is spliced back as restoreDynamicTrack does.
        ''' </summary>
        Function convertToTrackObj(ByVal idx As Int64, ByVal shapeId As Int32, ByVal routeFolder As String) As Boolean
            Dim bytes() As Byte
            Dim ok As Boolean
            Dim shortDecsLen As Byte
            Dim ms As New System.IO.MemoryStream

            If index(idx).type <> "Dyntrack" Then Return False

            pointer = index(idx).offset
            Dim bytes2 As Byte()
            Dim tempToken As token
            ReDim bytes2(0 To 3)
            ' A wrong raw id only produces a warning; the conversion carries on.
            If cvLong(read(4)) <> &H40006L Then
                MsgBox("Token mismatch", 0, "convertToTrackObj")
            End If

            ms.Position = 0

            read(4)
            shortDecsLen = readByte()
            If shortDecsLen > 0 Then
                read(shortDecsLen + shortDecsLen)
            End If


            ' The new header carries the TrackObj id, a placeholder length of 5 and an empty
            ' description; the length is patched after the loop.
            tempToken = CType(getTokenByString("TrackObj"), token)
            ms.Write(uint32ToBytes(tempToken.tokenId), 0, 4)
            ms.Write(uint32ToBytes(5), 0, 4)
            ms.WriteByte(0)


            Dim s As Object
            While pointer < index(idx).offset + index(idx).length - 1
                bytes2 = read(4)
                s = cvLong(bytes2)
                Dim le As Object
                Dim t As Byte()
                ReDim t(0 To 3)
                t = read(4)
                le = cvLong(t)
                Dim tk As token
                tk = CType(getTokenByBytes(bytes2), token)
                If tk.isEntry = True Then
                    MsgBox("Overrun occured when converting to Static")
                    GoTo fail

                End If


                Select Case s

                    Case &H4006DL ' TrackSections

                        bytes2 = uint32ToBytes(&H4005FL)
                        Dim l2 As Short
                        Dim fn As String
                        ' For example, routeFolder "Alpha" and shapeId 12 give
                        ' "..\..\routes\Alpha\shapes\DynaTrax-12.s", which is 39 characters, so
                        ' the length field becomes 3 + 78 = 81.
                        fn = "..\..\routes\" & routeFolder & "\shapes\DynaTrax-" & shapeId & ".s"

                        ms.Write(bytes2, 0, 4)
                        shortDecsLen = 0
                        l2 = fn.Length
                        ' Length is 1 description-count byte, plus a 2-byte character count, plus
                        ' two bytes per character: the same layout that toVal's "string" case
                        ' reads.
                        ms.Write(uint32ToBytes(3 + l2 + l2), 0, 4)
                        ms.WriteByte(0)
                        ms.Write(uint16ToBytes(l2), 0, 2)
                        Dim i As Object
                        For i = 1 To l2
                            ms.WriteByte(Asc(Mid(fn, i, 1)))
                            ms.WriteByte(0)
                        Next i
                        ' Skips the whole TrackSections record, nested TrackSection children
                        ' included, in one step, since le covers them all.
                        pointer = pointer + le


                    Case &H40068 ' StaticFlags
                        ms.Write(bytes2, 0, 4)
                        ms.Write(t, 0, 4)
                        shortDecsLen = readByte()
                        ms.WriteByte(shortDecsLen)
                        If shortDecsLen > 0 Then
                            ms.Write(read(shortDecsLen + shortDecsLen), 0, shortDecsLen + shortDecsLen)
                        End If


                        ' The same 8-hex-digit-to-4-byte conversion as in restoreDynamicTrack,
                        ' with a different constant.
                        bytes2 = dwordtobytes("00200180")

                        ms.Write(bytes2, 0, 4)
                        pointer += 4

                    Case Else
                        ms.Write(bytes2, 0, 4)
                        ms.Write(t, 0, 4)
                        ms.Write(read(le), 0, le)

                End Select


            End While

            Dim temp As New System.IO.MemoryStream
            ms.Position = 4
            ms.Write(uint32ToBytes(ms.Length - 8), 0, 4)
            ms.Position = 0
            ms.Read(bytes2, 0, 4)
            ok = True
            ' After the rebuild the first 4 bytes must be the TrackObj id. If not, ok becomes
            ' False, but the splice still happens.
            If cvLong(bytes2) <> &H40005L Then
                MsgBox("Token not changed", 0, "convertToTrackObj")
                ok = False
            End If

            temp.Position = 0
            ms.Position = 0
            ReDim bytes(0 To ms.Length - 1)
            ms.Read(bytes, 0, ms.Length)
            ms.Close()

            Dim numWritten As Int64
            Dim remaining As Int64
            numWritten = pointer
            pointer = 0

            ' Copies every byte before the entry unchanged; an entry at offset 0 has nothing
            ' before it.
            If index(idx).offset > 0 Then
                temp.Write(read(index(idx).offset), 0, index(idx).offset)
            End If

            temp.Write(bytes, 0, bytes.Length)

            If idx < count Then
                pointer = index(idx + 1).offset
                remaining = length - numWritten
                temp.Write(read(remaining), 0, remaining)
            End If

            length = temp.Length
            ReDim data(0 To temp.Length - 1)
            temp.Position = 0
            temp.Read(data, 0, temp.Length)
            temp.Close()
            ms.Close()
            createIndex()
            Return ok
fail:
        End Function

        ''' <summary>
        ''' Runs the same steps as convertToTrackObj and also writes the TrackObj id and the same
        ''' StaticFlags value. The difference is on overrun: it returns False directly rather than
        ''' jumping to a label.
        ''' </summary>
        Function convertToStaticObj(ByVal idx As Int64, ByVal shapeId As Int32, ByVal routeFolder As String) As Boolean
            Dim bytes() As Byte
            Dim ok As Boolean
            Dim shortDecsLen As Byte
            Dim ms As New System.IO.MemoryStream

            If index(idx).type <> "Dyntrack" Then Return False

            pointer = index(idx).offset
            Dim bytes2 As Byte()
            Dim tempToken As token
            ReDim bytes2(0 To 3)
            If cvLong(read(4)) <> &H40006L Then
                MsgBox("Token mismatch", 0, "convertToTrackObj")
            End If

            ms.Position = 0

            read(4)
            shortDecsLen = readByte()
            If shortDecsLen > 0 Then
                read(shortDecsLen + shortDecsLen)
            End If
            tempToken = CType(getTokenByString("TrackObj"), token)
            ms.Write(uint32ToBytes(tempToken.tokenId), 0, 4)
            ms.Write(uint32ToBytes(5), 0, 4)
            ms.WriteByte(0)

            Dim s As Object
            While pointer < index(idx).offset + index(idx).length - 1
                bytes2 = read(4)
                s = cvLong(bytes2)
                Dim le As Object
                Dim t As Byte()
                ReDim t(0 To 3)
                t = read(4)
                le = cvLong(t)
                Dim tk As token
                tk = CType(getTokenByBytes(bytes2), token)
                ' Returning here leaves data and index unchanged, because the splice has not
                ' started.
                If tk.isEntry = True Then
                    MsgBox("Overrun occured when converting to Static")
                    Return False
                End If

                Select Case s

                    Case &H4006DL ' TrackSections

                        bytes2 = uint32ToBytes(&H4005FL)
                        Dim l2 As Short
                        Dim fn As String
                        fn = "..\..\routes\" + routeFolder + "\shapes\DynaTrax-" & shapeId & ".s"

                        ms.Write(bytes2, 0, 4)
                        shortDecsLen = 0
                        l2 = fn.Length
                        ms.Write(uint32ToBytes(3 + l2 + l2), 0, 4)
                        ms.WriteByte(0)
                        ms.Write(uint16ToBytes(l2), 0, 2)
                        Dim i As Object
                        For i = 1 To l2
                            ms.WriteByte(Asc(Mid(fn, i, 1)))
                            ms.WriteByte(0)
                        Next i
                        pointer = pointer + le


                    Case &H40068 ' StaticFlags
                        ms.Write(bytes2, 0, 4)
                        ms.Write(t, 0, 4)
                        shortDecsLen = readByte()
                        ms.WriteByte(shortDecsLen)
                        If shortDecsLen > 0 Then
                            ms.Write(read(shortDecsLen + shortDecsLen), 0, shortDecsLen + shortDecsLen)
                        End If
                        bytes2 = dwordtobytes("00200180")
                        ms.Write(bytes2, 0, 4)
                        pointer += 4
                    Case Else
                        ms.Write(bytes2, 0, 4)
                        ms.Write(t, 0, 4)
                        ms.Write(read(le), 0, le)

                End Select
            End While
            Dim temp As New System.IO.MemoryStream
            ms.Position = 4
            ms.Write(uint32ToBytes(ms.Length - 8), 0, 4)

            ms.Position = 0
            ms.Read(bytes2, 0, 4)
            ok = True
            If cvLong(bytes2) <> &H40005L Then
                MsgBox("Token not changed", 0, "convertToTrackObj")
                ok = False
            End If

            temp.Position = 0
            ms.Position = 0

            ReDim bytes(0 To ms.Length - 1)
            ms.Read(bytes, 0, ms.Length)
            ms.Close()
            Dim numWritten As Int64
            Dim remaining As Int64
            numWritten = pointer
            pointer = 0

            If index(idx).offset > 0 Then
                temp.Write(read(index(idx).offset), 0, index(idx).offset)
            End If

            temp.Write(bytes, 0, bytes.Length)

            If idx < count Then
                pointer = index(idx + 1).offset
                remaining = length - numWritten
                temp.Write(read(remaining), 0, remaining)
            End If


            length = temp.Length
            ReDim data(0 To temp.Length - 1)
            temp.Position = 0
            temp.Read(data, 0, temp.Length)
            temp.Close()
            ms.Close()
            createIndex()
            Return ok
        End Function

        ''' <summary>
        ''' Rebuilds index and count by walking data from offset 0 and hopping over each top-level
        ''' record by its length field. It also refreshes md5 and leaves pointer at 0. It returns
        ''' -999 when an unknown token id is met and Nothing otherwise.
        ''' </summary>
        Function createIndex()
            Dim l As Int64
            ' The hash covers the whole data array, spare capacity included, not just the first
            ' length bytes.
            md5 = common.MD5hash(data)

            pointer = 0
            ReDim index(0 To 0)
            count = 0
            Dim temp As Object = ""

            canRead = True
            ' Fewer than 4 bytes cannot hold a token id, so the buffer is treated as empty with
            ' count 0.
            If Me.length < 4 Then Me.length = 0 : GoTo scanDone
            Dim bytes() As Byte
nextEntry:
            ' When full, the index grows to count + 1025 elements; the first pass starts with the
            ' single element left by ReDim.
            If count >= index.Length Then
                ReDim Preserve index(0 To count + 1024)
            End If
            index(count).offset = pointer
            ReDim bytes(0 To 3)

            bytes = read(4)
            Dim fbm As Int64
            fbm = cvLong(bytes)
            Dim tk As token
            tk = CType(getTokenByBytes(bytes), token)
            ' -999 means getTokenByBytes has already reported an unknown id. The scan stops, and
            ' count keeps the number of records indexed before it.
            If tk.tokenId = -999 Then
                Return -999
            End If
            If tk.tokenId = 0 Then
                MsgBox("Token not found [" & Hex(fbm) & "] at position " & Me.pointer, 0, temp.tokenstring)
            End If
            ' A top-level token that is not marked isEntry only raises a warning; it is still
            ' indexed.
            If tk.isEntry = False Then
                MsgBox("Unexpected parameter [" & tk.tokenString & "]")
            End If


            bytes = read(4)
            l = cvLong(bytes)
            index(count).length = l
            index(count).type = tk.tokenString
            temp = tk.tokenString

            count += 1
            ' Adds the length after the 8-byte header has been read, so a record at 0 with length
            ' 22 puts the next record at 30.
            pointer += l
            ' The loop continues while at least two bytes remain before length; a trailing single
            ' byte is not treated as a record.
            If pointer < Me.length - 1 Then

                GoTo nextEntry
            End If
            ' Reset so later callers start from the beginning of data.
            pointer = 0
scanDone:


        End Function

        ''' <summary>
        ''' Returns n + 1 tabs because the loop runs from 0 to n: n = 0 gives one tab, n = 2 gives
        ''' three.
        ''' </summary>
        Function tabIndents(ByVal n) As Object
            Dim temp As String = ""
            Dim i As Object
            For i = 0 To n
                temp = temp & vbTab
            Next i
            Return temp
        End Function
        ''' <summary>
        ''' Renders child records from pointer up to end position e and recurses into nests with one
        ''' more indent level. It returns the concatenated lines, or "-999" as soon as any token or
        ''' value fails.
        ''' </summary>
        Function getBlock(ByVal indents, ByVal e) As String
            Dim shortDescLen As Integer
            Dim shortDescription As String
            Dim tmp2 As String
            Dim entryPos As Object
            Dim t As Object
            Dim ulen As Int32
            Dim bytes() As Byte, tok As token
            Dim entryLen As Object, bits As Object


            ' The walk stops once pointer reaches e - 1. For a nest, e is its entryPos + entryLen.
            While pointer < e - 1
                bits = read(4)

                tok = CType(getTokenByBytes(bits), token)
                If tok.tokenId = -999 Then Return "-999"

                ReDim bytes(0 To 3)
                bytes = read(4)
                entryLen = cvLong(bytes)
                entryPos = pointer

                shortDescLen = readByte()
                shortDescription = ""
                ' Description characters are two bytes each; the zero byte after each one is
                ' discarded.
                If shortDescLen > 0 Then
                    For ulen = 1 To shortDescLen
                        shortDescription = shortDescription & Chr(readByte)
                        readByte()
                    Next ulen
                End If

                If tok.isNest = True Then   ' is nest
                    ' A nest with data, such as SignalUnits with "( uint", has its count read
                    ' here. toVal then prints "Name ( n" with no closing bracket, since the
                    ' children follow.
                    If tok.dataType <> "" Then
                        bytes = read(4)
                    Else
                        ReDim bytes(0 To 0)

                    End If
                    tmp2 = tabIndents(indents) & toVal(bytes, entryLen, tok, shortDescription)

                    'go down.....
                    Dim tmp3 As String
                    ' A child block ends at entryPos + entryLen. The nest's ")" is added at the
                    ' same indent once the children are done.
                    tmp3 = getBlock(indents + 1, entryLen + entryPos)
                    If tmp3 = "-999" Then
                        Return "-999"
                    End If
                    tmp2 = tmp2 & tmp3
                    tmp2 = tmp2 & tabIndents(indents) & ")" & vbNewLine
                Else ' else is not nest

                    ' The payload length is entryLen minus the description count byte and 2n
                    ' description bytes; for example, a uint with a 2-character description has
                    ' entryLen 9, and 9 - 2 - 2 - 1 = 4.
                    If tok.dataType <> "(uint):uint:float:float" Then
                        entryLen = entryLen - shortDescLen - shortDescLen - 1  ' minus short desc and 1-byte short desc length
                        ReDim bytes(0 To entryLen - 1)
                        bytes = read(entryLen)
                    Else
                        ' For SectionCurve the length field understates the payload. A field of 5
                        ' with no description gives (5 - 0 - 0 - 1) × 4 = 16 bytes: two uints and
                        ' two floats, as parse and restoreDynamicTrack write them.
                        t = ((entryLen - shortDescLen) - shortDescLen - 1) * 4
                        ReDim bytes(0 To t - 1)
                        bytes = read(t)
                    End If
                    Dim tmp As Object
                    ' For most types entryLen is now the payload length, which is what toVal's
                    ' bounds checks test.
                    tmp = toVal(bytes, entryLen, tok, shortDescription)
                    If tmp = "-999" Then
                        Return "-999"

                    End If

                    tmp2 = tabIndents(indents) & tmp

                End If
                ' Lines are collected in the function's implicit return variable, so an empty
                ' range returns Nothing as the string.
                getBlock = getBlock & tmp2
            End While
        End Function
        ''' <summary>
        ''' Formats one record's payload as "Name desc ( values )" plus a line break. length is the
        ''' payload byte count used by the bounds checks. It returns -999 for a bounds failure or an
        ''' unknown dataType, and callers test for that as "-999".
        ''' </summary>
        Function toVal(ByVal bytes() As Byte, ByVal length As Int32, ByVal tok As token, ByVal ltext As String) As Object

            ' A description is set off from the token name by a single space.
            If ltext <> "" Then ltext = " " & ltext

            Select Case tok.dataType

                Case "uint"
                    ' "uint" needs at least 4 bytes. "<uint>" and "<sint>" below also accept 0
                    ' bytes, as written by parse when the value is omitted, and print "( )".
                    If length >= 4 Then
                        Dim i As UInt32
                        i = BitConverter.ToUInt32(bytes, 0)
                        toVal = tok.tokenString & ltext & " ( " & i.ToString & " )" & vbNewLine
                    Else
                        MsgBox("uint bounding error: " & length & vbNewLine & tok.tokenString)
                        Return -999
                    End If


                Case "<uint>"
                    Dim i As Object
                    If length >= 4 Then
                        i = BitConverter.ToUInt32(bytes, 0)
                        toVal = tok.tokenString & ltext & " ( " & i.ToString & " )" & vbNewLine
                    Else
                        ' An empty "<uint>" record (length 0) round-trips as empty brackets.
                        If length = 0 Then
                            toVal = tok.tokenString & ltext & " ( )" & vbNewLine
                        Else
                            MsgBox("<uint> bounding error: " & length & vbNewLine & tok.tokenString)
                            Return -999
                        End If
                    End If

                Case "sint"
                    Dim i As Int32
                    If length >= 4 Then
                        i = BitConverter.ToInt32(bytes, 0)
                        toVal = tok.tokenString & ltext & " ( " & i.ToString & " )" & vbNewLine
                    Else
                        MsgBox("sint bounding error: " & length & vbNewLine & tok.tokenString)
                        Return -999
                    End If

                Case "<sint>"
                    Dim i As Int32
                    If length >= 4 Then
                        i = BitConverter.ToInt32(bytes, 0)
                        toVal = tok.tokenString & ltext & " ( " & i.ToString & " )" & vbNewLine
                    Else
                        If length = 0 Then
                            toVal = tok.tokenString & ltext & " ( )" & vbNewLine
                        Else
                            MsgBox("<sint> bounding error: " & length & vbNewLine & tok.tokenString)
                            Return -999
                        End If
                    End If


                Case "uint:uint"
                    Dim n As UInt32
                    Dim m As UInt32
                    n = BitConverter.ToUInt32(bytes, 0)
                    m = BitConverter.ToUInt32(bytes, 4)
                    toVal = tok.tokenString & ltext & " ( " & n.ToString & " " & m.ToString & " )" & vbNewLine


                Case "float"
                    Dim s As Single
                    Dim x As String

                    ' "float" needs exactly 4 bytes; 0 bytes prints empty brackets.
                    If length = 4 Then
                        s = BitConverter.ToSingle(bytes, 0)
                        x = s.ToString
                        ' When the default text uses exponent notation, the value is re-rendered
                        ' with the "e" format specifier, which gives a six-digit mantissa with a
                        ' lower-case e.
                        If InStr(x, "E") > 0 Then
                            x = s.ToString("e")

                        End If
                        toVal = tok.tokenString & ltext & " ( " & x & " )" & vbNewLine
                    Else
                        If length = 0 Then
                            toVal = tok.tokenString & ltext & " ( )" & vbNewLine
                        Else
                            MsgBox("float bounding error")
                            Return -999
                        End If

                    End If

                ' dwordtostring prints the 4 bytes as 8 hex digits, the last byte first.
                Case "dword"
                    toVal = tok.tokenString & ltext & " ( " & dwordtostring(bytes) & " )" & vbNewLine

                ' The first 4 bytes are printed as a hex dword and bytes 4 to 7 as an unsigned
                ' integer.
                Case "dword:uint"
                    Dim s As String = dwordtostring(bytes)

                    Dim i As UInt32

                    i = BitConverter.ToUInt32(bytes, 4)

                    toVal = tok.tokenString & ltext & " ( " & s & " " & i.ToString & " )" & vbNewLine


                Case "string"
                    Dim ulen As Int32
                    Dim temp As String
                    Dim i As Int32
                    ' A little-endian 2-byte character count comes first. Each character's low
                    ' byte then sits at every other byte from offset 2.
                    ulen = bytes(1) * 256 + bytes(0)
                    temp = ""

                    For i = 0 To ulen - 1
                        temp = temp & Chr(bytes(i * 2 + 2))
                    Next i

                    ' Backslashes are doubled before the quoting test, so any value with a
                    ' backslash is always quoted; for example a\b is printed as "a\\b". An empty
                    ' value is not quoted in this case.
                    temp = Replace(temp, "\", "\\")
                    If InStr(temp, " ") > 0 Or InStr(temp, "\") > 0 Or InStr(temp, "(") > 0 Or InStr(temp, ")") > 0 Then  '  string contains spaces or "\" then add quotes needed for ffeditc parser
                        temp = Chr(34) & temp & Chr(34)
                    End If

                    toVal = tok.tokenString & ltext & " ( " & temp & " )" & vbNewLine

                Case "string:string"
                    Dim ulen As Int32
                    Dim s As Integer
                    Dim v As String, u As String
                    Dim i As Int32

                    ' Two length-prefixed strings follow each other. The second count sits right
                    ' after the first string's last character.
                    ulen = bytes(1) * 256 + bytes(0)
                    s = 2
                    v = ""
                    u = ""
                    For i = 0 To ulen - 1
                        v = v & Chr(bytes(s))
                        s = s + 2
                    Next i
                    ' s points just past the first string, so these two bytes are the second
                    ' string's count.
                    ulen = bytes(s + 1) * 256 + bytes(s)
                    s = s + 2

                    For i = 0 To ulen - 1
                        u = u & Chr(bytes(s))
                        s = s + 2
                    Next i

                    v = Replace(v, "\", "\\")
                    u = Replace(u, "\", "\\")

                    ' Unlike "string", these values are quoted when empty as well, so an empty
                    ' name still leaves a visible token for parse to split.
                    If v = "" Or InStr(v, " ") > 0 Or InStr(v, "\") > 0 Or InStr(v, "(") > 0 Or InStr(v, ")") > 0 Then  '  string empty or contains spaces or "\" then add quotes needed for ffeditc parser
                        v = Chr(34) & v & Chr(34)
                    End If
                    If u = "" Or InStr(u, " ") > 0 Or InStr(u, "\") > 0 Or InStr(u, "(") > 0 Or InStr(u, ")") > 0 Then  '  string empty or contains spaces or "\" then add quotes needed for ffeditc parser
                        u = Chr(34) & u & Chr(34)
                    End If

                    toVal = tok.tokenString & ltext & " ( " & v & " " & u & " )" & vbNewLine

                Case "float:float:float"
                    Dim x As Single, y As Single, z As Single
                    Dim v As String, u As String, t As String
                    x = BitConverter.ToSingle(bytes, 0)
                    y = BitConverter.ToSingle(bytes, 4)
                    z = BitConverter.ToSingle(bytes, 8)
                    v = x.ToString
                    u = y.ToString
                    t = z.ToString

                    If InStr(v, "E") > 0 Then
                        v = x.ToString("e")
                    End If
                    If InStr(u, "E") > 0 Then
                        u = y.ToString("e")
                    End If
                    If InStr(t, "E") > 0 Then
                        t = z.ToString("e")
                    End If
                    toVal = tok.tokenString & ltext & " ( " & v & " " & u & " " & t & " )" & vbNewLine


                Case "float:float"
                    Dim x As Single, y As Single
                    Dim v As String, u As String
                    x = BitConverter.ToSingle(bytes, 0)
                    y = BitConverter.ToSingle(bytes, 4)
                    v = x.ToString
                    u = y.ToString

                    If InStr(v, "E") > 0 Then
                        v = x.ToString("e")
                    End If
                    If InStr(u, "E") > 0 Then
                        u = y.ToString("e")
                    End If
                    toVal = tok.tokenString & ltext & " ( " & v & " " & u & " )" & vbNewLine

                Case "float:float:float:float"
                    Dim x As Single, y As Single, z As Single, c As Single
                    Dim v As String, u As String, t As String, d As String
                    x = BitConverter.ToSingle(bytes, 0)
                    y = BitConverter.ToSingle(bytes, 4)
                    z = BitConverter.ToSingle(bytes, 8)
                    c = BitConverter.ToSingle(bytes, 12)
                    v = x.ToString
                    u = y.ToString
                    t = z.ToString
                    d = c.ToString

                    If InStr(v, "E") > 0 Then
                        v = x.ToString("e")
                    End If
                    If InStr(u, "E") > 0 Then
                        u = y.ToString("e")
                    End If
                    If InStr(t, "E") > 0 Then
                        t = z.ToString("e")
                    End If
                    If InStr(d, "E") > 0 Then
                        d = c.ToString("e")
                    End If
                    toVal = tok.tokenString & ltext & " ( " & v & " " & u & " " & t & " " & d & " )" & vbNewLine

                Case "float:float:float:float:float:float"
                    Dim x As Single, y As Single, z As Single, g As Single, h As Single, j As Single
                    x = BitConverter.ToSingle(bytes, 0)
                    y = BitConverter.ToSingle(bytes, 4)
                    z = BitConverter.ToSingle(bytes, 8)
                    g = BitConverter.ToSingle(bytes, 12)
                    h = BitConverter.ToSingle(bytes, 16)
                    j = BitConverter.ToSingle(bytes, 20)
                    toVal = tok.tokenString & ltext & " ( " & x.ToString & " " & y.ToString & " " & z.ToString & " " & g.ToString & " " & h.ToString & " " & j.ToString & " )" & vbNewLine


                Case "float:float:float:float:float:float:float:float:float"
                    Dim a As Single, b As Single, c As Single, d As Single, e As Single, f As Single, g As Single, h As Single, i As Single

                    a = BitConverter.ToSingle(bytes, 0)
                    b = BitConverter.ToSingle(bytes, 4)
                    c = BitConverter.ToSingle(bytes, 8)
                    d = BitConverter.ToSingle(bytes, 12)
                    e = BitConverter.ToSingle(bytes, 16)
                    f = BitConverter.ToSingle(bytes, 20)
                    g = BitConverter.ToSingle(bytes, 24)
                    h = BitConverter.ToSingle(bytes, 28)
                    i = BitConverter.ToSingle(bytes, 32)

                    toVal = tok.tokenString & ltext & " ( " & a.ToString & " " & b.ToString & " " & c.ToString & " " & d.ToString & " " & e.ToString & " " & f.ToString & " " & g.ToString & " " & h.ToString & " " & i.ToString & " )" & vbNewLine

                Case "uint:float"
                    Dim v As UInt32
                    Dim d As Single
                    v = BitConverter.ToUInt32(bytes, 0)
                    d = BitConverter.ToSingle(bytes, 4)
                    toVal = tok.tokenString & ltext & " ( " & v.ToString & " " & d.ToString & " )" & vbNewLine

                ' Printed as "Name ( a ) b c d", with the first value bracketed on its own and no
                ' closing bracket. parse starts its bracket count at 2 for SectionCurve, so the
                ' enclosing TrackSection's ")" ends the entry.
                Case "(uint):uint:float:float"
                    Dim s As UInt32
                    Dim t As UInt32
                    Dim u As Single
                    Dim v As Single
                    s = BitConverter.ToUInt32(bytes, 0)
                    t = BitConverter.ToUInt32(bytes, 4)
                    u = BitConverter.ToSingle(bytes, 8)
                    v = BitConverter.ToSingle(bytes, 12)
                    ' The first value s comes from bytes 0 to 3, which restoreDynamicTrack fills
                    ' with 1 for a curve and 0 for a straight section.
                    toVal = tok.tokenString & ltext & " ( " & s.ToString & " ) " & t.ToString & " " & u.ToString & " " & v.ToString & vbNewLine

                Case "sint:sint:float:float:float"
                    Dim u As Int32
                    Dim v As Int32
                    Dim w As Single
                    Dim x As Single
                    Dim y As Single
                    u = BitConverter.ToInt32(bytes, 0)
                    v = BitConverter.ToInt32(bytes, 4)
                    w = BitConverter.ToSingle(bytes, 8)
                    x = BitConverter.ToSingle(bytes, 12)
                    y = BitConverter.ToSingle(bytes, 16)

                    Return tok.tokenString & ltext & " ( " & u.ToString & " " & v.ToString & " " & w.ToString & " " & x.ToString & " " & y.ToString & " )" & vbNewLine

                ' The first 4 bytes hold a count, and count groups of four floats follow. Group t
                ' starts at byte 4 + 16t, so a count of 2 reads floats at 4, 8, 12, 16 and then
                ' 20, 24, 28, 32.
                Case "uint{float:float:float:float}"

                    Dim t As Object
                    Dim m As Single
                    Dim n As Single
                    Dim o As Single
                    Dim p As Single
                    Dim bytes2 As Byte()
                    ReDim bytes2(0 To 3)
                    bytes2(0) = bytes(0)
                    bytes2(1) = bytes(1)
                    bytes2(2) = bytes(2)
                    bytes2(3) = bytes(3)
                    Dim s As Object
                    s = cvLong(bytes2)
                    Dim ts2 As String

                    ts2 = tok.tokenString & ltext & " ( " & s.ToString & " "


                    ' A count of 0 prints just the count and the closing bracket.
                    For t = 0 To s - 1
                        m = BitConverter.ToSingle(bytes, 4 + (t * (4 * 4)))
                        n = BitConverter.ToSingle(bytes, 8 + (t * (4 * 4)))
                        o = BitConverter.ToSingle(bytes, 12 + (t * (4 * 4)))
                        p = BitConverter.ToSingle(bytes, 16 + (t * (4 * 4)))
                        ts2 = ts2 & m.ToString & " " & n.ToString & " " & o.ToString & " " & p.ToString & " "
                    Next
                    Return ts2 & ")" & vbNewLine

                ' The bracket is left open because the nest's children follow; getBlock closes it.
                Case "( uint"
                    Dim n As UInt32
                    n = BitConverter.ToUInt32(bytes, 0)
                    toVal = tok.tokenString & ltext & " ( " & n.ToString & vbNewLine

                ' Used for nests that carry no value: only the opening bracket is printed.
                Case ""
                    toVal = tok.tokenString & ltext & " (" & vbNewLine

                ' Any dataType with no case here, "ignore" included, is reported and fails the
                ' render.
                Case Else
                    MsgBox("No formatting method [" & tok.dataType & "]")
                    Return -999
            End Select

        End Function
    End Structure

    ''' <summary>
    ''' Count of filled slots in tokenData and the next slot addToken writes to. It is Shared, so
    ''' one table serves every instance.
    ''' </summary>
    Shared tokens As Int32
    ''' <summary>
    ''' Token table searched linearly by id (getTokenByBytes) and by name (getTokenByString).
    ''' </summary>
    Shared tokenData() As token
    ''' <summary>
    ''' Scratch buffer that parse appends binary records to while reading a text file. load hands
    ''' its array to the world file entry and then clears it.
    ''' </summary>
    Private wf As wfStructure
    ''' <summary>
    ''' Set by parse from the Tr_Worldfile description text and copied into the world file by the
    ''' binary path of load.
    ''' </summary>
    Private wfLtext As String
    ''' <summary>
    ''' One element per loaded file, in load order. It is Nothing after clear, which the count
    ''' property turns into 0.
    ''' </summary>
    Public worldFiles() As wfStructure

    ''' <summary>
    ''' The token table must exist before clear and any later load or save, so it is built first.
    ''' </summary>
    Sub init()
        initTokens()
        initialised = True
        clear()
    End Sub
    Sub clear()
        Erase worldFiles
    End Sub

    ''' <summary>
    ''' parse adds one on every call and subtracts one after each nested entry other than
    ''' Tr_Worldfile.
    ''' </summary>
    Dim nest = 0

    ''' <summary>
    ''' isEntry marks tokens allowed at top level, and isNest marks tokens whose records contain
    ''' child records. belongsTo is a comma list of allowed parent names, or "*".
    ''' </summary>
    Structure token
        Dim tokenId As Int64
        Dim tokenString As String
        Dim isNest As Boolean
        Dim isEntry As Boolean
        Dim dataType As String
        Dim belongsTo As String
    End Structure

    ''' <summary>
    ''' Sums the allocated buffer sizes. These can exceed each file's logical length by up to the
    ''' 8192-byte growth step.
    ''' </summary>
    ReadOnly Property wfDataLen() As Int64
        Get
            Dim result As Int64 = 0
            Dim i As Int32
            For i = 0 To count - 1
                result = result + worldFiles(i).data.Length
            Next
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Reads the first 4 bytes as a little-endian unsigned value into an Int64, ignoring any
    ''' further bytes; for example, bytes 4B 00 04 00 give &amp;H4004B.
    ''' </summary>
    Shared Function cvLong(ByVal bytes() As Byte) As Object
        Dim L0 As Int64, L1 As Int64, l2 As Int64, l3 As Int64
        ' Fewer than 4 bytes yields Nothing rather than a number.
        If bytes.Length < 4 Then Return Nothing


        L0 = bytes(0)
        L1 = bytes(1)
        l2 = bytes(2)
        l3 = bytes(3)

        Return L0 + (L1 * 256&) + (l2 * 65536&) + (l3 * 16777216&)
    End Function

    ''' <summary>
    ''' On a miss it shows the id in hex and returns a token whose tokenId is -999 and whose other
    ''' fields are empty. Callers test that sentinel.
    ''' </summary>
    Private Shared Function getTokenByBytes(ByVal bytes() As Byte) As Object
        '  scans each token until reaches match with token id  
        Dim i As Object, id As Int64, temp2 As token
        id = CType(wfClass.cvLong(bytes), Int64)
        For i = 0 To tokenData.Length - 1

            If tokenData(i).tokenId = id Then
                Return tokenData(i)
            End If
        Next i
        MsgBox("Token: &h" & Hex(id) & " not found ")
        temp2.tokenId = -999
        Return temp2

    End Function

    ''' <summary>
    ''' Matching ignores case unless caseCheck is True. initTokens uses an exact match when it
    ''' validates parent names.
    ''' </summary>
    Private Shared Function getTokenByString(ByVal str As String, Optional ByVal caseCheck As Boolean = False) As Object
        ' scans each token until match with text string 
        Dim i As Int32, temp2 As token
        For i = 0 To tokenData.Length - 1
            If caseCheck = False Then
                If UCase(tokenData(i).tokenString) = UCase(str) Then
                    Return tokenData(i)
                End If
            Else
                If tokenData(i).tokenString = str Then
                    Return tokenData(i)
                End If
            End If
        Next i
        MsgBox("Token: " & str & " not found")
        temp2.tokenId = -999
        Return temp2

    End Function
    ''' <summary>
    ''' Grows tokenData by one element on each call, so token order in the table follows the order
    ''' of registration.
    ''' </summary>
    Private Shared Sub addToken(ByVal id As Int64, ByVal str As String, ByVal dataType As String, Optional ByVal isEntry As Boolean = False, Optional ByVal isNest As Boolean = False, Optional ByVal belongsTo As String = "*")
        ReDim Preserve tokenData(0 To tokens)
        tokenData(tokens).tokenId = id
        tokenData(tokens).tokenString = str
        tokenData(tokens).isEntry = isEntry
        tokenData(tokens).isNest = isNest
        tokenData(tokens).dataType = dataType
        ' dataType parts are separated by colons and only belongsTo uses commas, so a comma here
        ' is reported as a registration slip.
        If InStr(dataType, ",") > 0 Then
            MsgBox("Add token:" & str)
        End If
        tokenData(tokens).belongsTo = belongsTo
        tokens = tokens + 1
    End Sub

    ''' <summary>
    ''' Rebuilds the token table from slot 0 and then checks that every parent name used in
    ''' belongsTo is itself a registered token.
    ''' </summary>
    Private Shared Sub initTokens()
        tokens = 0
        addToken(&H40003L, "Static", "", True, True, "Tr_Worldfile")
        addToken(&H40005L, "TrackObj", "", True, True, "Tr_Worldfile")
        addToken(&H40006L, "Dyntrack", "", True, True, "Tr_Worldfile")
        addToken(&H40008L, "Forest", "", True, True, "Tr_Worldfile")
        addToken(&H40009L, "Telepole", "", True, True, "Tr_Worldfile")
        addToken(&H4000BL, "CollideObject", "", True, True, "Tr_Worldfile")
        addToken(&H4000DL, "Wagon", "", True, True, "Tr_Worldfile")
        addToken(&H4000EL, "Engine", "", True, True, "Tr_Worldfile")
        addToken(&H4000FL, "Train", "", True, True, "Tr_Worldfile")
        addToken(&H40011L, "Signal", "", True, True, "Tr_Worldfile")
        addToken(&H40038L, "Gantry", "", True, True, "Tr_Worldfile")
        addToken(&H40039L, "CarSpawner", "", True, True, "Tr_Worldfile")
        addToken(&H4003BL, "Pickup", "", True, True, "Tr_Worldfile")
        addToken(&H4003CL, "Platform", "", True, True, "Tr_Worldfile")
        addToken(&H4003DL, "Siding", "", True, True, "Tr_Worldfile")
        addToken(&H4003EL, "LevelCr", "", True, True, "Tr_Worldfile")
        addToken(&H4003FL, "Transfer", "", True, True, "Tr_Worldfile")
        ' The file wrapper. parse does not store a record for it in data, and binary save writes
        ' it around data.
        addToken(&H4004BL, "Tr_Worldfile", "", True, True, "*")
        addToken(&H40040L, "Speedpost", "", True, True, "Tr_Worldfile")
        addToken(&H40041L, "Hazard", "", True, True, "Tr_Worldfile")
        addToken(&H4004CL, "Tr_Watermark", "sint", True, False, "Tr_Worldfile")

        ' "( uint" nests carry one uint value in their header before their children.
        addToken(&H400BAL, "SignalUnits", "( uint", False, True, "Signal")
        addToken(&H400BBL, "SignalUnit", "( uint", False, True, "SignalUnits")

        addToken(&H4005FL, "FileName", "string", False, False, "Static,Gantry,TrackObj,CollideObject,LevelCr,Pickup,Hazard,Siding,Speedpost,Transfer,Signal,Wagon")
        addToken(&H40061L, "Position", "float:float:float", False, False, "Static,Gantry,TrackObj,CollideObject,Dyntrack,Telepole,CarSpawner,Platform,LevelCr,Pickup,Hazard,Siding,Speedpost,Transfer,Forest,Signal,ViewDbSphere,Engine,Wagon")
        addToken(&H40062L, "Direction", "float:float:float", False, False, "Static,Gantry,TrackObj,Telepole,Engine")
        addToken(&H40063L, "MaxVisDistance", "float", False, False, "Static,Gantry,TrackObj,CollideObject,Telepole,CarSpawner,Platform,LevelCr,Pickup,Siding,Transfer,Forest,Signal,Engine,Wagon")
        addToken(&H40064L, "Quality", "uint", False, False, "Static,Gantry,TrackObj,Telepole,Engine")
        addToken(&H40065L, "StaticDetailLevel", "sint", False, False, "Static,Gantry,TrackObj,Dyntrack,CollideObject,CarSpawner,Platform,LevelCr,Pickup,Siding,Speedpost,Transfer,Forest,Signal,Wagon")
        addToken(&H40068L, "StaticFlags", "dword", False, False, "Static,Gantry,TrackObj,Dyntrack,CollideObject,CarSpawner,Platform,LevelCr,Pickup,Siding,Speedpost,Transfer,Forest,Signal,Wagon")
        addToken(&H40069L, "CollideFlags", "uint", False, False, "TrackObj,Dyntrack,CollideObject,Pickup,Siding,Wagon")
        addToken(&H4006AL, "CollideFunction", "uint", False, False, "Static,TrackObj,CollideObject")

        addToken(&H4006CL, "UiD", "uint", False, False, "Static,Gantry,TrackObj,Dyntrack,CollideObject,Telepole,CarSpawner,Platform,LevelCr,Pickup,Hazard,Siding,Speedpost,Transfer,Forest,Signal,Engine,Wagon")
        ' TrackSections and TrackSection are nests with no value; restoreDynamicTrack writes them
        ' and convertToTrackObj removes them.
        addToken(&H4006DL, "TrackSections", "", False, True, "Dyntrack")
        addToken(&H4006EL, "TrackSection", "", False, True, "TrackSections")
        addToken(&H40077L, "SectionIdx", "uint", False, False, "TrackObj,Dyntrack")
        ' SectionCurve records use a length field that understates their 16-byte payload; getBlock
        ' and parse both apply that convention.
        addToken(&H40078L, "SectionCurve", "(uint):uint:float:float", False, False, "TrackSection")
        addToken(&H4007CL, "JNodePosn", "sint:sint:float:float:float", False, False, "TrackObj")
        addToken(&H4009EL, "SignalSubObj", "dword", False, False, "Signal")
        addToken(&H400C1L, "Elevation", "float", False, False, "TrackObj,Dyntrack")
        addToken(&H400C8L, "Population", "uint", False, False, "Forest,Telepole")
        addToken(&H400CBL, "ScaleRange", "float:float", False, False, "Forest")
        addToken(&H400C9L, "Area", "float:float", False, False, "Forest")
        addToken(&H400CCL, "StartPosition", "float:float:float", False, False, "Telepole")
        addToken(&H400CDL, "EndPosition", "float:float:float", False, False, "Telepole")
        addToken(&H400CEL, "StartType", "uint", False, False, "Telepole")
        addToken(&H400CFL, "EndType", "uint", False, False, "Telepole")
        addToken(&H40115L, "StartDirection", "float", False, False, "Telepole")
        addToken(&H40116L, "EndDirection", "float", False, False, "Telepole")
        addToken(&H40117L, "ViewDbSphere", "", True, True, "Tr_Worldfile,ViewDbSphere")
        addToken(&H40118L, "Radius", "float", False, False, "ViewDbSphere")
        addToken(&H40119L, "NoDirLight", "<uint>", False, False, "Static,Gantry,CollideObject")
        addToken(&H4011BL, "VDbId", "uint", False, False, "Static,Gantry,TrackObj,Dyntrack,CollideObject,Telepole,CarSpawner,Platform,LevelCr,Pickup,Hazard,Siding,Speedpost,Transfer,Forest,Signal,Wagon,ViewDbSphere")
        addToken(&H4011CL, "VDbIdCount", "uint", True, False, "Tr_Worldfile")
        addToken(&H4012AL, "Matrix3x3", "float:float:float:float:float:float:float:float:float", False, False, "Static,TrackObj,Forest")
        addToken(&H4026EL, "TrItemId", "uint:uint", False, False, "CarSpawner,Platform,LevelCr,Pickup,Hazard,Siding,Speedpost,SignalUnit")
        addToken(&H40281L, "CoupledWith", "uint", False, False, "Engine,Wagon")
        addToken(&H40282L, "WagonData", "string", False, False, "Wagon")
        addToken(&H40283L, "EngineData", "string", False, False, "Engine")
        addToken(&H40284L, "FirstWagon", "uint", False, False, "Train")
        addToken(&H40285L, "QDirection", "float:float:float:float", False, False, "Static,Gantry,TrackObj,Dyntrack,CollideObject,CarSpawner,Platform,LevelCr,Pickup,Hazard,Siding,Speedpost,Transfer,Forest,Signal,Wagon")
        addToken(&H40287L, "TrainData", "string", False, False, "Train")
        addToken(&H40288L, "Inverse", "sint", False, False, "Engine")
        addToken(&H40289L, "Flip", "sint", False, False, "Engine")
        addToken(&H4028AL, "NotCoupledToActiveTrain", "<sint>", False, False, "Engine,Wagon")
        addToken(&H40286L, "EngineVariables", "float:float:float:float:float:float", False, False, "Engine")

        addToken(&H40317L, "Config", "uint", False, False, "Telepole")
        addToken(&H40326L, "PlatformName", "string:string", False, False, "Platform")
        addToken(&H40327L, "PlatformData", "dword", False, False, "Platform")
        addToken(&H4032BL, "SpeedRange", "float:float", False, False, "Pickup,Siding")
        addToken(&H4032CL, "PickupType", "uint:uint", False, False, "Pickup")
        addToken(&H4032DL, "PickupAnimData", "uint:float", False, False, "Pickup")
        addToken(&H4032EL, "PickupCapacity", "float:float", False, False, "Pickup")
        addToken(&H40330L, "CarFrequency", "float", False, False, "CarSpawner")
        addToken(&H40331L, "CarAvSpeed", "float", False, False, "CarSpawner")
        addToken(&H40333L, "SidingName", "string", False, False, "Siding")
        addToken(&H40334L, "SidingData", "dword", False, False, "Siding")
        addToken(&H40336L, "LevelCrParameters", "float:float", False, False, "LevelCr")
        addToken(&H40337L, "LevelCrData", "dword:uint", False, False, "LevelCr")
        addToken(&H40338L, "LevelCrTiming", "float:float:float", False, False, "LevelCr")
        addToken(&H4033FL, "Speed_Sign_Shape", "uint{float:float:float:float}", False, False, "Speedpost")
        addToken(&H40342L, "Speed_Digit_Tex", "string", False, False, "Speedpost")
        addToken(&H40347L, "Speed_Text_Size", "float:float:float", False, False, "Speedpost")
        addToken(&H40354L, "Width", "float", False, False, "Transfer")
        addToken(&H40355L, "Height", "float", False, False, "Transfer")
        addToken(&H40356L, "TreeTexture", "string", False, False, "Forest")
        addToken(&H40357L, "TreeSize", "float:float", False, False, "Forest")
        addToken(&H40358L, "Birds", "<sint>", False, False, "Forest")
        addToken(&H404CFL, "CrashProbability", "float", False, False, "LevelCr")

        ' "ignore" tokens are skipped by parse and produce no bytes in data.
        addToken(&HEEFFFFFE, "_INFO", "ignore", True, False, "*")
        addToken(&HEEFFFFFF, "_SKIP", "ignore", True, False, "*")
        Dim i As Int32

        ' Any unknown parent name stops the whole program with End after the message, so a typo in
        ' the table cannot go unnoticed.
        For i = 0 To tokens - 1
            Dim x As Object = Split(tokenData(i).belongsTo, ",")
            Dim ti As String
            For Each ti In x
                If ti <> "*" Then
                    Dim tToken As token = CType(getTokenByString(ti, True), token)
                    If tToken.tokenId = -999 Then
                        MsgBox("'" & ti & "' is not a valid belongto token for token '" & tokenData(i).tokenString & "'")
                        End
                    End If
                End If
            Next ti
        Next i


    End Sub
    ''' <summary>
    ''' Writes world file wfIdx to its own path in the chosen format, after copying the old file to
    ''' a ".dtbak" backup. Text formats are rendered entry by entry through toAscii. Binary formats
    ''' write data inside a Tr_Worldfile wrapper. It returns wfIdx on success, "-999" when an entry
    ''' cannot be rendered, and Nothing after an error.
    ''' </summary>
    Function save(ByVal wfIdx As Int32, Optional ByVal overrideFormat As String = "") As Object
        Dim filename As String

        On Error GoTo fail
        filename = worldFiles(wfIdx).filename

        ' The culture is set on the current thread and stays in force after save returns. toVal's
        ' number-to-text calls use it, so decimals come out with a dot.
        Dim culture = New System.Globalization.CultureInfo("en-GB")
        System.Threading.Thread.CurrentThread.CurrentCulture = culture

        Dim format As String = ""
        ' Later checks win: when several menu items are ticked, UT beats CB, CB beats UB, and UB
        ' beats keeping the loaded format.
        If frm.menuWfSaveUnchanged.Checked = True Then
            format = worldFiles(wfIdx).format
        End If
        If frm.menuWfSaveUB.Checked = True Then
            format = "UB"
        End If
        If frm.menuWfSaveCB.Checked = True Then
            format = "CB"
        End If
        If frm.menuWfSaveUT.Checked = True Then
            format = "UT"
        End If

        ' A non-empty overrideFormat beats every menu choice.
        If overrideFormat <> "" Then
            format = overrideFormat
        End If


        ' CT is rendered as text here and compressed further down.
        If format = "UT" Or format = "CT" Then
            Dim entryIdx As Object
            Dim ms As New System.IO.MemoryStream
            Dim stream As System.IO.Stream
            Dim s As String

            ' Every character is written as its low byte followed by a zero byte, the same
            ' two-byte layout parse reads back.
            s = "JINX0w0t______" & vbNewLine & vbNewLine
            s = s & "Tr_Worldfile (" & vbNewLine
            Dim i As Int32
            For i = 0 To Len(s) - 1
                ms.WriteByte(Asc(Mid(s, i + 1, 1)))
                ms.WriteByte(0)

            Next i


            Dim j As Int32
            ' Each top-level entry is rendered in turn. The first failing entry aborts before the
            ' file is touched, so the disc copy stays as it was.
            For entryIdx = 0 To worldFiles(wfIdx).count - 1          '  output entries
                worldFiles(wfIdx).pointer = 0
                If worldFiles(wfIdx).length > 0 Then

                    Dim s2 As Object
                    s2 = worldFiles(wfIdx).toAscii(entryIdx)
                    ' An entry that renders as "-999" stops the whole save.
                    If s2 = "-999" Then
                        MsgBox("Unable to save world file due to errors contained within it")
                        ms.Close()
                        Return "-999"
                    End If

                    s = s2
                    For j = 0 To Len(s) - 1
                        ms.WriteByte(Asc(Mid(s, j + 1, 1)))
                        ms.WriteByte(0)

                    Next j
                End If
            Next entryIdx
            ' Closes the Tr_Worldfile bracket and ends the line, each character followed by a zero
            ' byte.
            ms.WriteByte(&H29)
            ms.WriteByte(0)
            ms.WriteByte(&HD)
            ms.WriteByte(0)
            ms.WriteByte(&HA)
            ms.WriteByte(0)


            ms.Position = 0
            ' The backup is overwritten each time and made before FileMode.Create truncates the
            ' original. A missing file raises an error and goes to fail.
            System.IO.File.Copy(filename, filename & ".dtbak", True)
            stream = System.IO.File.Open(filename, FileMode.Create, FileAccess.Write)

            Dim result() As Byte
            ReDim result(0 To ms.Length - 1)
            ms.Read(result, 0, ms.Length)
            ms.Close()

            ' UT starts with the FF FE marker, then the 16-character signature as 32 bytes.
            If format = "UT" Then
                stream.WriteByte(&HFF)
                stream.WriteByte(&HFE)
                stream.Write(stringToBytes("SIMISA@@@@@@@@@@"), 0, 32)
            Else
                stream.WriteByte(&HFF)
                stream.WriteByte(&HFE)
                stream.Write(stringToBytes("SIMISA@F"), 0, 16)
                Dim fileLen(0 To 3) As Byte
                fileLen = uint32ToBytes(result.Length)

                stream.WriteByte(fileLen(0))
                stream.WriteByte(0)
                stream.WriteByte(fileLen(1))
                stream.WriteByte(0)
                stream.WriteByte(fileLen(2))
                stream.WriteByte(0)
                stream.WriteByte(fileLen(3))
                stream.WriteByte(0)

                stream.Write(stringToBytes("@@@@"), 0, 8)
                Dim p As Int64
                ' p is the value ZlibCompress returns; result is cut to its first p bytes before
                ' writing.
                p = ZlibCompress(result)
                ReDim Preserve result(0 To p - 1)
            End If

            stream.Write(result, 0, result.Length)
            stream.Flush()
            stream.Close()

        End If


        ' Binary output: a 16-byte ASCII line, the Tr_Worldfile wrapper record, then data up to
        ' length.
        If format = "UB" Or format = "CB" Then

            Dim size As Int64 = 0
            Dim ms As New System.IO.MemoryStream
            Dim stream As System.IO.Stream, s, length, lText
            Dim lStr As Byte

            ' 14 characters plus CR LF make 16 bytes, matching the 16 bytes load skips after the
            ' signature.
            s = "JINX0w0b______" & vbNewLine
            length = worldFiles(wfIdx).length
            lText = worldFiles(wfIdx).wfLtext
            lStr = Len(lText)
            ms.Write(asciiToBytes(s), 0, s.length)

            ms.Write(uint32ToBytes(&H4004BL), 0, 4)  ' added Worldfile token

            ' Wrapper length = data length + 1 description-count byte + 2 bytes per description
            ' character; for example, 1000 data bytes and no description give 1001.
            ms.Write(uint32ToBytes(length + lStr + lStr + 1), 0, 4)
            ms.WriteByte(lStr)

            If lText <> "" Then
                ms.Write(stringToBytes(lText), 0, lStr + lStr)
            End If

            ' Only the logical bytes are written, so spare buffer capacity never reaches the file.
            ms.Write(worldFiles(wfIdx).data, 0, worldFiles(wfIdx).length)

            ms.Position = 0
            size = ms.Length
            Dim result() As Byte
            ReDim result(0 To size - 1)
            ms.Read(result, 0, size)
            ms.Flush()
            ms.Close()

            System.IO.File.Copy(filename, filename & ".dtbak", True)
            stream = System.IO.File.Open(filename, FileMode.Create, FileAccess.Write)

            ' UB writes the 16-byte signature and then the body as is.
            If format = "UB" Then
                stream.Write(asciiToBytes("SIMISA@@@@@@@@@@"), 0, 16)

            Else

                ' CB writes an 8-byte signature, the 4-byte uncompressed body size and 4 more
                ' bytes, then the compressed body, matching the 8 + 4 + 4 bytes load reads for CB.
                stream.Write(asciiToBytes("SIMISA@F"), 0, 8)
                stream.Write(uint32ToBytes(size), 0, 4)
                stream.Write(asciiToBytes("@@@@"), 0, 4)
                Dim p As Int64
                p = ZlibCompress(result)
                ReDim Preserve result(0 To p - 1)
            End If

            stream.Write(result, 0, result.Length)

            stream.Flush()
            stream.Close()

        End If
        ' The stored format, time, size and hash are refreshed so scanAll does not treat the file
        ' just written as changed on disc.
        worldFiles(wfIdx).format = format
        Dim fi As New IO.FileInfo(filename)
        worldFiles(wfIdx).modified = fi.LastWriteTime
        worldFiles(wfIdx).filesize = fi.Length
        worldFiles(wfIdx).fileMd5 = common.getFileMd5Hash(filename)
        Return wfIdx
' Any runtime error after On Error ends here. Two messages are shown and the function returns
' Nothing.
fail:
        MsgBox(Err.Description)
        MsgBox("Error when trying to save world file, changes will not be saved" & vbCrLf & vbCrLf)

    End Function
    ''' <summary>
    ''' Concatenates the token-wrapped getBytes of every world file whose hasDynamic is True. It
    ''' returns Nothing when no file qualifies.
    ''' </summary>
    ReadOnly Property getBytes As Byte()
        Get
            Dim temp As Byte() = Nothing
            Dim i As Int32
            For i = 0 To count - 1
                If worldFiles(i).hasDynamic = True Then
                    common.appendBytes(temp, common.writeByteToken(&H13L, worldFiles(i).getBytes, -1L, ""))
                End If
            Next i
            Return temp
        End Get
    End Property
    ''' <summary>
    ''' Loads a world file into slot wfIdx, or appends a new slot when wfIdx is -1. The tile comes
    ''' from the short name and the format from getFormat. The body becomes binary records in data,
    ''' either copied straight from a binary file or produced by parse from text, and then the index
    ''' is built. It returns wfIdx, or Nothing on failure.
    ''' </summary>
    Function load(ByVal wfile As String, ByVal wfs As String, ByVal modified As DateTime, Optional ByVal wfIdx As Int32 = -1) As Object
        If initialised = False Then
            init()
        End If

        'create/clear worldfile entry
        If wfIdx = -1 Then
            wfIdx = count
            ReDim Preserve worldFiles(0 To count)
        End If
        Dim culture = New System.Globalization.CultureInfo("en-GB")
        System.Threading.Thread.CurrentThread.CurrentCulture = culture

        Dim verStr As String
        ' Characters 2 to 8 and 9 to 15 of the short name give the tile; for example,
        ' "w-005120+014598.w" gives tileX -5120 and tileY 14598.
        Dim tx As Int64 = CType(Val(Mid(wfs, 2, 7)), Int64)
        Dim ty As Int64 = CType(Val(Mid(wfs, 9, 7)), Int64)
        worldFiles(wfIdx).tileX = tx
        worldFiles(wfIdx).tileY = ty

        worldFiles(wfIdx).filename = wfile
        worldFiles(wfIdx).shortfile = wfs
        worldFiles(wfIdx).modified = modified
        worldFiles(wfIdx).hasChanged = False
        worldFiles(wfIdx).hasLoaded = False
        ' The disc hash is taken before the body is read, so it reflects the file as found.
        worldFiles(wfIdx).fileMd5 = common.getFileMd5Hash(wfile)

        ' getFormat returns "" for a missing file, which matches neither branch below, leaving the
        ' slot with no body.
        verStr = getFormat(wfile)
        worldFiles(wfIdx).format = verStr

        ' Binary path: the body is reduced to a buffer laid out like an uncompressed UB file, and
        ' then the Tr_Worldfile wrapper is stripped off.
        If verStr = "CB" Or verStr = "UB" Then
            Dim filestream As System.IO.FileStream
            Dim bits(0 To 31) As Byte
            filestream = System.IO.File.OpenRead(wfile)
            worldFiles(wfIdx).filesize = filestream.Length
            Dim ms As New System.IO.MemoryStream
            Dim bytes2() As Byte
            ReDim bytes2(0 To filestream.Length - 1)


            ms.Position = 0

            If verStr = "CB" Then

                ' CB header: an 8-byte signature, a 4-byte little-endian uncompressed size, then 4
                ' more bytes that are skipped.
                filestream.Read(bits, 0, 8)
                Dim s1 As Object = filestream.ReadByte
                Dim s2 As Object = filestream.ReadByte
                Dim s3 As Object = filestream.ReadByte
                Dim s4 As Object = filestream.ReadByte
                Dim s As Object = s1 + (s2 * 256) + (s3 * 256 * 256) + (s4 * 256 * 256 * 256)

                filestream.Read(bits, 0, 4)

                ' deflate data expands by at most 1032:1
                If s < 1 Or s > (filestream.Length - filestream.Position) * 1032 Then
                    filestream.Close()
                    MsgBox("Invalid worldfile format")
                    GoTo fail
                End If

                ' The buffer is sized to the uncompressed length and filled with up to that many
                ' of the remaining compressed bytes before ZlibUncompress processes it.
                ReDim bytes2(0 To s - 1)
                filestream.Read(bytes2, 0, s)

                ZlibUncompress(bytes2)
                Dim i As Object, s2x As Object
                ' A 16-byte ASCII signature is put in front so the CB buffer has the same layout
                ' as a UB file.
                s2x = "SIMISA@@@@@@@@@@"
                For i = 1 To s2x.Length

                    ms.WriteByte(Asc(Mid(s2x, i, 1)))

                Next i

            Else

                ReDim bytes2(0 To filestream.Length - 1)
                filestream.Read(bytes2, 0, filestream.Length)
            End If

            ms.Write(bytes2, 0, bytes2.Length)
            filestream.Close()

            ms.Position = 0
            ' Skips the 16-byte signature and the 16-byte text line; the Tr_Worldfile wrapper's
            ' token id and length field follow.
            ms.Read(bits, 0, 32)

            Dim tokenBytes() As Byte
            ReDim tokenBytes(0 To 3)
            ms.Read(tokenBytes, 0, 4)
            Dim lenBytes() As Byte
            ReDim lenBytes(0 To 3)
            ms.Read(lenBytes, 0, 4)
            Dim tokenValue As Object
            Dim l As Int64

            tokenValue = BitConverter.ToInt32(tokenBytes, 0)
            ' l is the length field minus the one description-count byte, and c is taken from just
            ' after that byte; for example, a wrapper with no description and length 1001 yields
            ' exactly the 1000 bytes of inner records.
            l = BitConverter.ToInt32(lenBytes, 0) - 1

            ms.Read(lenBytes, 0, 1)
            ' The bound check ensures c can be filled entirely from what is left in the buffer.
            If l < 1 Or l > ms.Length - ms.Position Then
                ms.Close()
                MsgBox("Invalid worldfile format")
                GoTo fail
            End If
            Dim c() As Byte
            ReDim c(0 To l - 1)
            ms.Read(c, 0, l)

            ms.Close()


            ' Only a body wrapped in the Tr_Worldfile token is stored; anything else is reported
            ' and leaves data empty.
            If tokenValue = &H4004BL Then

                worldFiles(wfIdx).add(c, l)

                ' createIndex returns -999 when it meets an unknown token, and Nothing otherwise.
                Dim x As Object = worldFiles(wfIdx).createIndex

                If x = "-999" Then
                    MsgBox("Worldfile " & wfs & " contains errors - you will not be able to swap dynamic track shapes for this world file.")
                    GoTo fail
                End If
                ' Copies the class-level wfLtext, which parse sets from a text file's Tr_Worldfile
                ' description.
                worldFiles(wfIdx).wfLtext = wfLtext

            Else
                MsgBox("Invalid worldfile format")

            End If
            ms.Close()
        End If


        ' Text path: parse turns the characters into binary records in the scratch wf, and those
        ' bytes become the world file's data.
        If verStr = "UT" Or verStr = "CT" Then 'ENG - Text worldfile
            wf.clear()
            Dim ms As New System.IO.MemoryStream
            Dim filestream As System.IO.FileStream
            Dim bits() As Byte

            filestream = System.IO.File.OpenRead(wfile)
            worldFiles(wfIdx).filesize = filestream.Length
            Dim bytes2() As Byte
            ReDim bytes2(0 To 0)

            If verStr = "CT" Then
                ' CT header: 18 bytes of marker and signature, then 4 length bytes each followed
                ' by a zero (read as u1 to u4), then 8 bytes that are skipped.
                ReDim bytes2(0 To filestream.Length - 27)
                Dim u1 As Object
                Dim u2 As Object
                Dim u3 As Object
                Dim u4 As Object
                ReDim bits(0 To 17)
                filestream.Read(bits, 0, 18)
                u1 = filestream.ReadByte()
                filestream.ReadByte()
                u2 = filestream.ReadByte()
                filestream.ReadByte()
                u3 = filestream.ReadByte()
                filestream.ReadByte()
                u4 = filestream.ReadByte()
                filestream.ReadByte()
                filestream.Read(bits, 0, 8)
                Dim uncompressedLen As Object
                uncompressedLen = u1 + (u2 * 256) + (u3 * 256 * 256) + (u4 * 256 * 256 * 256)
                ' deflate data expands by at most 1032:1
                If uncompressedLen < 1 Or uncompressedLen > (filestream.Length - filestream.Position) * 1032 Then
                    filestream.Close()
                    ms.Close()
                    MsgBox("Invalid worldfile format")
                    GoTo fail
                End If
                ReDim bytes2(0 To uncompressedLen - 1)

                filestream.Read(bytes2, 0, uncompressedLen)
                filestream.Close()
                ZlibUncompress(bytes2)
                Dim i As Object, st2 As Object
                ' The 16-character signature is written at two bytes per character (32 bytes) in
                ' front of the decompressed text.
                st2 = "SIMISA@@@@@@@@@@"
                For i = 1 To st2.length
                    ms.WriteByte(Asc(Mid(st2, i, 1)))
                    ms.WriteByte(0)
                Next i
            Else
                ReDim bytes2(0 To filestream.Length - 1)
                filestream.Read(bytes2, 0, filestream.Length)
                filestream.Close()
            End If

            ms.Write(bytes2, 0, bytes2.Length)
            Dim e As Int64
            ' Parsing starts at byte 64 and covers the rest of the buffer. parent is passed as
            ' Nothing, a token with empty fields; the top-level Tr_Worldfile has belongsTo "*", so
            ' the parent check is skipped for it.
            e = parse(ms, 64, ms.Length - 64, Nothing)
            ms.Close()

            ' A parse failure leaves the slot without a body and returns through fail.
            If e = "-999" Then
                MsgBox("Worldfile " & wfs & " contains errors - you will not be able to swap any shapes on this world file.")

                GoTo fail
            Else
                ' The world file takes wf's array itself. wf.clear then ReDims wf.data, which
                ' allocates a new array, so the loaded bytes are not wiped.
                worldFiles(wfIdx).add(wf.data, wf.length)

                wf.clear()
            End If

        End If

        ' Both paths end by rebuilding the index, so the binary path indexes twice.
        worldFiles(wfIdx).hasLoaded = True
        worldFiles(wfIdx).createIndex()
        Return wfIdx
' Failure exits return Nothing. The slot keeps its name, tile and hash, and hasLoaded stays False.
fail:
    End Function
    ''' <summary>
    ''' Recursive reader for two-bytes-per-character text from offset to offset + term. It writes a
    ''' binary record into wf for each token met, patches each nest's length once its children are
    ''' done, and returns the total bytes written (headers included), or "-999" on error.
    ''' </summary>
    Private Function parse(ByVal wfms As System.IO.MemoryStream, ByVal offset As Int64, ByVal term As Int64, ByVal parent As token) As Object
        Dim a As Int64
        Dim l As Object
        Dim s As Byte
        nest = nest + 1

        ' Every call repositions the shared stream. After a nested call returns, reading carries
        ' on from wherever that call stopped.
        wfms.Position = offset

        Dim temp As String

        temp = ""

        While (wfms.Position < offset + term - 1)

            ' Only the low byte of each character is used and the high byte is read and dropped,
            ' so only character codes below 256 survive.
            s = wfms.ReadByte
            wfms.ReadByte()
            ' A token name ends at "(" or a space. Until then, characters other than CR, LF and
            ' TAB build up in temp through the Else branch.
            If s = Asc("(") Or s = Asc(" ") Then
                If temp <> "" Then
                    Dim entryPos As Int64
                    ' Token names match without regard to case, so "static" maps to Static.
                    Dim tok As token = CType(getTokenByString(temp, False), token)
                    If tok.tokenId = -999 Then
                        MsgBox(temp)
                        Return -999
                    End If
                    Dim values() As String

                    ' Commas are added around both sides so a name only matches a whole list item;
                    ' for example, parent Dyntrack matches TrackSections' list ",Dyntrack,". A
                    ' mismatch only warns, and the record is still written.
                    If tok.belongsTo <> "*" And InStr("," & tok.belongsTo & ",", "," & parent.tokenString & ",") = 0 Then
                        MsgBox("Token '" & tok.tokenString & "' does not apply to parent '" & parent.tokenString & "', though it will be kept during later saves/conversions within DynaTrax.  It might not be possible to convert this world file using ffeditc_unicode, whilst this parameter is included.", 0, "Warning")
                    End If

                    Dim S2 As String = ""
                    Dim g As Object
                    Dim bytes As Byte()
                    ' When the name ended at a space, the text up to the next "(" becomes the
                    ' short description S2, trimmed below.
                    While s <> 40
                        s = wfms.ReadByte
                        wfms.ReadByte()

                        If s <> Asc("(") Then
                            S2 = S2 & Chr(s)
                        End If
                    End While

                    If S2 <> "" Then
                        S2 = Trim(S2)
                    End If

                    temp = ""
                    ReDim values(0 To 0)
                    ' For "( uint" nests the digits after "(" are read before the bracket scan;
                    ' the value is the first run of digits.
                    If tok.dataType = "( uint" Then
                        Dim x As String = ""
                        While s < Asc("0") Or s > Asc("9")
                            s = wfms.ReadByte
                            wfms.ReadByte()
                        End While
                        While s >= Asc("0") And s <= Asc("9")
                            x = x & Chr(s)
                            s = wfms.ReadByte
                            wfms.ReadByte()
                        End While
                        ReDim values(0 To 0)
                        values(0) = x
                    End If

                    Dim IgnoreQuotes As Boolean = False
                    Dim bracketCount2 As Object = 1
                    ' SectionCurve text is "Name ( a ) b c d", so counting starts at 2. The scan
                    ' passes its own ")" and ends at the enclosing TrackSection's ")".
                    If tok.tokenString = "SectionCurve" Then bracketCount2 = 2
                    temp = ""
                    g = wfms.Position
                    While wfms.Position <= wfms.Length - 1

                        s = wfms.ReadByte
                        wfms.ReadByte()

                        ' Brackets inside double quotes are ignored, so a quoted file name such as
                        ' "a(1).s" does not end the entry early.
                        If s = Asc(")") And IgnoreQuotes = False Then
                            bracketCount2 = bracketCount2 - 1
                            If bracketCount2 = 0 Then GoTo getLength
                        End If
                        If s = Asc("(") And IgnoreQuotes = False Then
                            bracketCount2 = bracketCount2 + 1
                        End If
                        ' Each double quote toggles quote mode, so quotes must come in pairs
                        ' within an entry.
                        If s = Asc(Chr(34)) Then
                            IgnoreQuotes = Not IgnoreQuotes
                        End If
                    End While
                    ' Running out of text before the brackets balance fails the parse.
                    Return "-999"
getLength:
                    ' l spans from g, just after "(", to just past the closing ")". entryPos marks
                    ' the end used when the value text is re-read.
                    entryPos = wfms.Position - 1
                    l = wfms.Position - g
                    Dim shortDescLen As Integer = 0
                    If S2 <> "" Then
                        shortDescLen = S2.Length
                    End If

                    If tok.isNest = True Then  ' is nest

                        ' The wrapper produces no record. Its description is kept in wfLtext, and
                        ' its body is parsed with Tr_Worldfile as parent.
                        If tok.tokenString = "Tr_Worldfile" Then
                            wfLtext = S2
                            If parse(wfms, g, l, tok) = "-999" Then
                                Return "-999"
                            End If
                        Else
                            Dim entryEnd As Int64

                            Dim entryStart As Int64

                            ' entryStart is the header position in wf. The length written next is
                            ' provisional and is rewritten at entryStart + 4 after the children
                            ' are parsed.
                            entryStart = wf.pointer

                            If tok.dataType = "" Then
                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(1 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                a = a + 8
                            End If

                            ' An "( uint" header has provisional length 5 + 2n and carries the
                            ' value already read into values(0).
                            If tok.dataType = "( uint" Then
                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(5 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If
                                wf.write(uint32ToBytes(values(0)), 4)
                                a = a + 8
                            End If
                            Dim childrenLength As Object

                            ' For example, a Static with no description holding one UiD child: the
                            ' child returns 13, the header adds 8, and the own length adds 1, so a
                            ' = 22 and the patched length is 1 + 13 = 14.
                            childrenLength = parse(wfms, g, l, tok)
                            If childrenLength = "-999" Then
                                Return "-999"
                            End If
                            a = a + childrenLength

                            entryEnd = wf.pointer
                            ' The cursor steps back to the length field, the provisional own
                            ' length is read, the sum is written over it, and then the cursor
                            ' returns to entryEnd so later records append after the children.
                            wf.pointer = entryStart + 4

                            bytes = wf.read(4)
                            Dim ownLength As Long

                            ownLength = cvLong(bytes)
                            a = a + ownLength

                            wf.pointer = entryStart + 4

                            wf.write(uint32ToBytes(ownLength + childrenLength), 4)
                            wf.pointer = entryEnd

                            nest = nest - 1

                        End If

                    End If

                    ' A value token's text between its brackets is re-read raw from g, cleaned up,
                    ' split on spaces and encoded according to its dataType.
                    If tok.isNest = False And Not (tok.dataType = "ignore") Then

                        temp = ""

                        Dim cb As Boolean = False
                        Dim pl As Int64

                        pl = wfms.Position
                        wfms.Position = g
                        Dim sc As Byte = 0
                        Dim q As Int32
                        IgnoreQuotes = False
                        ' This loop reads every byte rather than pairs. The zero high bytes, along
                        ' with CR, LF and TAB, fail the "> 13" test and are dropped.
                        For q = g To entryPos - 1 ' strip extravalue whitespace  
                            s = wfms.ReadByte
                            If Not (s = 32 And sc = 32 And IgnoreQuotes = False) Then
                                If Not ((s = 40 Or s = 41) And IgnoreQuotes = False) Then
                                    If s = 34 Then
                                        IgnoreQuotes = Not IgnoreQuotes
                                    End If
                                    ' Brackets outside quotes are removed and a space right after
                                    ' another space is skipped, so values end up separated by
                                    ' single spaces.
                                    If s > 13 Then
                                        temp = temp & Chr(s)
                                        sc = s
                                    End If
                                End If

                            End If

                        Next q
                        temp = Trim(temp)
                        wfms.Position = pl

                        ' Splitting on single spaces works because doubled spaces were collapsed
                        ' above.
                        values = splitString(temp)

                        Select Case tok.dataType

                            ' Too many values or an empty value only raises a warning; the record
                            ' is still written using values(0).
                            Case "uint"
                                If values.Length > 1 Then
                                    MsgBox("Too many parameter values for '" & tok.tokenString & "' [" & temp & "]")
                                End If
                                If temp = "" Then
                                    MsgBox("A parameter value must be provided for '" & tok.tokenString & "'")
                                End If
                                Dim i As Object
                                i = Val(values(0))
                                If i >= 4294967296 Or i < 0 Then
                                    MsgBox("Value '" & i & "' outside bounds of uint")
                                End If


                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(5 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(uint32ToBytes(i), 4)
                                ' a counts the 8-byte header plus the length field's value (1 + 2n
                                ' + 4), giving 13 + 2n.
                                a = a + 13 + shortDescLen + shortDescLen
                                cb = True


                            ' An empty value writes a record with no payload (length 1 + 2n),
                            ' which toVal prints as "( )".
                            Case "<uint>"
                                If Trim(temp) <> "" Then

                                    Dim i As Object
                                    i = Val(values(0))
                                    If i >= 4294967296 Or i < 0 Then
                                        MsgBox("Value '" & i & "' outside bounds of uint")
                                    End If

                                    wf.write(uint32ToBytes(tok.tokenId), 4)
                                    wf.write(uint32ToBytes(5 + shortDescLen + shortDescLen), 4)
                                    wf.writeByte(shortDescLen)
                                    If S2 <> "" Then
                                        wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                    End If

                                    wf.write(uint32ToBytes(i), 4)
                                    a = a + 13 + shortDescLen + shortDescLen
                                Else

                                    ' The ReDim of bytes has no effect on what is written here.
                                    ReDim bytes(0 To 0)

                                    wf.write(uint32ToBytes(tok.tokenId), 4)
                                    wf.write(uint32ToBytes(1 + shortDescLen + shortDescLen), 4)
                                    wf.writeByte(shortDescLen)
                                    If S2 <> "" Then
                                        wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                    End If

                                    a = a + 9 + shortDescLen + shortDescLen
                                End If
                                cb = True

                            ' sint values are encoded through sint32ToBytes, so negative numbers
                            ' are stored in two's complement.
                            Case "sint"
                                If values.Length > 1 Then
                                    MsgBox("Too many parameter values for '" & tok.tokenString & "' [" & temp & "]")
                                End If
                                If temp = "" Then
                                    MsgBox("A parameter value must be provided for '" & tok.tokenString & "'")
                                End If

                                ' Val parses up to the first character that is not numeric and
                                ' uses a dot as the decimal mark whatever the culture.
                                Dim i As Int64 = Val(values(0))
                                If i > Integer.MaxValue Or i < Integer.MinValue Then
                                    MsgBox("Value '" & i & "' outside bounds of sint")
                                End If


                                wf.write(sint32ToBytes(tok.tokenId), 4)
                                wf.write(sint32ToBytes(5 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(sint32ToBytes(i), 4)
                                a = a + 13 + shortDescLen + shortDescLen
                                cb = True

                            Case "<sint>"

                                If Trim(temp) <> "" Then

                                    Dim i As Int64 = Val(values(0))
                                    If i > Integer.MaxValue Or i < Integer.MinValue Then
                                        MsgBox("Value '" & i & "' outside bounds of sint")
                                    End If

                                    wf.write(sint32ToBytes(tok.tokenId), 4)
                                    wf.write(sint32ToBytes(5 + shortDescLen + shortDescLen), 4)
                                    wf.writeByte(shortDescLen)
                                    If S2 <> "" Then
                                        wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                    End If

                                    wf.write(sint32ToBytes(i), 4)
                                    a = a + 13 + shortDescLen + shortDescLen
                                Else

                                    wf.write(sint32ToBytes(tok.tokenId), 4)
                                    wf.write(sint32ToBytes(1 + shortDescLen + shortDescLen), 4)
                                    wf.writeByte(shortDescLen)
                                    If S2 <> "" Then
                                        wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                    End If

                                    a = a + 9 + shortDescLen + shortDescLen
                                End If
                                cb = True

                            Case "float"

                                Dim x As Single
                                ' The whole cleaned text goes to Val, so any values after the
                                ' first are ignored.
                                x = Val(temp)
                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(5 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)

                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(singleToBytes(x), 4)
                                a = a + 13 + shortDescLen + shortDescLen
                                cb = True

                            Case "dword"
                                ' Short hex text is left-padded with zeros to 8 digits; for
                                ' example, "180" becomes "00000180" before conversion.
                                Do While temp.Length < 8
                                    temp = "0" & temp
                                Loop

                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(5 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(dwordtobytes(temp), 4)
                                a = a + 13 + shortDescLen + shortDescLen
                                cb = True

                            Case "string"
                                ' Quotes are removed and doubled backslashes are collapsed
                                ' repeatedly, reversing the doubling done by toVal.
                                temp = Replace(temp, Chr(34), "", 1, , vbBinaryCompare)
                                Do While InStr(temp, "\\") > 0
                                    temp = Replace(temp, "\\", "\", 1, , vbBinaryCompare)
                                Loop

                                Dim ul As Int16
                                ul = temp.Length
                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(3 + ul + ul + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                ' A 2-byte little-endian character count precedes the characters,
                                ' each written as its code followed by a zero byte.
                                wf.write(uint16ToBytes(ul), 2)

                                Dim k As Object ' name string
                                For k = 1 To ul
                                    wf.writeByte(Asc(Mid(temp, k, 1)))
                                    wf.writeByte(0)
                                Next k


                                a = a + 11 + ul + ul + shortDescLen + shortDescLen
                                cb = True

                            ' Uses the first two space-separated parts as the two strings, then
                            ' strips quotes and collapses doubled backslashes in each.
                            Case "string:string"
                                Dim ul As Int16, ulm As Int16

                                Dim str1 As String
                                Dim str2 As String
                                str1 = values(0)
                                str2 = values(1)
                                str1 = Replace(str1, Chr(34), "", 1, , vbBinaryCompare)
                                Do While InStr(str1, "\\") > 0
                                    str1 = Replace(str1, "\\", "\", 1, , vbBinaryCompare)
                                Loop
                                str2 = Replace(str2, Chr(34), "", 1, , vbBinaryCompare)
                                Do While InStr(str2, "\\") > 0
                                    str2 = Replace(str2, "\\", "\", 1, , vbBinaryCompare)
                                Loop
                                ul = str1.Length
                                ulm = str2.Length

                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                ' Length = 1 + 2n + two 2-byte counts + 2 bytes per character of
                                ' each string.
                                wf.write(uint32ToBytes(5 + ul + ul + ulm + ulm + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(uint16ToBytes(ul), 2)
                                If ul > 0 Then


                                    Dim i1 As Object
                                    For i1 = 1 To ul
                                        wf.writeByte(Asc(Mid(str1, i1, 1)))
                                        wf.writeByte(0)
                                    Next i1
                                End If
                                wf.write(uint16ToBytes(ulm), 2)
                                If ulm > 0 Then
                                    Dim i1 As Object
                                    For i1 = 1 To ulm
                                        wf.writeByte(Asc(Mid(str2, i1, 1)))
                                        wf.writeByte(0)
                                    Next i1

                                End If


                                a = a + 13 + ul + ul + ulm + ulm + shortDescLen + shortDescLen
                                cb = True

                            ' Value count mismatches only warn. Missing values still cause errors
                            ' when indexed, and these are not caught within parse.
                            Case "uint:uint"
                                If values.Length <> 2 Then
                                    MsgBox("Invalid parameter count for " & tok.tokenString & " [" & temp & "]")
                                End If
                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(9 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(uint32ToBytes(CType(Val(values(0)), Int64)), 4)
                                wf.write(uint32ToBytes(CType(Val(values(1)), Int64)), 4)
                                a = a + 17 + shortDescLen + shortDescLen
                                cb = True

                            Case "dword:uint"
                                If values.Length <> 2 Then
                                    MsgBox("Invalid parameter count for " & tok.tokenString & " [" & temp & "]")
                                End If
                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(9 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(dwordtobytes(values(0)), 4)
                                wf.write(uint32ToBytes(CType(Val(values(1)), Int64)), 4)
                                a = a + 17 + shortDescLen + shortDescLen
                                cb = True

                            Case "uint:float"
                                If values.Length <> 2 Then
                                    MsgBox("Invalid parameter count for " & tok.tokenString & " [" & temp & "]")
                                End If
                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(9 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(uint32ToBytes(CType(Val(values(0)), Int64)), 4)
                                wf.write(singleToBytes(Val(values(1))), 4)
                                a = a + 17 + shortDescLen + shortDescLen
                                cb = True

                            Case "float:float"
                                If values.Length <> 2 Then
                                    MsgBox("Invalid parameter count for " & tok.tokenString & " [" & temp & "]")
                                End If
                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(9 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(singleToBytes(Val(values(0))), 4)
                                wf.write(singleToBytes(Val(values(1))), 4)
                                a = a + 17 + shortDescLen + shortDescLen
                                cb = True

                            Case "float:float:float"
                                If values.Length <> 3 Then
                                    MsgBox("Invalid parameter count for " & tok.tokenString & " [" & temp & "]")
                                End If
                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(13 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(singleToBytes(Val(values(0))), 4)
                                wf.write(singleToBytes(Val(values(1))), 4)
                                wf.write(singleToBytes(Val(values(2))), 4)
                                a = a + 21 + shortDescLen + shortDescLen
                                cb = True

                            Case "float:float:float:float"
                                If values.Length <> 4 Then
                                    MsgBox("Invalid parameter count for " & tok.tokenString & " [" & temp & "]")
                                End If
                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(17 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(singleToBytes(Val(values(0))), 4)
                                wf.write(singleToBytes(Val(values(1))), 4)
                                wf.write(singleToBytes(Val(values(2))), 4)
                                wf.write(singleToBytes(Val(values(3))), 4)
                                a = a + 25 + shortDescLen + shortDescLen
                                cb = True

                            Case "float:float:float:float:float:float:float:float:float"
                                If values.Length <> 9 Then
                                    MsgBox("Invalid parameter count for " & tok.tokenString & " [" & temp & "]")
                                End If
                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(37 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(singleToBytes(Val(values(0))), 4)
                                wf.write(singleToBytes(Val(values(1))), 4)
                                wf.write(singleToBytes(Val(values(2))), 4)
                                wf.write(singleToBytes(Val(values(3))), 4)
                                wf.write(singleToBytes(Val(values(4))), 4)
                                wf.write(singleToBytes(Val(values(5))), 4)
                                wf.write(singleToBytes(Val(values(6))), 4)
                                wf.write(singleToBytes(Val(values(7))), 4)
                                wf.write(singleToBytes(Val(values(8))), 4)
                                a = a + 45 + shortDescLen + shortDescLen
                                cb = True

                            ' The length field is 5 + 2n while 16 payload bytes follow. getBlock
                            ' reads the payload as 4 × (length - 2n - 1), and a counts the 25 + 2n
                            ' bytes actually written.
                            Case "(uint):uint:float:float"
                                If values.Length <> 4 Then
                                    MsgBox("Invalid parameter count for " & tok.tokenString & " [" & temp & "]")
                                End If

                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                ' With no description this gives 5, the same value
                                ' restoreDynamicTrack writes for each SectionCurve.
                                wf.write(uint32ToBytes(5 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(uint32ToBytes(CType(Val(values(0)), Int64)), 4)
                                wf.write(uint32ToBytes(CType(Val(values(1)), Int64)), 4)
                                wf.write(singleToBytes(Val(values(2))), 4)
                                wf.write(singleToBytes(Val(values(3))), 4)
                                a = a + 25 + shortDescLen + shortDescLen
                                cb = True

                            Case "sint:sint:float:float:float"
                                If values.Length <> 5 Then
                                    MsgBox("Invalid parameter count for " & tok.tokenString & " [" & temp & "]")
                                End If

                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                wf.write(uint32ToBytes(21 + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(sint32ToBytes(CInt(Val(values(0)))), 4)
                                wf.write(sint32ToBytes(CInt(Val(values(1)))), 4)

                                wf.write(singleToBytes(Val(values(2))), 4)
                                wf.write(singleToBytes(Val(values(3))), 4)
                                wf.write(singleToBytes(Val(values(4))), 4)
                                a = a + 29 + shortDescLen + shortDescLen
                                cb = True
                            ' Expects a count followed by count groups of four floats.
                            Case "uint{float:float:float:float}"
                                Dim cnt As Object
                                cnt = Val(values(0))

                                ' For example, a count of 2 needs 1 + 8 = 9 values; a mismatch
                                ' only warns.
                                If values.Length < 5 Or Not values.Length = 1 + (cnt * 4) Then
                                    MsgBox("Invalid parameter count for " & tok.tokenString & " [" & temp & "]")
                                End If

                                wf.write(uint32ToBytes(tok.tokenId), 4)
                                ' Length = 1 + 2n + 4-byte count + 16 bytes per group; a count of
                                ' 2 with no description gives 37.
                                wf.write(uint32ToBytes(5 + (cnt * (4 * 4)) + shortDescLen + shortDescLen), 4)
                                wf.writeByte(shortDescLen)
                                If S2 <> "" Then
                                    wf.write(stringToBytes(S2), shortDescLen + shortDescLen)
                                End If

                                wf.write(sint32ToBytes(CInt(Val(values(0)))), 4)
                                Dim i As Int32


                                For i = 1 To values.Length - 1
                                    wf.write(singleToBytes(Val(values(i))), 4)
                                Next

                                a = a + 13 + (cnt * (4 * 4)) + shortDescLen + shortDescLen
                                cb = True
                        End Select


                        ' An unmatched dataType writes no bytes for the entry but lets parsing
                        ' carry on.
                        If cb = False Then
                            MsgBox("No parser format [" & tok.dataType & "] for " & tok.tokenString)
                        End If

                    End If

                    temp = ""
                End If

            Else

                ' Outside a token, CR, LF and TAB are skipped and every other character adds to
                ' the name being read.
                If s <> 13 And s <> 10 And s <> 9 Then
                    temp = temp & Chr(s)

                End If

            End If

        End While

        ' a is the total byte count this call wrote into wf, which the caller adds to a nest's own
        ' length.
        Return a
    End Function
    ''' <summary>
    ''' Returns a String array. A single space is the only separator.
    ''' </summary>
    Private Function splitString(ByVal text As String) As Object
        Return Split(text, " ")
    End Function
    ''' <summary>
    ''' Pads the hex form to 8 digits and stores the digit pairs in reverse, giving little-endian
    ''' bytes; for example, &amp;H4004B becomes "0004004B", then 4B 00 04 00.
    ''' </summary>
    Shared Function uint32ToBytes(ByVal s As Long) As Object
        Dim i As Object, s2 As String, h As Byte, x() As Byte

        s2 = Hex(s)
        Do While s2.Length < 8
            s2 = "0" & s2
        Loop
        i = 0

        ReDim x(0 To 3)
        For i = 0 To 3
            h = CType(Val("&h" & Mid(s2, (1 + (i * 2)), 2)), Byte)

            x(3 - i) = h

        Next i
        Return x
    End Function

    ''' <summary>
    ''' Hex of a negative Int32 gives its 8-digit two's complement, so -2 becomes "FFFFFFFE" and
    ''' then FE FF FF FF. The GetBytes call only supplies the 4-element array that the loop
    ''' overwrites.
    ''' </summary>
    Shared Function sint32ToBytes(ByVal s As Int32) As Object
        Dim i As Object, s2 As String, h As Byte, x() As Byte

        s2 = Hex(s)
        Do While s2.Length < 8
            s2 = "0" & s2
        Loop

        i = 0
        ReDim x(0 To 3)
        ' Every element of this array is replaced by the loop below.
        x = BitConverter.GetBytes(s)

        For i = 0 To 3
            h = CType(Val("&h" & Mid(s2, (1 + (i * 2)), 2)), Byte)

            x(3 - i) = h
        Next i
        Return x
    End Function
    ''' <summary>
    ''' Builds a 3-element array and fills only the first two bytes, in little-endian order. Callers
    ''' write just 2 bytes; for example, 39 becomes "0027" and then 27 00.
    ''' </summary>
    Shared Function uint16ToBytes(ByVal s As Long) As Object
        Dim i As Object, s2 As String, h As Byte, x() As Byte

        s2 = Hex(s)

        Do While s2.Length < 4
            s2 = "0" & s2

        Loop

        i = 0
        ReDim x(0 To 2)
        For i = 0 To 1
            h = CType(Val("&h" & Mid(s2, (1 + (i * 2)), 2)), Byte)
            x(1 - i) = h

        Next i
        Return x
    End Function
    ''' <summary>
    ''' BitConverter returns the 4 bytes in the platform's byte order.
    ''' </summary>
    Shared Function singleToBytes(ByVal s As Single) As Object
        Return BitConverter.GetBytes(s)

    End Function

    ''' <summary>
    ''' Two bytes per character: the Asc code, then a zero. Empty text gives an empty array.
    ''' </summary>
    Shared Function stringToBytes(ByVal text As String) As Object
        Dim bytes(0 To (Len(text) * 2) - 1) As Byte

        Dim i As Byte
        For i = 0 To Len(text) - 1
            bytes((i * 2) + 1) = 0
            bytes(i * 2) = Asc(Mid(text, i + 1, 1))
        Next i
        Return bytes

    End Function

    ''' <summary>
    ''' Reads 4 bytes and prints them last byte first as 8 hex digits; for example, 0D 0C 0B 0A
    ''' gives "0A0B0C0D".
    ''' </summary>
    Shared Function dwordtostring(ByVal bytes() As Byte) As Object  ' bytes to unsigned long
        Dim i As Byte
        Dim t As String
        Dim s As String
        s = ""

        For i = 0 To 3
            t = Hex(bytes(i))
            If t.Length < 2 Then
                t = "0" & t
            End If
            s = t & s
        Next i

        Return s
    End Function

    ''' <summary>
    ''' Reverses dwordtostring. Text is left-padded to 8 hex digits and the last digit pair goes to
    ''' byte 0.
    ''' </summary>
    Shared Function dwordtobytes(ByVal text As String) As Object
        Dim bytes(0 To 3) As Byte

        Do While text.Length < 8
            text = "0" & text
        Loop
        Dim i As Byte
        For i = 0 To 3
            bytes(3 - i) = CType(Val("&h" & Mid(text, (1 + (i * 2)), 2)), Byte)

        Next i
        Return bytes

    End Function
    ''' <summary>
    ''' One byte per character, used for the ASCII headers of binary files.
    ''' </summary>
    Private Function asciiToBytes(ByVal text As String) As Object
        Dim bytes(0 To Len(text) - 1) As Byte
        Dim i As Byte
        For i = 0 To Len(text) - 1
            bytes(i) = Asc(Mid(text, i + 1, 1))
        Next i
        Return bytes

    End Function

    ''' <summary>
    ''' Linear search that returns the first world file on the given tile, or -1 if none is loaded.
    ''' </summary>
    Function getWfIdxByTile(ByVal Tx As Int32, ByVal Ty As Int32) As Object
        Dim i As Object
        For i = 0 To count - 1
            If worldFiles(i).tileX = Tx And worldFiles(i).tileY = Ty Then
                Return i
            End If
        Next i

        Return -1
    End Function
    ' check all files loaded have not changed

    Function scanAll() As Object
        ' Reloads, in the same slot, every world file whose write time on disc no longer matches
        ' the stored one. save updates the stored time, so files this class has just written are
        ' not reloaded.
        Dim n As Object = 0

        For n = 0 To count - 1

            Dim fn As Object, wfs As Object, fi As IO.FileInfo
            Dim dt2 As DateTime

            fn = worldFiles(n).filename
            wfs = worldFiles(n).shortfile
            fi = New IO.FileInfo(fn)

            dt2 = fi.LastWriteTime

            ' The times are compared by their default string forms, so differences finer than that
            ' text shows are not detected.
            If dt2.ToString <> worldFiles(n).modified.ToString Then
                worldFiles(n).clear()
                load(worldFiles(n).filename, wfs, dt2, n)
            End If
        Next

        Return 0
    End Function
    ''' <summary>
    ''' worldFiles is Nothing after clear. Reading Length then throws, which is caught and reported
    ''' as 0.
    ''' </summary>
    Public ReadOnly Property count() As Object
        Get

            Try
                Return worldFiles.Length
            Catch
                Return 0
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Clears the list, then loads every file matching w*.w in the world folder under wfPath,
    ''' advancing the progress bar once per file.
    ''' </summary>
    Sub loadAll(ByVal wfPath As String)
        Dim s As Object

        If initialised = False Then
            init()
        End If

        clear()

        ' A FileInfo for a path ending in "world\" has that world folder as its Directory.
        Dim tFi As New IO.FileInfo(wfPath + "world\")
        Dim di As IO.DirectoryInfo = tFi.Directory
        ' GetFiles pattern matching is not case-sensitive on Windows, and the files come in
        ' whatever order the directory listing gives.
        Dim files As IO.FileInfo() = di.GetFiles("w*.w")


        common.frm.progress.Minimum = 0
        common.frm.progress.Maximum = files.Length
        common.frm.progress.Value = 0
        common.frm.progress.Refresh()


        For Each fi As IO.FileInfo In files

            Dim s1 As Object = fi.ToString()
            Dim dt As DateTime

            dt = fi.LastWriteTime

            s = wfPath + "world\" & fi.ToString()
            frm.progress.Value += 1

            frm.progress.Refresh()

            ' s1 is the bare file name, which load needs for reading the tile numbers.
            load(s, s1, dt)

        Next

        frm.status.Text = ""
        frm.status.Refresh()
        frm.progress.Value = 0
        frm.progress.Refresh()

        frm.Refresh()
    End Sub
    ''' <summary>
    ''' Classifies a file from its first 18 bytes: UT or CT for two-byte-per-character text, UB or
    ''' CB otherwise. It returns "" when the file does not exist.
    ''' </summary>
    Function getFormat(ByVal wfile As String) As Object

        Dim stream As System.IO.Stream, s As Object, bits(0 To 18) As Byte

        If System.IO.File.Exists(wfile) = False Then
            Return ""
        End If

        stream = System.IO.File.Open(wfile, FileMode.Open, FileAccess.Read, FileShare.Read)
        stream.Read(bits, 0, 18)
        stream.Close()

        Dim s2 As String

        s = ""
        s2 = ""

        ' A first byte of &HFF marks the two-byte text form, whose characters sit at even offsets
        ' from 2; "SIMISA@F" there means CT.
        If bits(0) = &HFF Then
            s = Chr(bits(2)) & Chr(bits(4)) & Chr(bits(6)) & Chr(bits(8)) & Chr(bits(10)) & Chr(bits(12)) & Chr(bits(14)) & Chr(bits(16))
            s2 = "UT"
            If s = "SIMISA@F" Then
                s2 = "CT"
            End If

        Else
            ' Any file whose first byte is not &HFF counts as binary; "SIMISA@F" at the start
            ' means CB, and anything else is taken as UB.
            s = Chr(bits(0)) & Chr(bits(1)) & Chr(bits(2)) & Chr(bits(3)) & Chr(bits(4)) & Chr(bits(5)) & Chr(bits(6)) & Chr(bits(7))
            s2 = "UB"
            If s = "SIMISA@F" Then
                s2 = "CB"
            End If

        End If
        Return s2
    End Function

End Class
