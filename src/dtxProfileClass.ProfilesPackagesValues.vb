' Defines the profile package data model: a package holds profiles, each profile holds materials,
' parts and lods, and vertex lists are collected in their own structure. Each level writes itself
' as nested byte tokens through writeByteToken and appendBytes, and as a brace-delimited text
' form, with outer getBytes and getText calling the inner ones. A package's save wraps its bytes
' in one token, hashes and compresses them, and writes the result after rotating five numbered
' backups. The Integer, String, Byte, Single, Boolean and Long wrappers each keep a loaded value
' and an inherited fallback, with flags that record which one is set. Collections grow one element
' at a time with ReDim Preserve and report a count of 0 while unallocated.
Option Explicit On
Imports System.IO

Partial Public Class dtxProfileClass
    Partial Public Structure dtxPrfVertices
        ''' <summary>
        ''' Appends vert as the new last element and returns its index, which equals the previous
        ''' count: with three vertices stored it lands at index 3 and the array grows to four. The
        ''' index is held in an Int16, so CShort throws OverflowException once count passes 32767.
        ''' </summary>
        Public Function [add](ByVal vert As dtxPrfVertex, Optional ByVal inheritFlag As Boolean = False) As Int32
            Dim _idx As Int16 = CShort(count)
            ReDim Preserve vertex(_idx)
            vertex(_idx) = vert
            ' With inheritFlag the stored element is marked through setnew; getBytes and getText
            ' only write elements whose isnew is False.
            If inheritFlag Then
                vertex(_idx).setnew()
            End If
            Return _idx
        End Function
        ''' <summary>
        ''' Passes every vertex of verts through add in order, so the new indices continue after the
        ''' existing ones and the same inheritFlag applies to all of them.
        ''' </summary>
        Public Function addVertices(ByVal verts As dtxPrfVertices, Optional ByVal inheritFlag As Boolean = False)
            For v As Int32 = 0 To verts.count - 1
                add(verts.vertex(v), inheritFlag)
            Next
        End Function
        ''' <summary>
        ''' Erase sets the array to Nothing, so count reports 0 through its Catch and the next add
        ''' starts again at index 0.
        ''' </summary>
        Public Sub clear()
            Erase vertex
        End Sub
        Public ReadOnly Property count() As Int32
            Get
                ' vertex is Nothing before the first add and after clear, so reading Length throws
                ' and the Catch turns that into 0.
                Try
                    Return vertex.Length
                Catch
                    Return 0
                End Try
            End Get
        End Property
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim _tmp As Byte()
                Dim n As Int32 = 0
                ' Elements with isnew set are skipped, so a vertex added with inheritFlag never
                ' reaches the written token.
                For v As Int32 = 0 To count - 1
                    If Not vertex(v).isnew Then
                        appendBytes(_tmp, vertex(v).getBytes)
                        n += 1
                    End If
                Next
                ' n counts only the written vertices, so the count matches the token 43 entries.
                Return writeByteToken(DTXPRF_TOKEN_VERTICES, _tmp, n, "")
            End Get
        End Property
        Public ReadOnly Property getText() As String
            Get
                Dim n As Int32 = 0
                Dim _tmp As String
                For v As Int32 = 0 To count - 1
                    If Not vertex(v).isnew Then
                        _tmp &= vertex(v).getText
                        n += 1
                    End If
                Next
                ' When no vertex was written, _tmp is still Nothing, so this case returns ""
                ' explicitly to give callers a real string.
                If n = 0 Then
                    Return ""
                Else
                    Return _tmp
                End If
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Holds the package kind as a byte 0, 1 or 2, named user, private and public. Both setters
    ''' keep it in that range, and a default instance is user.
    ''' </summary>
    Public Structure dtxPrfType
        Private [type] As Byte
        Public Function setType(ByVal typeString As String) As Byte
            ' Matching ignores case, and any other text, including "", falls back to 0. For
            ' example, "Public" stores and returns 2, while "shared" stores 0.
            Select Case LCase(typeString)
                Case "user"
                    [type] = 0
                Case "private"
                    [type] = 1
                Case "public"
                    [type] = 2
                Case Else
                    [type] = 0
            End Select
            Return [type]
        End Function
        Public Overrides Function ToString() As String
            Select Case [type]
                Case 2
                    Return "public"
                Case 1
                    Return "private"
                Case 0
                    Return "user"
                ' The setters never store a value above 2, so this branch is not reached through
                ' them; it still gives any byte a name.
                Case Else
                    Return "user"
            End Select
        End Function
        Public Function setByte(ByVal typeByte As Byte) As Boolean
            ' Byte is unsigned, so only values above 2 are refused: setByte(3) returns False and
            ' keeps the stored kind.
            If typeByte >= 0 And typeByte <= 2 Then
                [type] = typeByte
                Return True
            End If
            Return False
        End Function
        Public Function getByte() As Byte
            Return [type]
        End Function
    End Structure

    ''' <summary>
    ''' Wraps an inherit reference written as package.profile, or as just a profile name when it has
    ''' no dot.
    ''' </summary>
    Public Structure dtxPrfProfileInherit
        Private inherit As String
        Public Property value() As String
            Get
                Return inherit
            End Get
            Set(ByVal newValue As String)
                inherit = newValue
            End Set
        End Property
        Public ReadOnly Property package() As String
            Get
                ' "base.road" gives package "base" and profile "road", while "road" gives package
                ' "" and profile "road". With more dots, as in "a.b.c", only the first two parts
                ' are used.
                If InStr(inherit, ".") > 0 Then
                    Return Split(inherit, ".")(0)
                End If
                Return ""
            End Get
        End Property
        Public ReadOnly Property profile() As String
            Get
                If InStr(inherit, ".") > 0 Then
                    Return Split(inherit, ".")(1)
                End If
                Return inherit
            End Get
        End Property
        ''' <summary>
        ''' Counts the dot-separated parts, so "base.road" yields 2. CByte throws only past 255
        ''' parts, and the Catch then returns 0 for an empty reference and 1 otherwise.
        ''' </summary>
        Public ReadOnly Property fields() As Byte
            Get
                Dim _parts As String() = Split(inherit, ".")
                Try
                    Return CByte(_parts.Length)
                Catch
                    If inherit = "" Then
                        Return 0
                    End If
                    Return 1
                End Try
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' hidden is not written by getBytes or by getText, so it lives only in memory.
    ''' </summary>
    Public Structure dtxPrfProfile
        Public id As String
        Public inherit As dtxPrfProfileInherit
        Public name As String
        Public materials As dtxPrfMaterials
        Public parts As dtxPrfParts
        Public lods As dtxPrfLods
        Public hidden As Boolean
        ''' <summary>
        ''' Each collection's merge receives the other profile's collection together with this
        ''' profile's own inherit string. id, name and hidden are left unchanged.
        ''' </summary>
        Public Sub merge(ByVal _profile As dtxPrfProfile)
            materials.merge(_profile.materials, inherit.value)
            parts.merge(_profile.parts, inherit.value)
            lods.merge(_profile.lods, inherit.value)
        End Sub
        ''' <summary>
        ''' A profile counts as complete only when all three of its collections report complete.
        ''' </summary>
        Public ReadOnly Property isComplete() As Boolean
            Get
                If Not materials.iscomplete Then
                    Return False
                End If
                If Not parts.iscomplete Then
                    Return False
                End If
                If Not lods.iscomplete Then
                    Return False
                End If
                Return True
            End Get
        End Property
        Public ReadOnly Property getBytes() As Byte()
            Get
                ' The stream holds id, name and inherit, then the materials, parts and lods
                ' blocks. The inherit token is written even when it is empty, unlike in the text
                ' form.
                Dim _tmp As Byte() = writeByteToken(DTXPRF_TOKEN_ID, wrapStringToBytes(id), -1, "")
                appendBytes(_tmp, writeByteToken(DTXPRF_TOKEN_NAME, wrapStringToBytes(name), -1, ""))
                appendBytes(_tmp, writeByteToken(DTXPRF_TOKEN_INHERIT, wrapStringToBytes(inherit.value), -1, ""))
                appendBytes(_tmp, materials.getBytes)
                appendBytes(_tmp, parts.getBytes)
                appendBytes(_tmp, lods.getBytes)
                Return _tmp
            End Get
        End Property
        Public ReadOnly Property getText() As Object
            Get
                ' Produces one tab-indented block. For id road, name "Road" and inherit base.road,
                ' the block has a "Profile road {" line, a name="Road"; line, an inherits
                ' base.road; line, the collection texts and a closing brace. The inherits line is
                ' left out when inherit is empty.
                Dim _tmp As String = vbTab & "Profile " & id & " {" & vbCrLf
                _tmp = _tmp & vbTab & vbTab & "name=""" & name & """" & ";" & vbCrLf
                If inherit.value <> "" Then
                    _tmp = _tmp & vbTab & vbTab & "inherits " & inherit.value & ";" & vbCrLf
                End If
                _tmp &= materials.getText
                _tmp &= parts.getText
                _tmp &= lods.getText
                _tmp &= vbTab & "}" & vbCrLf
                Return _tmp
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' add trims and lowercases ids, but getById, exists and getIndexById compare the argument
    ''' exactly as given. Callers must therefore pass normalized ids to find profiles that add
    ''' created.
    ''' </summary>
    Public Structure dtxPrfProfiles
        Public profile As dtxPrfProfile()
        Public Function clear() As Object
            Erase profile
        End Function
        ''' <summary>
        ''' A duplicate id, compared after normalizing, returns -1 and adds nothing. Otherwise the
        ''' new profile gets only its id, and the returned index equals the old count. For example,
        ''' " Road " is stored as "road", and a later add("ROAD") returns -1.
        ''' </summary>
        Public Function [add](ByVal id As String) As Int32
            id = Trim(LCase(id))
            Dim _cnt As Int32 = count
            For p As Int32 = 0 To _cnt - 1
                If profile(p).id = id Then
                    Return -1
                End If
            Next
            ReDim Preserve profile(_cnt)
            profile(_cnt).id = id
            Return _cnt
        End Function
        Public ReadOnly Property count() As Int32
            Get
                Try
                    Return profile.Length
                Catch
                    Return 0
                End Try
            End Get
        End Property
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim _tmp As Byte()
                ' Each profile is wrapped in its own profile token. The outer profiles token
                ' carries the total count, including when the count is 0 and _tmp is still
                ' Nothing.
                For p As Int32 = 0 To count - 1
                    appendBytes(_tmp, writeByteToken(DTXPRF_TOKEN_PROFILE, profile(p).getBytes, -1, ""))
                Next
                Return writeByteToken(DTXPRF_TOKEN_PROFILES, _tmp, count, "")
            End Get
        End Property
        Public ReadOnly Property getText() As String
            Get
                ' With no profiles the loop never runs, and the result is Nothing rather than "".
                Dim _tmp As String
                For p As Int32 = 0 To count - 1
                    _tmp &= profile(p).getText
                Next
                Return _tmp
            End Get
        End Property
        ''' <summary>
        ''' Returns the first match. If nothing matches, the function falls off its end and returns
        ''' a default dtxPrfProfile whose fields are all Nothing or False.
        ''' </summary>
        Public Function getById(ByVal profileId As String) As dtxPrfProfile
            For p As Int32 = 0 To count - 1
                If profile(p).id = profileId Then
                    Return profile(p)
                End If
            Next
        End Function
        Public Function exists(ByVal profileId As String) As Boolean
            For p As Int32 = 0 To count - 1
                If profile(p).id = profileId Then
                    Return True
                End If
            Next
            Return False
        End Function
        Public Function getIndexById(ByVal profileId As String) As Int32
            For p As Int32 = 0 To count - 1
                If profile(p).id = profileId Then
                    Return p
                End If
            Next
            Return -1
        End Function
        ''' <summary>
        ''' Checks every profile without stopping early, and an empty list counts as merged.
        ''' </summary>
        Public ReadOnly Property ismerged() As Boolean
            Get
                Dim _merged As Boolean = True
                For p As Int32 = 0 To count - 1
                    If Not profile(p).isComplete Then
                        _merged = False
                    End If
                Next
                Return _merged
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' modified gates save, so a caller changing a package must set it for save to write anything.
    ''' </summary>
    Public Structure dtxPrfPackage
        Public id As String
        Public filename As String
        Public name As String
        Public owner_name As String
        Public owner_email As String
        Public owner_key As Byte()
        Public access As Byte()
        Public access_key As Byte()
        Public support_url As String
        Public support_email As String
        Public gauge As Single
        Public [type] As dtxPrfType
        Public update_urls As dtxPrfRemoteLoc
        Public profiles As dtxPrfProfiles
        Public hidden As Boolean
        Public compiled As Boolean
        Public modified As Boolean
        ''' <summary>
        ''' Only the private kind, byte 1, is gated: it is unlocked when compareBytes finds access
        ''' and access_key equal. User and public packages are always unlocked, and any exception
        ''' during the check yields False.
        ''' </summary>
        Public ReadOnly Property unlocked() As Object
            Get
                Try
                    If [type].getByte() = 1 Then
                        Return compareBytes(access, access_key)
                    End If
                    Return True
                Catch
                    Return False
                End Try
            End Get
        End Property
        Public Function getBytes() As Byte()
            ' Header token 2 gathers tags 3 to 9 and, optionally, tag 65. Owner token 10 reuses
            ' tags 4 and 5 inside its own payload, so a tag number is read relative to the token
            ' that encloses it.
            Dim _head As Byte() = writeByteToken(3, wrapStringToBytes(id), -1, "")
            appendBytes(_head, writeByteToken(4, wrapStringToBytes(name), -1, ""))
            appendBytes(_head, writeByteToken(5, wrapStringToBytes(support_email), -1, ""))
            appendBytes(_head, writeByteToken(7, wrapStringToBytes(support_url), -1, ""))
            appendBytes(_head, writeByteToken(8, singleToBytes(gauge), -1, ""))
            Dim _owner, _out As Byte()
            Dim _typeByte(0) As Byte
            _typeByte(0) = [type].getByte()
            appendBytes(_head, writeByteToken(9, _typeByte, -1, ""))
            ' access is written only when its length equals DTXPRF_TOKEN_PARTS. When access is
            ' Nothing, reading Length throws and the empty Catch just skips the token.
            Try
                If access.Length = DTXPRF_TOKEN_PARTS Then
                    appendBytes(_head, writeByteToken(65, access, -1, ""))
                End If
            Catch
            End Try
            _owner = writeByteToken(4, wrapStringToBytes(owner_name), -1, "")
            appendBytes(_owner, writeByteToken(5, wrapStringToBytes(owner_email), -1, ""))
            ' The owner key token carries userData.regKey, not this structure's owner_key field.
            appendBytes(_owner, writeByteToken(6, userData.regKey, -1, ""))
            Dim _urls As Byte()
            ' With no update URLs, _urls stays Nothing and token 11 is written with a count of 0.
            For u As Int32 = 0 To update_urls.count - 1
                appendBytes(_urls, writeByteToken(7, wrapStringToBytes(update_urls.url(u)), -1, ""))
            Next
            ' The output holds the header, then the owner block, then the URL list, then the
            ' profiles block.
            appendBytes(_out, writeByteToken(2, _head, -1, ""))
            appendBytes(_out, writeByteToken(10, _owner, -1, ""))
            appendBytes(_out, writeByteToken(11, _urls, update_urls.count, ""))
            appendBytes(_out, profiles.getBytes)
            Return _out
        End Function
        Public Function getText() As String
            ' The text form leaves out the owner key, access data and update URLs, so it does not
            ' carry everything the binary form does. Its numbers are written in en-GB, with "." as
            ' the decimal point that the text reader's Val takes.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
            ' The culture set above stays in force on this thread after the method returns. Each
            ' field line is written only when its field is non-empty, and the type line always
            ' appears because dtxPrfType.ToString never returns "".
            Dim _tmp As String = "package " & id & " {" & vbCrLf
            If name <> "" Then
                _tmp = _tmp & vbTab & "name=""" & name & """" & ";" & vbCrLf
            End If
            If [type].ToString() <> "" Then
                _tmp = _tmp & vbTab & "type=""" & [type].ToString() & """" & ";" & vbCrLf
            End If
            If owner_name <> "" Then
                _tmp = _tmp & vbTab & "owner_name=""" & owner_name & """" & ";" & vbCrLf
            End If
            If owner_email <> "" Then
                _tmp = _tmp & vbTab & "owner_email=""" & owner_email & """" & ";" & vbCrLf
            End If
            If support_email <> "" Then
                _tmp = _tmp & vbTab & "support_email=""" & support_email & """" & ";" & vbCrLf
            End If
            If support_url <> "" Then
                _tmp = _tmp & vbTab & "support_url=""" & support_url & """" & ";" & vbCrLf
            End If
            ' A gauge of 0 is left out, so 0 and an unset gauge look the same in the text form.
            If gauge <> 0 Then
                _tmp = _tmp & vbTab & "gauge=" & CStr(gauge) & ";" & vbCrLf
            End If
            _tmp &= profiles.getText
            _tmp &= "}" & vbCrLf
            Return _tmp
        End Function
        ''' <summary>
        ''' An unmodified package returns True without touching the disk.
        ''' </summary>
        Public Function save() As Boolean
            If Not modified Then
                Return True
            End If
            On Error GoTo saveError
            ' Backups rotate from the oldest end: .004 goes to .005 before .003 goes to .004, and
            ' so on down to the main file going to .001. Each generation is copied before it is
            ' overwritten, and the previous .005 is replaced.
            If File.Exists(dtxPath & "profiles\" & filename & ".004") Then
                File.Copy(dtxPath & "profiles\" & filename & ".004", dtxPath & "profiles\" & filename & ".005", True)
            End If
            If File.Exists(dtxPath & "profiles\" & filename & ".003") Then
                File.Copy(dtxPath & "profiles\" & filename & ".003", dtxPath & "profiles\" & filename & ".004", True)
            End If
            If File.Exists(dtxPath & "profiles\" & filename & ".002") Then
                File.Copy(dtxPath & "profiles\" & filename & ".002", dtxPath & "profiles\" & filename & ".003", True)
            End If
            If File.Exists(dtxPath & "profiles\" & filename & ".001") Then
                File.Copy(dtxPath & "profiles\" & filename & ".001", dtxPath & "profiles\" & filename & ".002", True)
            End If
            If File.Exists(dtxPath & "profiles\" & filename) Then
                File.Copy(dtxPath & "profiles\" & filename, dtxPath & "profiles\" & filename & ".001", True)
            End If
            Dim _stream As Stream
            Dim _hash As Byte()
            ' The whole package is wrapped in one package token, and the hash is taken over this
            ' uncompressed form before compression.
            Dim _data As Byte() = writeByteToken(DTXPRF_TOKEN_PACKAGE, getBytes(), -1, "")
            _hash = MD5hash(_data)
            Dim _size As Long = _data.Length
            ' ZlibCompress returns the packed length, and only the first _packed bytes of _data
            ' are kept and written as the payload.
            Dim _packed As Long = ZlibCompress(_data)
            ReDim Preserve _data(_packed - 1)
            ' FileMode.Create truncates the existing file, whose old contents the rotation above
            ' has already copied to .001.
            _stream = File.Open(dtxPath & "profiles\" & filename, FileMode.Create, FileAccess.Write)
            ' The file holds bytes 255 and 254, the six ASCII letters DTX_PP, the unpacked size
            ' and the packed size as four bytes each, the compressed payload, then
            ' DTXPRF_TOKEN_PARTS bytes of the hash. For example, a 1000-byte token stream packed
            ' to 400 bytes gives a file of 16 + 400 + DTXPRF_TOKEN_PARTS bytes.
            _stream.WriteByte(255)
            _stream.WriteByte(254)
            _stream.Write(asciiToBytes("DTX_PP"), 0, 6)
            _stream.Write(uint32ToBytes(_size), 0, 4)
            _stream.Write(uint32ToBytes(_packed), 0, 4)
            _stream.Write(_data, 0, _data.Length)
            _stream.Write(_hash, 0, DTXPRF_TOKEN_PARTS)
            _stream.Close()
            ' modified is cleared only after the stream has closed, so a failure above leaves it
            ' set and a later save tries again.
            modified = False
            On Error GoTo 0
            Return True
' Any error after On Error lands here, including errors in the backup copies. The stream is closed
' if it was opened, a message box is shown, False is returned and modified is left set.
saveError:
            If _stream IsNot Nothing Then _stream.Close()
            MsgBox("Error Saving profile " & filename)
            Return False
        End Function
        ''' <summary>
        ''' Delegates to the profile list, so a package with no profiles counts as merged.
        ''' </summary>
        Public ReadOnly Property ismerged() As Boolean
            Get
                Dim _merged As Boolean = True
                If Not profiles.ismerged Then
                    _merged = False
                End If
                Return _merged
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Keeps a value loaded for this profile and a separate inherited value, each with its own
    ''' flag, and value prefers the loaded one. With inherited 5 and loaded 7 it reads 7, and with
    ''' only inherited 5 it reads 5.
    ''' </summary>
    Public Structure dtxPrfInteger
        Private loadValue As Int32
        Private loaded As Boolean
        Private inheritedValue As Int32
        Private inherited As Boolean
        Public Property value() As Int32
            Get
                If Not loaded Then
                    Return inheritedValue
                End If
                Return loadValue
            End Get
            Set(ByVal newValue As Int32)
                loadValue = newValue
                loaded = True
            End Set
        End Property
        ''' <summary>
        ''' Unlike the String, Byte, Single, Boolean and Long wrappers, this setter stores the
        ''' inherited value even after a value has been loaded.
        ''' </summary>
        Public Property inheritValue() As Int32
            Get
                Return inheritedValue
            End Get
            Set(ByVal newValue As Int32)
                inheritedValue = newValue
                inherited = True
            End Set
        End Property
        Public ReadOnly Property loadedValue() As Int32
            Get
                Return loadValue
            End Get
        End Property
        Public ReadOnly Property isLoaded() As Boolean
            Get
                Return loaded
            End Get
        End Property
        ''' <summary>
        ''' True only when neither flag is set, so a loaded 0 is not empty.
        ''' </summary>
        Public ReadOnly Property isEmpty() As Boolean
            Get
                Return Not loaded And Not inherited
            End Get
        End Property
        ''' <summary>
        ''' A loaded value hides the inherited one, so this is False once value has been set, even
        ''' if inheritValue was set too.
        ''' </summary>
        Public ReadOnly Property isInherited() As Boolean
            Get
                If loaded Then
                    Return False
                End If
                Return inherited
            End Get
        End Property
        Public Sub clearInherit()
            inheritValue = 0
            inherited = False
        End Sub
        ''' <summary>
        ''' The setters raise loaded and inherited, so both flags are cleared last. Afterwards all
        ''' four fields are back to 0 and False.
        ''' </summary>
        Public Sub clear()
            value = 0
            inheritValue = 0
            loaded = False
            inherited = False
        End Sub
    End Structure

    ''' <summary>
    ''' Uses the same loaded and inherited scheme as dtxPrfInteger, except that inheritValue is
    ''' ignored once a value has been loaded.
    ''' </summary>
    Public Structure dtxPrfString
        Private loadValue As String
        Private loaded As Boolean
        Private inheritedValue As String
        Private inherited As Boolean
        Public Property value() As String
            Get
                If Not loaded Then
                    Return inheritedValue
                End If
                Return loadValue
            End Get
            Set(ByVal newValue As String)
                loadValue = newValue
                loaded = True
            End Set
        End Property
        Public ReadOnly Property loadedValue() As String
            Get
                Return loadValue
            End Get
        End Property
        Public Property inheritValue() As String
            Get
                Return inheritedValue
            End Get
            Set(ByVal newValue As String)
                ' After value has been set, assignments to inheritValue are dropped and inherited
                ' keeps its earlier state.
                If Not loaded Then
                    inheritedValue = newValue
                    inherited = True
                End If
            End Set
        End Property
        Public ReadOnly Property isLoaded() As Boolean
            Get
                Return loaded = True
            End Get
        End Property
        Public ReadOnly Property isEmpty() As Boolean
            Get
                Return Not loaded And Not inherited
            End Get
        End Property
        Public ReadOnly Property isInherited() As Boolean
            Get
                If loaded Then
                    Return False
                End If
                Return inherited
            End Get
        End Property
        Public Sub clearInherit()
            inheritValue = Nothing
            inherited = False
        End Sub
        Public Sub clear()
            value = Nothing
            inheritValue = Nothing
            loaded = False
            inherited = False
        End Sub
    End Structure

    ''' <summary>
    ''' The Byte form of the same scheme, in which inheritValue is ignored once a value has been
    ''' loaded.
    ''' </summary>
    Public Structure dtxPrfByte
        Private loadValue As Byte
        Private loaded As Boolean
        Private inheritedValue As Byte
        Private inherited As Boolean
        Public Property value() As Byte
            Get
                If Not loaded Then
                    Return inheritedValue
                End If
                Return loadValue
            End Get
            Set(ByVal newValue As Byte)
                loadValue = newValue
                loaded = True
            End Set
        End Property
        Public ReadOnly Property loadedValue() As Byte
            Get
                Return loadValue
            End Get
        End Property
        Public Property inheritValue() As Byte
            Get
                Return inheritedValue
            End Get
            Set(ByVal newValue As Byte)
                If Not loaded Then
                    inheritedValue = newValue
                    inherited = True
                End If
            End Set
        End Property
        Public ReadOnly Property isLoaded() As Boolean
            Get
                Return loaded
            End Get
        End Property
        Public ReadOnly Property isEmpty() As Boolean
            Get
                Return Not loaded And Not inherited
            End Get
        End Property
        Public ReadOnly Property isInherited() As Boolean
            Get
                If loaded Then
                    Return False
                End If
                Return inherited
            End Get
        End Property
        Public Sub clearInherit()
            inheritValue = 0
            inherited = False
        End Sub
        ''' <summary>
        ''' Assigning value raises loaded, so the two flags are cleared after the assignments.
        ''' </summary>
        Public Sub clear()
            value = 0
            inheritValue = 0
            loaded = False
            inherited = False
        End Sub
    End Structure

    Public Structure dtxPrfSingle
        Private loadValue As Single
        Private loaded As Boolean
        Private inheritedValue As Single
        Private inherited As Boolean
        Public Property value() As Single
            Get
                If Not loaded Then
                    Return inheritedValue
                End If
                Return loadValue
            End Get
            Set(ByVal newValue As Single)
                loadValue = newValue
                loaded = True
            End Set
        End Property
        ''' <summary>
        ''' Always converts the loaded field, so it gives the bytes of 0 when only an inherited
        ''' value exists.
        ''' </summary>
        Public ReadOnly Property getLoadedBytes() As Byte()
            Get
                Return singleToBytes(loadValue)
            End Get
        End Property
        Public ReadOnly Property loadedValue() As Single
            Get
                Return loadValue
            End Get
        End Property
        Public Property inheritValue() As Single
            Get
                Return inheritedValue
            End Get
            Set(ByVal newValue As Single)
                If Not loaded Then
                    inheritedValue = newValue
                    inherited = True
                End If
            End Set
        End Property
        Public ReadOnly Property isLoaded() As Boolean
            Get
                Return loaded
            End Get
        End Property
        Public ReadOnly Property isEmpty() As Boolean
            Get
                Return Not loaded And Not inherited
            End Get
        End Property
        Public ReadOnly Property isInherited() As Boolean
            Get
                If loaded Then
                    Return False
                End If
                Return inherited
            End Get
        End Property
        Public Sub clearInherit()
            inheritValue = 0
            inherited = False
        End Sub
        Public Sub clear()
            value = 0
            inheritValue = 0
            loaded = False
            inherited = False
        End Sub
    End Structure

    ''' <summary>
    ''' Boolean form: a loaded False still counts as loaded, so value reads False even when True was
    ''' inherited.
    ''' </summary>
    Public Structure dtxPrfBoolean
        Private loadValue As Boolean
        Private loaded As Boolean
        Private inheritedValue As Boolean
        Private inherited As Boolean
        Public Property value() As Boolean
            Get
                If Not loaded Then
                    Return inheritedValue
                End If
                Return loadValue
            End Get
            Set(ByVal newValue As Boolean)
                loadValue = newValue
                loaded = True
            End Set
        End Property
        Public ReadOnly Property loadedValue() As Boolean
            Get
                Return loadValue
            End Get
        End Property
        Public Property inheritValue() As Boolean
            Get
                Return inheritedValue
            End Get
            Set(ByVal newValue As Boolean)
                If Not loaded Then
                    inheritedValue = newValue
                    inherited = True
                End If
            End Set
        End Property
        Public ReadOnly Property isLoaded() As Boolean
            Get
                Return loaded
            End Get
        End Property
        Public ReadOnly Property isEmpty() As Boolean
            Get
                Return Not loaded And Not inherited
            End Get
        End Property
        Public ReadOnly Property isInherited() As Boolean
            Get
                If loaded Then
                    Return False
                End If
                Return inherited
            End Get
        End Property
        Public Sub clearInherit()
            inheritValue = False
            inherited = False
        End Sub
        Public Sub clear()
            value = False
            inheritValue = False
            loaded = False
            inherited = False
        End Sub
    End Structure

    ''' <summary>
    ''' The Long form of the same scheme, in which inheritValue is ignored once a value has been
    ''' loaded.
    ''' </summary>
    Public Structure dtxPrfLong
        Private loadValue As Long
        Private loaded As Boolean
        Private inheritedValue As Long
        Private inherited As Boolean
        Public Property value() As Long
            Get
                If Not loaded Then
                    Return inheritedValue
                End If
                Return loadValue
            End Get
            Set(ByVal newValue As Long)
                loadValue = newValue
                loaded = True
            End Set
        End Property
        Public ReadOnly Property loadedValue() As Long
            Get
                Return loadValue
            End Get
        End Property
        Public Property inheritValue() As Long
            Get
                Return inheritedValue
            End Get
            Set(ByVal newValue As Long)
                If Not loaded Then
                    inheritedValue = newValue
                    inherited = True
                End If
            End Set
        End Property
        Public ReadOnly Property isLoaded() As Boolean
            Get
                Return loaded
            End Get
        End Property
        Public ReadOnly Property isEmpty() As Boolean
            Get
                Return Not loaded And Not inherited
            End Get
        End Property
        Public ReadOnly Property isInherited() As Boolean
            Get
                If loaded Then
                    Return False
                End If
                Return inherited
            End Get
        End Property
        Public Sub clearInherit()
            inheritValue = 0
            inherited = False
        End Sub
        Public Sub clear()
            value = 0
            inheritValue = 0
            loaded = False
            inherited = False
        End Sub
    End Structure

    Partial Public Structure dtxPrfPackages
        ''' <summary>
        ''' Index of the package most recently added, which add updates and getCurrent reads.
        ''' </summary>
        Private current As Int32
        Public Sub clear()
            Erase package
        End Sub
        ''' <summary>
        ''' As in dtxPrfProfiles.add, the tag is trimmed and lowercased, and a duplicate returns -1
        ''' without changing current. A new package starts unmodified, with only filename, id and
        ''' compiled set.
        ''' </summary>
        Public Function [add](ByVal file As String, ByVal tag As String, Optional ByVal isCompiled As Boolean = False) As Int32
            tag = Trim(LCase(tag))
            Dim _cnt As Int32 = count
            For p As Int32 = 0 To _cnt - 1
                If package(p).id = tag Then
                    Return -1
                End If
            Next
            ReDim Preserve package(_cnt)
            package(_cnt).filename = file
            package(_cnt).id = tag
            package(_cnt).compiled = isCompiled
            package(_cnt).modified = False
            current = _cnt
            Return _cnt
        End Function
        Public ReadOnly Property currentIdx() As Int32
            Get
                Return current
            End Get
        End Property
        ''' <summary>
        ''' When current is -1, the getter falls off its end and returns a default dtxPrfPackage.
        ''' </summary>
        Public ReadOnly Property getCurrent() As dtxPrfPackage
            Get
                If current <> -1 Then
                    Return package(current)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Shifts later packages down one slot and shrinks the array by one. With three packages,
        ''' delete(0) moves entries 1 and 2 to slots 0 and 1 and resizes to two. Deleting the only
        ''' package leaves a zero-length array, so count reads 0.
        ''' </summary>
        Public Sub delete(ByVal idx As Int32)
            Dim _sz As Int32 = count
            For p As Int32 = idx To _sz - 2
                package(p) = package(p + 1)
            Next
            ReDim Preserve package(_sz - 2)
        End Sub
        ''' <summary>
        ''' The id is compared exactly as given, so it must be lowercase and trimmed to match a tag
        ''' stored by add. An unknown id changes nothing.
        ''' </summary>
        Public Sub deleteById(ByVal [id] As String)
            Dim _idx As Int32 = getIndexById(id)
            If _idx = -1 Then Exit Sub
            Dim _sz As Int32 = count
            For p As Int32 = _idx To _sz - 2
                package(p) = package(p + 1)
            Next
            ReDim Preserve package(_sz - 2)
        End Sub
        Public ReadOnly Property count() As Int32
            Get
                Try
                    Return package.Length
                Catch
                    Return 0
                End Try
            End Get
        End Property
        Public Function getBytes(ByVal pack As Int32) As Byte()
            Return package(pack).getBytes()
        End Function
        ''' <summary>
        ''' Searches the packages in order and returns the name of the first profile with this id,
        ''' or Nothing when there is no match.
        ''' </summary>
        Public Function getName(ByVal profileId As String) As String
            For f As Int32 = 0 To count - 1
                Dim _sz As Int32 = package(f).profiles.count - 1
                For rst As Int32 = 0 To _sz
                    If package(f).profiles.profile(rst).id = profileId Then
                        Return package(f).profiles.profile(rst).name
                    End If
                Next
            Next
        End Function
        ''' <summary>
        ''' Stops at the first profile with this id in any package and returns its getByName result,
        ''' even if a later package has the same id. When no profile is found it returns a default
        ''' dtxPrfMaterial.
        ''' </summary>
        Public Function getMaterial(ByVal profileId As String, ByVal material As String) As dtxPrfMaterial
            For f As Int32 = 0 To count - 1
                For rst As Int32 = 0 To package(f).profiles.count - 1
                    If package(f).profiles.profile(rst).id = profileId Then
                        Return package(f).profiles.profile(rst).materials.getByName(material)
                    End If
                Next
            Next
        End Function
        Public Function getIndexById(ByVal id As String) As Int32
            For p As Int32 = 0 To count - 1
                If package(p).id = id Then
                    Return p
                End If
            Next
            Return -1
        End Function
        ''' <summary>
        ''' Compares the display name exactly, including case, and returns the first match or -1.
        ''' </summary>
        Public Function getIndexByName(ByVal name As String) As Int32
            For p As Int32 = 0 To count - 1
                If package(p).name = name Then
                    Return p
                End If
            Next
            Return -1
        End Function
        Public Function exists(ByVal [id] As String) As Boolean
            For p As Int32 = 0 To count - 1
                If package(p).id = id Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Structure
End Class
