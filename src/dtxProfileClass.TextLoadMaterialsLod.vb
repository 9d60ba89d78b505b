' Reads text profile packages, writes a package back out as a compressed binary file, and resolves
' inheritance between loaded profiles; it also holds the material and LOD structures that carry
' inherited values. loadTextPackage scans the file for top-level brace blocks and passes each one,
' with the text before it, to parseBlock, showing a message box for each block that fails. setup
' reloads every set and then calls inherit, which runs common.inheritMerge over every profile in
' repeated passes until the packages report themselves merged. Materials and LODs keep the values
' they were loaded with apart from the values merge copies in as inheritValue, and getText and
' getBytes write only the loaded ones. Materials that exist only through inheritance are flagged
' with setNew, skipped when saving and removed by clearInherit.
Imports DynaTrax.common
Imports DynaTrax.compression
Imports DynaTrax.tokens
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports System.Windows


Partial Public Class dtxProfileClass

    ''' <summary>
    ''' Returns 0 when every block parses, otherwise the error code of the last block that failed.
    ''' fname is the path that is read, and file is the name used in error titles and passed on to
    ''' parseBlock.
    ''' </summary>
    Public Function loadTextPackage(ByVal fname As String, ByVal file As String) As Byte

        'Load package file
        Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-GB")
        Cursor.Current = Cursors.WaitCursor
        Dim dataRead As Byte()
        Dim dataByte As Byte
        Dim inQuotes As Boolean
        ' The whole file is read into memory and copied into a MemoryStream, so the scan below can
        ' move backwards and forwards freely and parseBlock can work on the same stream.
        Dim datapaths As FileStream = System.IO.File.OpenRead(fname)
        Dim s As New MemoryStream
        Dim startPosition As Long
        Dim endPosition As Long
        Dim profileStart As Boolean

        Dim packageStartPosition As Long
        Dim result As Byte = 0
        dataRead = (New Byte(datapaths.Length - 1) {})
        datapaths.Read(dataRead, 0, datapaths.Length)
        s.Write(dataRead, 0, datapaths.Length)

        datapaths.Close()

        startPosition = 0
        packageStartPosition = 0
        profileStart = False
        inQuotes = False
        s.Position = 0

        Do While s.Position < s.Length

            ' Each byte is tested in order: first the '#' marker, then the end of a header line,
            ' then a block opening. The quote toggle runs last so that a '"' byte still flips
            ' inQuotes for the next byte.
            dataByte = s.ReadByte()

            If dataByte = &H23 Then '# starts a comment
                profileStart = True
            End If

            If profileStart Then
                ' Once that marker has been seen, the next carriage return or ";" (outside
                ' quotes) marks where block text starts, and startPosition points just past it.
                If (dataByte = &HD Or dataByte = &H3B) And Not inQuotes Then

                    profileStart = False
                    startPosition = s.Position
                End If
            End If


            ' A '{' outside quotes starts a top-level block. The inner loop keeps a depth counter
            ' to find its matching '}'. For "Lod a { Objects { } }" the depth goes 1, 2, 1, 0, and
            ' the scan stops just after the final brace.
            If dataByte = &H7B And Not inQuotes Then 'opening bracket {. Check if it is a block
                Dim startIndex As Integer = 1
                inQuotes = False

                ' When the data ends before the depth returns to zero, the loop stops at the end
                ' of the stream and the block passed on runs to the end of the file.
                Do While startIndex > 0 And s.Position < s.Length 'search to end of block.
                    dataByte = s.ReadByte()

                    If dataByte = &H22 Then
                        'quotes
                        inQuotes = Not inQuotes
                    End If

                    If dataByte = &H7B And Not inQuotes Then
                        'open bracket - must be something inside block. search further.
                        startIndex += 1
                    End If

                    If dataByte = &H7D And Not inQuotes Then
                        'close bracket - either we find end of block and reduce start count, or we find another end bracket.
                        startIndex -= 1
                    End If
                Loop

                endPosition = s.Position


                ' The end of the block is saved because parseBlock is given the stream s and its
                ' range. Scanning resumes from this saved value rather than from wherever the
                ' stream is left.
                Dim currentPosition As Long = endPosition

                ' The range passed starts at startPosition and not at the '{', so the header text
                ' in front of the brace (the block type and id) goes to parseBlock as well.
                Dim tb As Byte = parseBlock(file, "", "", s, startPosition, endPosition)
                ' A failing block is reported, and scanning goes on with the next block. The
                ' function returns the code of the last failing block, or 0.
                If tb <> 0 Then
                    result = tb
                    ' The message starts with the numeric code, and a description is added only
                    ' for the codes listed below. Unlisted codes show only the number.
                    Dim errmsg As String = tb.ToString

                    If tb = dtxPrfLoadErr_packageFileErr Then errmsg &= " - Unable to load package file"
                    If tb = dtxPrfLoadErr_unexpectedEOF Then errmsg &= " - Unexpected End Of File"
                    If tb = dtxPrfLoadErr_formatError Then errmsg &= " - Format Error"
                    If tb = dtxPrfLoadErr_unknownBlock Then errmsg &= " - Unknown Block"
                    If tb = dtxPrfLoadErr_invalidId Then errmsg &= " - Invalid ID"
                    If tb = dtxPrfLoadErr_unknownParameter Then errmsg &= " - Unknown parameter"
                    If tb = dtxPrfLoadErr_invalidBlockParent Then errmsg &= " - Invalid Block Parent"
                    If tb = dtxPrfLoadErr_idMismatch Then errmsg &= " - package ID does not match filename"
                    If tb = dtxPrfLoadErr_idExists Then errmsg &= " - ID already exists ( " & currenttag & " )"
                    If tb = dtxPrfLoadErr_idMissing Then errmsg &= " - ID missing"
                    If tb = dtxPrfLoadErr_idInvalid Then errmsg &= " - ID invalid ( " & currenttag & " )"
                    If tb = dtxPrfLoadErr_lodObjectInconsistent Then errmsg &= " - Object is not linked to same parent in first LOD"
                    If tb = dtxPrfLoadErr_LodDistanceExists Then errmsg &= " - A LOD already exists at this distance"
                    If tb = dtxPrfLoadErr_LodDistanceInvalid Then errmsg &= " - The LOD distance must be between 1 and 2000 metres"

                    ' Context lines are added only when non-empty, so the box shows only the
                    ' profile, parameter, block and parent details that are set when the error is
                    ' reported.
                    Dim errdesc As String = "Error: " & errmsg & ControlChars.NewLine & ControlChars.NewLine

                    If currentProfileId <> "" Then errdesc &= "Profile Id: " & currentProfileId & ControlChars.NewLine
                    If currentParameter <> "" Then errdesc &= "Parameter: " & currentParameter & ControlChars.NewLine
                    If currentblock <> "" Then errdesc &= "Block: " & currentblock & ControlChars.NewLine
                    If currenttag <> "" Then errdesc &= "Block Id: " & currenttag & ControlChars.NewLine
                    If currentblockParent <> "" Then errdesc &= "Block Parent: " & currentblockParent & ControlChars.NewLine
                    If currentblockParentTag <> "" Then errdesc &= "Block Parent Id:" & currentblockParentTag & ControlChars.NewLine
                    MsgBox("Error: " & errdesc, MsgBoxStyle.Exclamation, "Error loading package '" & file & "'")

                End If

                ' After the block, the next header starts where this block ended. dataByte is set
                ' to a carriage return so the quote test below cannot toggle inQuotes on the last
                ' byte read by the inner loop. The quote and marker state is reset for the next
                ' block.
                startPosition = currentPosition
                s.Position = currentPosition
                dataByte = &HD
                inQuotes = False
                profileStart = False

            End If

            If dataByte = &H22 Then
                'quotes
                inQuotes = Not inQuotes
            End If

        Loop
        s.Close()
        Cursor.Current = Cursors.Default

        Return result

    End Function
    ''' <summary>
    ''' Only the binary branch writes anything. A name ending in ".profile" is lower-cased and
    ''' rewritten to ".dpp" by replacing the last seven characters; for example "set.profile" (11
    ''' characters) keeps "set." and becomes "set.dpp".
    ''' </summary>
    Public Function saveProfile(ByVal setNum As Integer, ByVal fname As String, ByVal filename As String, ByVal binary As Boolean) As Boolean
        fname = LCase(fname)
        If fname.EndsWith(".profile") Then
            fname = Mid(fname, 1, Len(fname) - 7) & "dpp"
            filename = Mid(filename, 1, Len(filename) - 7) & "dpp"
        End If

        If binary Then

            ' File.OpenWrite does not truncate an existing file, so an older and longer file is
            ' deleted first. Otherwise its tail would remain after the new data.
            If File.Exists(fname) Then File.Delete(fname)


            Dim datapaths As FileStream = File.OpenWrite(fname)
            Dim s As New MemoryStream
            Dim bArray() As Byte
            Dim fLength As Long

            s.Position = 0
            ' The package's bytes are passed through a MemoryStream and copied back into bArray.
            ' The stream length is recorded as the uncompressed size.
            Dim pBytes As Byte() = packages.package(setNum).getBytes()
            s.Write(pBytes, 0, pBytes.Length)
            s.Flush()
            s.Position = 0

            ' Layout: a ProfileFile token and the uncompressed length, a Version token and the
            ' value 1, a CMPData token and the compressed length, the compressed bytes, and
            ' finally an EOF token. Each token and each integer takes 4 bytes.
            datapaths.Write(dtxPrfTokens.getBinaryToken("ProfileFile"), 0, 4)
            datapaths.Write(common.integerToBytes(s.Length), 0, 4)

            bArray = (New Byte(s.Length - 1) {})
            s.Read(bArray, 0, s.Length)
            s.Flush()
            s.Close()
            ' The length written under CMPData is read from bArray after this call, so it is the
            ' length of whatever array bArray holds once compression is done.
            common.ZlibCompress(bArray)


            fLength = bArray.Length
            datapaths.Write(dtxPrfTokens.getBinaryToken("Version"), 0, 4)
            datapaths.Write(common.integerToBytes(1), 0, 4)

            datapaths.Write(dtxPrfTokens.getBinaryToken("CMPData"), 0, 4)
            datapaths.Write(common.integerToBytes(bArray.Length), 0, 4)

            datapaths.Write(bArray, 0, bArray.Length)

            datapaths.Write(dtxPrfTokens.getBinaryToken("EOF"), 0, 4)

            datapaths.Flush()
            datapaths.Close()

        End If

    End Function
    ''' <summary>
    ''' Builds a length-prefixed string: 4 bytes from integerToBytes holding the character count,
    ''' followed by the bytes from stringToBytes. The result is returned as an untyped Object.
    ''' </summary>
    Function byteWrapString(ByVal str As String)
        Dim byteLength() As Byte = common.integerToBytes(str.Length)
        common.appendBytes(byteLength, common.stringToBytes(str))
        Return byteLength
    End Function

    ''' <summary>
    ''' Order matters: tokens are initialised before any set is loaded, the index and package lists
    ''' are emptied so a repeat call does not duplicate entries, and inherit runs only after every
    ''' set has been loaded, so parents from any package can be found.
    ''' </summary>
    Public Sub setup()

        dtxPrfTokens.init()


        profileIndex.clear()
        packages.clear()
        loadSets()

        inherit()

    End Sub
    Public Sub inherit()
        Dim counta As Integer
        Dim maxPasses As Integer = 10

        ' Each pass resolves one more level of a chain, since a profile can inherit from one that
        ' is not merged yet. The cap of 10 passes stops circular or unresolvable references from
        ' looping forever. The first pass always runs: a profile that inherits counts as complete
        ' until its first merge names the profile it inherits from.
        Do
            Dim countb As Integer
            Dim countc As Integer
            For countb = 0 To common.dtxProf.packages.count - 1

                For countc = 0 To common.dtxProf.packages.package(countb).profiles.count - 1
                    common.inheritMerge(countb, countc)
                Next
            Next
            counta += 1
        Loop While Not common.dtxProf.packages.ismerged And counta < maxPasses
        ' The pass limit was reached. Each profile's materials, parts and lods are checked again,
        ' and a separate message box appears for each section that is still incomplete, so a
        ' profile can produce up to three boxes.
        If counta >= maxPasses Then
            Dim seti As Integer
            Dim profi As Integer
            For profi = 0 To common.dtxProf.packages.count - 1
                For seti = 0 To common.dtxProf.packages.package(profi).profiles.count - 1
                    If Not common.dtxProf.packages.package(profi).profiles.profile(seti).materials.iscomplete Then MsgBox("Unmerged materials for " & common.dtxProf.packages.package(profi).profiles.profile(seti).id)
                    If Not common.dtxProf.packages.package(profi).profiles.profile(seti).parts.iscomplete Then MsgBox("Unmerged parts for " & common.dtxProf.packages.package(profi).profiles.profile(seti).id)
                    If Not common.dtxProf.packages.package(profi).profiles.profile(seti).lods.iscomplete Then MsgBox("Unmerged lods for " & common.dtxProf.packages.package(profi).profiles.profile(seti).id)
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' One material entry. Fields of the dtxPrf* types hold both the value loaded from the file and
    ''' any value inherited through merge. lightMatCfg and lightModelCfg are plain fields that merge
    ''' does not touch. complete records that a merge has happened, and added marks a material
    ''' created only by inheritance.
    ''' </summary>
    Public Structure dtxPrfMaterial
        Public drop As dtxPrfBoolean
        Public inherit As dtxPrfString
        Public name As String
        Public image As dtxPrfString

        Public shader As dtxPrfString

        Public filter As dtxPrfString
        Public lightMatIdx As dtxPrfInteger
        Public zbm As dtxPrfByte
        Public bias As dtxPrfSingle
        Public atm As dtxPrfByte
        Friend lightMatCfg As mstsShapeClass.tsShape.tsLightMats.tsLightMat

        Friend lightModelCfg As mstsShapeClass.tsShape.tsLightModelCfgs.tsLightModelCfg
        Private complete As Boolean
        Private added As Boolean

        Public ReadOnly Property isNew() As Boolean
            Get
                Return Me.added
            End Get
        End Property

        Public Sub setNew()
            Me.added = True
        End Sub
        ''' <summary>
        ''' A material is incomplete if it has no name, or if it names a parent and has not yet been
        ''' merged. One with no inherit value is complete as soon as it has a name.
        ''' </summary>
        Public ReadOnly Property isComplete() As Boolean
            Get
                If (Me.inherit.value <> "" And Not (Me.complete)) Or (Me.name = "") Then
                    Return False
                Else
                    Return True
                End If


            End Get
        End Property
        ''' <summary>
        ''' The inherit value can be "material", "profile.material" or "package.profile.material".
        ''' The package part is taken only from the three-part form; for "p.q.m" this returns "p",
        ''' and for shorter forms it returns currentPackage.
        ''' </summary>
        Public Function getInheritPackage(ByVal currentPackage As Integer)
            If InStr(Me.inherit.value, ".") = 0 Then
                Return currentPackage
            End If

            Dim t As Object()
            t = Split(Me.inherit.value, ".")
            If t.Length = 2 Then
                Return currentPackage
            ElseIf t.Length = 3 Then
                Return t(0)
            End If
        End Function
        ''' <summary>
        ''' The profile part is the first field of a two-part value and the second field of a
        ''' three-part value. Without a dot, currentProfile is returned.
        ''' </summary>
        Public Function getInheritProfile(ByVal currentProfile As Integer)
            If InStr(Me.inherit.value, ".") = 0 Then
                Return currentProfile
            End If

            Dim t As Object()
            t = Split(Me.inherit.value, ".")
            If t.Length = 2 Then
                Return t(0)
            ElseIf t.Length = 3 Then
                Return t(1)
            End If
        End Function

        ''' <summary>
        ''' The material part is always the last field: "m" gives "m", "q.m" gives "m", and "p.q.m"
        ''' gives "m".
        ''' </summary>
        Public Function getInheritMaterial()
            If InStr(Me.inherit.value, ".") = 0 Then
                Return Me.inherit.value
            End If

            Dim t As Object()
            t = Split(Me.inherit.value, ".")
            If t.Length = 2 Then
                Return t(1)
            ElseIf t.Length = 3 Then
                Return t(2)
            End If
        End Function


        Public Sub clear()
            Me.inherit.clear()
            Me.name = ""
            Me.image.clear()
            Me.shader.clear()
            Me.filter.clear()
            Me.lightMatIdx.clear()
            Me.zbm.clear()
            Me.bias.clear()
            Me.atm.clear()
            Me.drop.clear()
            Me.added = False
            Me.complete = False
        End Sub
        ''' <summary>
        ''' Unlike clear, this keeps the name and the loaded values and resets only what merge
        ''' added, so a later inherit pass can merge again from scratch. The name and lightMatCfg
        ''' are not reset.
        ''' </summary>
        Public Sub clearInherit()

            Me.inherit.clearInherit()
            Me.image.clearInherit()
            Me.shader.clearInherit()
            Me.filter.clearInherit()

            Me.lightMatIdx.clearInherit()
            Me.zbm.clearInherit()
            Me.bias.clearInherit()
            Me.atm.clearInherit()
            Me.drop.clearInherit()
            Me.complete = False
            Me.added = False

        End Sub

        Public ReadOnly Property getText()

            Get
                Dim zbuffermode As String
                Dim fbmode As String
                ' Writes the loaded values only, never inherited ones. Output is indented three
                ' tabs for the block and four tabs for each parameter, to match the surrounding
                ' Materials block.
                Dim str As String = vbTab & vbTab & vbTab & "Material " & name & " {" & ControlChars.NewLine
                If inherit.loadedValue <> "" Then
                    str &= vbTab & vbTab & vbTab & vbTab & "inherits " & inherit.loadedValue & ";" & ControlChars.NewLine
                End If
                If drop.loadedValue Then
                    str &= vbTab & vbTab & vbTab & vbTab & "drop;" & ControlChars.NewLine
                End If
                If image.isLoaded Then
                    str &= vbTab & vbTab & vbTab & vbTab & "image=" & Chr(34) & image.loadedValue & Chr(34) & ";" & ControlChars.NewLine
                End If
                If shader.isLoaded Then
                    str &= vbTab & vbTab & vbTab & vbTab & "shader=" & Chr(34) & shader.loadedValue & Chr(34) & ";" & ControlChars.NewLine
                End If
                If filter.isLoaded Then
                    str &= vbTab & vbTab & vbTab & vbTab & "filter=" & Chr(34) & filter.loadedValue & Chr(34) & ";" & ControlChars.NewLine
                End If
                If lightMatIdx.isLoaded Then
                    ' lightMatIdx holds a negative, one-based reference into common.lightMats: a
                    ' stored -1 selects entry 0 and -3 selects entry 2.
                    str &= vbTab & vbTab & vbTab & vbTab & "lighting=" & Chr(34) & common.lightMats.lightMat(-lightMatIdx.loadedValue - 1).name & Chr(34) & ";" & ControlChars.NewLine
                End If

                ' The z-buffer mode code is turned into its keyword (0 None, 1 Normal, 2 Write, 3
                ' Test) before the isLoaded check, but the line is written only when the mode was
                ' loaded.
                Select Case zbm.loadedValue
                    Case 0
                        zbuffermode = "None"
                    Case 1
                        zbuffermode = "Normal"
                    Case 2
                        zbuffermode = "Write"
                    Case 3
                        zbuffermode = "Test"
                End Select
                If zbm.isLoaded Then
                    str &= vbTab & vbTab & vbTab & vbTab & "zbuffermode=" & Chr(34) & zbuffermode & Chr(34) & ";" & ControlChars.NewLine
                End If

                Select Case atm.loadedValue
                    Case 0
                        fbmode = "None"
                    Case 1
                        fbmode = "Trans"
                End Select
                If atm.isLoaded Then
                    str &= vbTab & vbTab & vbTab & vbTab & "alphatestmode=" & Chr(34) & fbmode & Chr(34) & ";" & ControlChars.NewLine
                End If

                If bias.isLoaded Then
                    str &= vbTab & vbTab & vbTab & vbTab & "bias=" & Chr(34) & bias.loadedValue & Chr(34) & ";" & ControlChars.NewLine
                End If
                str &= vbTab & vbTab & vbTab & "}" & ControlChars.NewLine
                Return str

            End Get
        End Property
        ''' <summary>
        ''' The name is always written first; every other field becomes its own token record only
        ''' when it was loaded. lightMatCfg is included here but has no line in getText.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim bArr() As Byte
                common.appendBytes(bArr, common.writeByteToken(DTXPRF_TOKEN_NAME, common.wrapStringToBytes(Me.name), -1, ""))
                If inherit.isLoaded Then
                    common.appendBytes(bArr, common.writeByteToken(DTXPRF_TOKEN_INHERIT, common.wrapStringToBytes(Me.inherit.loadedValue), -1, ""))
                End If
                If drop.isLoaded Then
                    common.appendBytes(bArr, common.writeByteToken(DTXPRF_TOKEN_DROP, common.booleanToByte(drop.loadedValue), -1, ""))
                End If
                If shader.isLoaded Then
                    common.appendBytes(bArr, common.writeByteToken(DTXPRF_TOKEN_SHADER, common.wrapStringToBytes(Me.shader.loadedValue), -1, ""))
                End If

                If filter.isLoaded Then
                    common.appendBytes(bArr, common.writeByteToken(DTXPRF_TOKEN_FILTER, common.wrapStringToBytes(Me.filter.loadedValue), -1, ""))
                End If

                If image.isLoaded Then
                    common.appendBytes(bArr, common.writeByteToken(DTXPRF_TOKEN_IMAGE, common.wrapStringToBytes(Me.image.loadedValue), -1, ""))
                End If
                If lightMatIdx.isLoaded Then
                    common.appendBytes(bArr, common.writeByteToken(DTXPRF_TOKEN_LIGHTMATIDX, common.sint32ToBytes(Me.lightMatIdx.loadedValue), -1, ""))
                End If
                If zbm.isLoaded Then
                    common.appendBytes(bArr, common.writeByteToken(DTXPRF_TOKEN_ZBUFFERMODE, common.uint32ToBytes(Me.zbm.loadedValue), -1, ""))
                End If
                If atm.isLoaded Then
                    common.appendBytes(bArr, common.writeByteToken(DTXPRF_TOKEN_ALPHATESTMODE, common.uint32ToBytes(Me.atm.loadedValue), -1, ""))
                End If
                If bias.isLoaded Then
                    common.appendBytes(bArr, common.writeByteToken(DTXPRF_TOKEN_MIPMAPLODBIAS, common.singleToBytes(Me.bias.loadedValue), -1, ""))
                End If
                If lightMatCfg.isLoaded Then common.appendBytes(bArr, common.writeByteToken(DTXPRF_TOKEN_LIGHTMATCFG, Me.lightMatCfg.getBytes, -1, ""))

                Return bArr
            End Get
        End Property
        ''' <summary>
        ''' Guards run in order: nothing happens if this material is already complete, if the parent
        ''' is not yet complete (a later pass retries), or if _inherit is not this material's own
        ''' inherit value. complete is set before the drop test, so a dropped material counts as
        ''' resolved without copying anything.
        ''' </summary>
        Public Sub merge(ByVal material As dtxPrfMaterial, ByVal _inherit As String)

            If Me.isComplete Then Exit Sub
            If Not material.isComplete Then Exit Sub
            If Me.inherit.value <> _inherit Then Exit Sub
            Me.complete = True
            If Me.drop.value Then Exit Sub


            ' Parent values go into inheritValue, which leaves the loaded values untouched, so
            ' getText and getBytes still save only what the file set.
            Me.image.inheritValue = material.image.value

            Me.shader.inheritValue = material.shader.value

            Me.filter.inheritValue = material.filter.value

            Me.lightMatIdx.inheritValue = material.lightMatIdx.value
            Me.atm.inheritValue = material.atm.value
            Me.zbm.inheritValue = material.zbm.value
            Me.bias.inheritValue = material.bias.value

        End Sub

    End Structure
    ''' <summary>
    ''' The Materials block of a profile. The inherit and protect flags belong to the block, and
    ''' complete records whether the last merge left every material resolved.
    ''' </summary>
    Public Structure dtxPrfMaterials
        Public material() As dtxPrfMaterial
        Public inherit As dtxPrfString
        Public protect As dtxPrfBoolean

        Private complete As Boolean
        ''' <summary>
        ''' If the name is already present, nothing is added and the current count is returned.
        ''' Otherwise the new cleared material's index is returned, which equals the old count.
        ''' </summary>
        Public Function add(ByVal name As String) As Integer
            Dim i As Integer
            Dim c As Integer
            c = Me.count
            For i = 0 To c - 1
                If Me.material(i).name = name Then
                    Return c
                End If
            Next

            ReDim Preserve Me.material(c)
            Me.material(c).clear()
            Me.material(c).name = name
            Return c
        End Function
        ''' <summary>
        ''' Only materials not flagged by setNew are written, and i counts them. That count goes
        ''' into the MATERIALS token along with the block's inherit and protect records.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim i As Integer
                Dim count As Integer = 0
                Dim bArray() As Byte
                If inherit.isLoaded Then common.appendBytes(bArray, common.writeByteToken(DTXPRF_TOKEN_INHERIT, common.wrapStringToBytes(Me.inherit.loadedValue), -1, ""))
                If Me.protect.isLoaded Then common.appendBytes(bArray, common.writeByteToken(DTXPRF_TOKEN_PROTECT, common.booleanToByte(Me.protect.loadedValue), -1, ""))

                i = 0
                For count = 0 To Me.count - 1
                    If Not material(count).isNew Then
                        common.appendBytes(bArray, common.writeByteToken(DTXPRF_TOKEN_MATERIAL, Me.material(count).getBytes, -1, ""))
                        i += 1
                    End If
                Next
                Return common.writeByteToken(DTXPRF_TOKEN_MATERIALS, bArray, i, "")
            End Get
        End Property

        ''' <summary>
        ''' Materials added only by inheritance are skipped. If none remain, an empty string is
        ''' returned, so no empty Materials block is written. Block-level inherit and protect are
        ''' not written as text.
        ''' </summary>
        Public ReadOnly Property getText() As String
            Get
                Dim mCount As Integer = 0
                Dim str As String
                str &= vbTab & vbTab & "Materials {" & ControlChars.NewLine
                Dim i As Integer
                For i = 0 To Me.count - 1
                    If Not material(i).isNew Then
                        str &= material(i).getText
                        mCount += 1
                    End If
                Next
                If mCount = 0 Then ' material more than just the title row + closing braces
                    Return ""
                End If
                str &= vbTab & vbTab & "}" & ControlChars.NewLine

                Return str
            End Get
        End Property

        Public Sub clear()
            Erase Me.material
            Me.inherit.clear()
            Me.protect.clear()

        End Sub
        ''' <summary>
        ''' The loop bound is fixed at the start, so the i &lt; count test skips indexes that
        ''' deletions have pushed past the end. After a delete, i is stepped back so the element
        ''' that moved into slot i is checked too. For example, with [A (new), B, C], A is deleted,
        ''' then B and C are cleared, and index 2 is skipped.
        ''' </summary>
        Public Sub clearInherit()
            Dim i As Integer
            For i = 0 To Me.count - 1
                If i < count Then
                    ' Removes materials that exist only because of inheritance; clearInherit
                    ' resets isNew, so it is read first.
                    If Me.material(i).isNew Then
                        delete(i)
                        i -= 1
                    Else
                        Me.material(i).clearInherit()
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the index of the first material with this exact name, or -1 when there is none
        ''' or the list is empty.
        ''' </summary>
        Public Function getIdByName(ByVal name As String) As Integer
            Dim c As Short
            c = Me.count()
            Dim i As Short
            If c = 0 Then
                getIdByName = -1
                Return getIdByName

            End If
            For i = 0 To c - 1
                If Me.material(i).name = name Then
                    getIdByName = i
                    Return getIdByName
                End If
            Next
            getIdByName = -1
            Return getIdByName

        End Function
        ''' <summary>
        ''' Material is a structure, so a missing name gives a default instance with an empty name
        ''' and default fields, not a null reference.
        ''' </summary>
        Public Function getByName(ByVal name As String) As dtxPrfMaterial
            Dim i As Integer
            For i = 0 To Me.count - 1
                If Me.material(i).name = name Then
                    Return Me.material(i)
                End If
            Next

            Return Nothing
        End Function

        Public Function exists(ByVal name As String) As Boolean
            Dim i As Integer
            For i = 0 To Me.count - 1
                If Me.material(i).name = name Then
                    Return True
                End If
            Next
            Return False

        End Function
        ''' <summary>
        ''' material is Nothing before the first add and after clear. Reading Length then throws,
        ''' and the Catch turns that into 0, so every loop over count is safe to run on an empty
        ''' block.
        ''' </summary>
        Public ReadOnly Property count() As Integer
            Get
                Try
                    Return material.Length
                Catch
                    Return 0
                End Try

            End Get
        End Property

        ''' <summary>
        ''' The block is complete only if it has been merged whenever it names a parent, and every
        ''' material in it is complete.
        ''' </summary>
        Public ReadOnly Property iscomplete() As Boolean
            Get
                If (Me.inherit.value <> "" And Not (Me.complete)) Then
                    Return False
                Else
                    Dim i As Integer
                    For i = 0 To Me.count - 1
                        If Not Me.material(i).isComplete Then
                            Return False
                        End If
                    Next
                    Return True
                End If


            End Get
        End Property

        ''' <summary>
        ''' A block with no inherit of its own takes _inherit as its inherited value. Merging stops
        ''' if there is nothing to inherit, or if the block's own inherit names a different parent.
        ''' </summary>
        Public Sub merge(ByVal materials As dtxPrfMaterials, ByVal _inherit As String)

            If Me.inherit.loadedValue = "" Then Me.inherit.inheritValue = _inherit
            If _inherit = "" Or Me.inherit.value = "" Then Exit Sub
            If Me.inherit.loadedValue <> "" Then
                If Me.inherit.loadedValue <> _inherit Then Exit Sub
            End If
            Dim iscomplete As Boolean = True
            Dim i As Integer
            Dim count As Integer
            For i = 0 To materials.count - 1

                Dim ismatched As Boolean = False
                Dim k As String
                ' Each parent material's reference is the parent path plus its name; for _inherit
                ' "prof" and material "brick" this gives "prof.brick". That is the value each
                ' child material's merge compares against.
                k = _inherit & "." & materials.material(i).name

                For count = 0 To Me.count - 1
                    If Me.material(count).name = materials.material(i).name Then
                        ' A child with an inherit value of its own keeps it. Setting count to
                        ' Me.count ends the inner search after the first name match.
                        If Me.material(count).inherit.loadedValue = "" Then Me.material(count).inherit.inheritValue = k
                        Me.material(count).merge(materials.material(i), k)
                        If Not Me.material(count).isComplete Then iscomplete = False
                        count = Me.count
                        ismatched = True
                    End If

                Next
                ' A parent material with no local match is appended as a new, inherited-only
                ' material, so it is skipped on save and can be removed again by clearInherit.
                If Not ismatched Then
                    Dim c As Integer = Me.count
                    ReDim Preserve Me.material(c)
                    Me.material(c).clear()
                    Me.material(c).setNew()
                    Me.material(c).inherit.inheritValue = k
                    Me.material(c).name = materials.material(i).name
                    Me.material(c).merge(materials.material(i), k)
                    If Not Me.material(c).isComplete Then iscomplete = False

                End If
            Next
            ' The block is marked complete only when every material matched or added in this pass
            ' is complete. Otherwise a later pass runs the merge again.
            Me.complete = iscomplete
        End Sub

        ''' <summary>
        ''' Later entries shift down one place and the array is shrunk by one. Deleting the only
        ''' entry leaves a zero-length array, so count returns 0.
        ''' </summary>
        Public Sub delete(ByVal matNum As Integer)
            Dim i As Integer
            For i = matNum To Me.count - 2
                Me.material(i) = Me.material(i + 1)
            Next
            ReDim Preserve Me.material(Me.count - 2)
        End Sub
    End Structure
    Public Structure dtxPrfRemoteLoc
        Public url() As String

        Public Function add(ByVal uUrl As String)
            Dim c As Byte = Me.count
            ReDim Preserve Me.url(c)
            Me.url(c) = uUrl
            Return Nothing
        End Function

        ''' <summary>
        ''' count is returned as a Byte, so it covers lists of up to 255 entries.
        ''' </summary>
        Public ReadOnly Property count() As Byte
            Get
                Try
                    Return url.Length
                Catch
                    Return 0
                End Try

            End Get
        End Property

    End Structure


    ''' <summary>
    ''' One level-of-detail entry with its distance, quality and object list. It follows the same
    ''' loaded-versus-inherited and complete/added scheme as a material.
    ''' </summary>
    Public Structure dtxPrfLod
        Public name As String
        Public inherit As dtxPrfString


        Public drop As dtxPrfBoolean

        Public distance As dtxPrfSingle
        Public quality As dtxPrfByte

        Public objects As dtxPrfObjects

        Private complete As Boolean
        Private added As Boolean
        Public Sub setNew()
            Me.added = True
        End Sub
        Public ReadOnly Property isNew()
            Get
                Return Me.added
            End Get
        End Property
        ''' <summary>
        ''' Uses the same guard order as material merge. If the LOD itself is not dropped, the
        ''' parent's drop, distance and quality are taken as inherited values, and the parent's
        ''' objects are merged using the same _inherit.
        ''' </summary>
        Public Sub merge(ByVal lod As dtxPrfLod, ByVal _inherit As String)

            If Me.isComplete Then Exit Sub
            If Not lod.isComplete Then Exit Sub
            If Me.inherit.value <> _inherit Then Exit Sub
            Me.complete = True
            If Me.drop.value Then Exit Sub


            Me.drop.inheritValue = lod.drop.value
            Me.distance.inheritValue = lod.distance.value

            Me.quality.inheritValue = lod.quality.value

            Me.objects.merge(lod.objects, _inherit)
        End Sub

        ''' <summary>
        ''' Besides its own merge state, a LOD is complete only when its object list reports itself
        ''' complete.
        ''' </summary>
        Public ReadOnly Property isComplete() As Boolean
            Get
                If (Me.inherit.value <> "" And Not (Me.complete)) Then
                    Return False
                End If
                If Not Me.objects.iscomplete Then Return False

                Return True
            End Get
        End Property
        ''' <summary>
        ''' The object bytes are appended as they come from objects.getBytes, without a wrapping
        ''' token. Quality is written as a single raw byte.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim bArray() As Byte
                common.appendBytes(bArray, common.writeByteToken(DTXPRF_TOKEN_NAME, common.wrapStringToBytes(Me.name), -1, ""))
                If inherit.isLoaded Then
                    common.appendBytes(bArray, common.writeByteToken(DTXPRF_TOKEN_INHERIT, common.wrapStringToBytes(Me.inherit.loadedValue), -1, ""))
                End If


                If drop.isLoaded Then
                    common.appendBytes(bArray, common.writeByteToken(DTXPRF_TOKEN_DROP, common.booleanToByte(drop.loadedValue), -1, ""))
                End If


                If distance.isLoaded Then
                    common.appendBytes(bArray, common.writeByteToken(DTXPRF_TOKEN_DISTANCE, common.singleToBytes(Me.distance.loadedValue), -1, ""))
                End If
                If quality.isLoaded Then
                    Dim bArr2() As Byte = {Me.quality.loadedValue}
                    common.appendBytes(bArray, common.writeByteToken(DTXPRF_TOKEN_QUALITY, bArr2, -1, ""))
                End If

                common.appendBytes(bArray, objects.getBytes)

                Return bArray
            End Get
        End Property

        Public ReadOnly Property getText()
            Get
                Dim str As String
                str = vbTab & vbTab & vbTab & "Lod " & name & " {" & ControlChars.NewLine
                If inherit.loadedValue <> "" Then
                    str &= vbTab & vbTab & vbTab & vbTab & "inherits " & inherit.loadedValue & ";" & ControlChars.NewLine
                End If
                If drop.loadedValue Then
                    str &= vbTab & vbTab & vbTab & vbTab & "drop;" & ControlChars.NewLine
                End If
                If distance.isLoaded Then
                    str &= vbTab & vbTab & vbTab & vbTab & "distance=" & Me.distance.loadedValue & ";" & ControlChars.NewLine
                End If
                If quality.isLoaded Then
                    ' Quality is written as a percentage, e.g. a loaded value of 80 becomes
                    ' "quality=80%;".
                    str &= vbTab & vbTab & vbTab & vbTab & "quality=" & Me.quality.loadedValue & "%;" & ControlChars.NewLine
                End If
                str &= objects.getText(0, False, False, -1)
                str &= vbTab & vbTab & vbTab & "}" & ControlChars.NewLine
                Return str
            End Get
        End Property

    End Structure
    Partial Public Structure dtxPrfLods
        Public lod() As dtxPrfLod
        Public inherit As dtxPrfString
        Public protect As dtxPrfBoolean

        Private complete As Boolean
        ''' <summary>
        ''' Unlike the materials add, a duplicate name returns -1. A new LOD is not cleared; only
        ''' its name is set.
        ''' </summary>
        Public Function add(ByVal name As String) As Integer
            Dim i As Integer
            Dim c As Integer
            c = Me.count
            For i = 0 To c - 1
                If Me.lod(i).name = name Then
                    Return -1
                End If
            Next

            ReDim Preserve Me.lod(c)
            Me.lod(c).name = name
            add = c
            Return add
        End Function
        ''' <summary>
        ''' dtxPrfLod is a structure, so an unknown name gives a default instance rather than a null
        ''' reference.
        ''' </summary>
        Public Function getByName(ByVal name As String) As dtxPrfLod
            Dim i As Integer
            Dim cnt As Integer = count
            For i = 0 To cnt - 1
                If Me.lod(i).name = name Then
                    Return Me.lod(i)
                End If
            Next

            Return Nothing
        End Function
        ''' <summary>
        ''' lod is Nothing until the first add, and the Catch turns the failed Length read into 0.
        ''' </summary>
        Public ReadOnly Property count() As Integer
            Get
                Try
                    Return lod.Length
                Catch
                    Return 0
                End Try

            End Get
        End Property
    End Structure

End Class
