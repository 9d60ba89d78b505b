' Parses one brace-delimited block of a text profile package held in a memory stream and records
' what it declares in the packages collection, calling itself for each nested block. The header
' before '{' gives a block type and a tag. These are checked against the parent block and used to
' add or select a package, profile, LOD, object, part, tool or material. The chosen indices are
' kept in class fields such as currentPackageNum and currentPartNum. The body is read as
' ';'-terminated parameters and nested '{...}' blocks, each parameter dispatched by block type and
' by its form: a bare word, 'name(args)', 'name value' or 'name=value'. Nested calls share the
' index fields, so a block's parent must already be parsed, and any nonzero error byte is passed
' up unchanged through the recursion.
Option Strict Off
Option Explicit On

Partial Public Class dtxProfileClass
    ' Returns 0 on no errors, otherwise, an error code
    ' This function parses the text in the supplied memory stream from pstart to pend (inclusive) to see if there are any sub-blocks within the block
    Public Function parseBlock(ByVal file As String, ByVal parentBlock As String, ByVal parentTag As String, ByVal mem As System.IO.MemoryStream, ByVal pstart As Long, ByVal pend As Long) As Byte
        ' set the culture to en-GB
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-GB")

        ' These class fields are overwritten on every call, recursive ones included, so after an
        ' early return they describe the innermost block that was reached.
        currentblockParent = parentBlock
        currentblockParentTag = parentTag
        currentblock = ""
        currentParameter = ""
        currenttag = ""
        ' From here any runtime error jumps to Errhand and the function returns 255. A nested call
        ' that fails this way returns 255 to its caller, which passes it on through the check
        ' after the recursive call.
        On Error GoTo Errhand
        ' The range starts at the block header (type word and tag), not at the opening brace, so
        ' the header loop below reads it first.
        mem.Position = pstart
        Dim parsingBlock As Boolean = False
        Dim possibleProfile As Boolean = False
        Dim thisByte As String
        Dim blockTag As String = ""
        Dim inText As Boolean = False
        Dim currentBlockByte As Byte
        Dim inString As Boolean = False
        Dim currentParameterString As Byte = 0
        ' An empty or out-of-range start yields 3, the same code used for a clipped block.
        If Not mem.Position < mem.Length Then Return 3
        currentBlockByte = mem.ReadByte
        currentParameterString = 0
        inString = False
        ' Only spaces are skipped here; carriage returns, line feeds and other bytes below 11 are
        ' dropped by the header loop.
        While currentBlockByte = 32
            currentBlockByte = mem.ReadByte
        End While
        thisByte = ""
        inText = False
        ' Header text up to the first '{' is split at the first space after a non-empty word. The
        ' word becomes the block type and every later non-space byte joins the tag. Example: 'lod
        ' high {' gives type 'lod' and tag 'high', while 'part a b {' gives tag 'ab' because the
        ' inner space is dropped.
        While Not currentBlockByte = 123 ' until start of subbytes
            ' The header must reach its '{' before pend, otherwise 3 is returned. Quotes are not
            ' tracked here, so a brace inside a quoted tag still ends the header.
            If mem.Position >= pend Then Return 3
            If currentBlockByte = 32 And Not thisByte = "" Then
                inText = True
            Else
                ' Spaces, carriage returns and any byte below 11 (tabs and line feeds included)
                ' never enter the type or the tag.
                If Not (currentBlockByte = 32 Or currentBlockByte < 11 Or currentBlockByte = 13) Then
                    If Not inText Then
                        thisByte &= Chr(currentBlockByte)
                    Else
                        blockTag &= Chr(currentBlockByte)
                    End If
                End If
            End If
            currentBlockByte = mem.ReadByte
        End While
        ' Type and tag are both lowercased, so 'Profile Main {' and 'profile main {' are read the
        ' same way.
        thisByte = Trim(LCase(thisByte))
        blockTag = Trim(LCase(blockTag))
        currentblock = thisByte
        currenttag = blockTag
        ' Every tag character must be an underscore, digit or lowercase letter after lowercasing,
        ' so 'lod_1' passes and 'lod-1' or 'lod.1' returns 6. An empty tag passes this loop and is
        ' caught per block type below.
        For tagPos As Integer = 1 To currenttag.Length
            If InStr("_0123456789abcdefghijklmnopqrstuvwxyz", Mid(currenttag.ToLower, tagPos, 1)) = 0 Then Return 6 'error.invalid.block.tag.character
        Next
        ' An empty type word (for example a header that is only '{') returns 5, but only after the
        ' tag characters have been checked.
        If thisByte = "" Then Return 5
        ' Each block type checks its parent type, then adds or selects its entry and stores the
        ' index for the body and for nested blocks. Parent checks compare against the type word
        ' the caller passed, never against its tag.
        Select Case thisByte.ToLower
            Case "package"
                ' A package may only be the outermost block, with an empty parent, and its tag
                ' must name the file.
                currentProfileId = ""
                If Not parentBlock = "" Then Return 8
                If currenttag = "" Then Return 4 'block must have tag
                ' The tag is lowercased but the file name is not, so a file with capital letters
                ' in its name never matches. Example: tag 'bridge' matches only the file
                ' 'bridge.txt'.
                If Not currenttag & ".txt" = file Then Return 10 ' File name and package profile id must correspond
                ' Replaces the last three characters with 'dpp'. Example: 'bridge.txt' has length
                ' 10, Mid keeps the first 7 characters 'bridge.', giving 'bridge.dpp'.
                file = Mid(file, 1, file.Length - 3) & "dpp"
                currentPackageNum = packages.add(file, currenttag, False)
                ' All lower-level indices are reset so nothing from a previously parsed package
                ' can be written through stale indices.
                currentMaterialNum = -1
                currentPartNum = -1
                currentProfileNum = -1
                currentToolNum = -1
                currentObjectNum = -1
                currentLodNum = -1
                ' packages.add signals failure with -1, reported as 11.
                If currentPackageNum = -1 Then Return 11
                currentProfileId = currenttag
            Case "profile"
                currentLodNum = -1
                If currenttag = "" Then Return 4 'block must have tag
                If Not parentBlock = "package" Then Return 9
                ' Profile tags must be unique within the package; a repeated tag returns 11 before
                ' anything is added.
                If packages.package(currentPackageNum).profiles.exists(currenttag) Then Return 11 'profile already exists
                currentProfileNum = packages.package(currentPackageNum).profiles.add(currenttag)
            Case "lod"
                If currenttag = "" Then Return 4 'block must have tag
                ' An LOD can only appear inside a 'lods' block, and it clears the object index so
                ' objects start fresh for this LOD.
                If Not parentBlock = "lods" Then Return 9
                currentObjectNum = -1
                currentLodNum = packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.add(currenttag)
            Case "object"
                If currenttag = "" Then Return 4 'block must have tag
                If Not parentBlock = "lod" And Not parentBlock = "object" Then Return 9
                ' The parent name stored on the object is the enclosing object's tag, or empty
                ' when the object sits directly in the LOD.
                Dim parent As String = parentTag
                If parentBlock = "lod" Then parent = ""
                ' Only one object per LOD may have an empty parent, so each LOD has a single root
                ' object; a second root returns 12.
                If packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.count > 0 And parent = "" Then Return 12
                Dim checkObject As Integer = -1
                ' For every LOD after the first (index 0), the object must already exist in LOD 0
                ' (otherwise 13) with the same parent name (otherwise 14).
                If currentLodNum > 0 Then
                    checkObject = packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(0).objects.getIndexByName(currenttag)
                    If checkObject = -1 Then Return 13
                    If Not packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(0).objects.obj(checkObject).parent.value = parent Then Return 14
                End If
                ' The False argument to objects.add is the same flag the 'drop' parameter below
                ' passes as True.
                currentObjectNum = packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.add(currenttag, False)
                If currentLodNum > 0 Then
                    ' The index this object gets in its LOD must equal its index in LOD 0.
                    ' Example: objects declared a, b in LOD 0 and b, a in LOD 1 give b index 0
                    ' against 1, returning 13. So objects must be declared in the same order in
                    ' every LOD.
                    If Not checkObject = currentObjectNum Then Return 13
                End If
                ' The parent is written after the add, so the LOD 0 checks above always compare
                ' against what earlier LOD 0 parsing stored.
                packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).parent.value = parent
            Case "extrusion"
                ' Clearing the vertex index makes 'vertices.break' before any 'vertices.add' in
                ' this tool return 7.
                currentVertexNum = -1
                If Not parentBlock = "part" Then Return 9
                ' The second argument to tools.add is 0, 1 or 2 for extrusion, endshape and
                ' shapearray; all three require a 'part' parent and, unlike most blocks, accept an
                ' empty tag.
                currentToolNum = packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.add(currenttag, 0)
            Case "endshape"
                currentVertexNum = -1
                If Not parentBlock = "part" Then Return 9
                currentToolNum = packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.add(currenttag, 1)
            Case "shapearray"
                currentVertexNum = -1
                If Not parentBlock = "part" Then Return 9
                currentToolNum = packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.add(currenttag, 2)
            Case "material"
                If Not parentBlock = "materials" Then Return 9
                ' The material is added to the profile chosen by currentProfileNum, which an
                ' enclosing profile block must have set; an empty tag is not rejected here.
                currentMaterialNum = packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.add(currenttag)
            Case "part"
                currentToolNum = -1
                If Not parentBlock = "parts" Then Return 9
                ' Clearing currentToolNum beforehand means tool parameters cannot reach a tool
                ' from an earlier part.
                currentPartNum = packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.add(currenttag, False)
            Case "materials"
                If Not parentBlock = "profile" Then Return 9
            ' Accepted without a parent check and without creating an entry. Their parameters go
            ' to the material selected by currentMaterialNum.
            Case "lightmaterial", "lightmodelconfig"
            Case "parts"
                ' Entering a 'parts' or 'lods' container clears the matching index; the entries
                ' themselves are created by their own child blocks.
                currentPartNum = -1
                If Not parentBlock = "profile" Then Return 9
            Case "lods"
                currentLodNum = -1
                If Not parentBlock = "profile" Then Return 9
            Case Else
                ' Any other type word, including a misspelt one, returns 5.
                Return 5
        End Select
        ' Body state. lastParameter collects the current parameter text, and inString2 tracks
        ' quotes so that braces and ';' inside quotes are plain text.
        Dim lastParameter As String = ""
        Dim foundDist As Boolean = False
        Dim inString2 As Boolean = False
        Dim possibleRandDist As Boolean = False
        ' pstart now marks where the text after the last finished parameter or sub-block begins,
        ' which is where a nested block's header starts.
        pstart = mem.Position
        ' The byte at pend itself is never read. Recursive calls pass the position of the closing
        ' brace, so that brace stays outside the child's range.
        While mem.Position < pend ' Read the memory stream, parsing the data
            If mem.Position < pend Then
                currentBlockByte = mem.ReadByte
            Else
                If possibleProfile Then Return 3 'error.package.clipped
            End If
            ' Quotes toggle string state, so braces, separators and ';' inside quotes are read
            ' as text.
            If currentBlockByte = 34 Then inString2 = Not inString2
            ' Tabs and carriage returns become spaces so that they act as separators.
            If currentBlockByte = 9 Or currentBlockByte = 13 Then currentBlockByte = 32
            ' After a byte 11, a byte 31, or a byte 30 outside quotes, discards everything
            ' collected since the byte 11 and continues with a fresh parameter. Because And binds
            ' tighter than Or, the quote test applies only to byte 30.
            If possibleRandDist = True And (currentBlockByte = 31 Or currentBlockByte = 30 And Not inString2) Then
                possibleRandDist = False
                pstart = mem.Position
                lastParameter = ""
            Else
                ' Bytes below 11, mainly line feeds, are dropped without ending the parameter.
                If currentBlockByte >= 11 Then
                    ' An unquoted '{' starts a nested block. Its header text already collected in
                    ' lastParameter is thrown away below, because the child rereads it from
                    ' pstart.
                    If currentBlockByte = 123 And Not inString2 Then 'found a sub block ({)
                        If Not mem.Position < pend Then Return 3 'error.package.clipped
                        ' numbyte counts brace depth, skipping quoted braces, until the matching
                        ' '}'. Example: 'a { b { } }' goes 1, 2, 1, 0, leaving the stream just
                        ' after the last '}'.
                        Dim numbyte As Integer = 1
                        While numbyte > 0 And mem.Position < pend
                            currentBlockByte = mem.ReadByte
                            If currentBlockByte = 34 Then inString2 = Not inString2
                            If currentBlockByte = 123 And Not inString2 Then numbyte += 1
                            If currentBlockByte = 125 And Not inString2 Then numbyte -= 1
                        End While
                        ' A block nested after a byte 11 and before its terminator is skipped
                        ' without being parsed.
                        Dim newpstart As Integer = mem.Position
                        If Not possibleRandDist Then
                            ' The child gets this block's type and tag as its parent and the range
                            ' from its header to its closing brace. On return the index fields
                            ' keep whatever the child set, while this call's local type, tag and
                            ' counters are unaffected.
                            Dim newrecurse As Byte = parseBlock(file, thisByte, blockTag, mem, pstart, mem.Position - 1)
                            If Not newrecurse = 0 Then
                                Return newrecurse
                            End If
                        End If
                        ' The child moved the stream inside its range, so the position is restored
                        ' to just past the closing brace. All parameter state is cleared for the
                        ' next item.
                        pstart = newpstart
                        mem.Position = newpstart
                        inString = False
                        inString2 = False
                        possibleRandDist = False
                        lastParameter = ""
                        currentParameterString = 0
                    Else
                        ' Byte 11 starts a run that a later byte 30 or 31 discards, as handled at
                        ' the top of the loop. If a ';' comes first, the run is kept as an
                        ' ordinary parameter.
                        If currentBlockByte = 11 Then ' found possible random distance start byt
                            possibleRandDist = True
                            lastParameter = ""
                        End If
                        ' Only an unquoted ';' ends a parameter. Line feeds and other bytes
                        ' below 11 are ignored, so one parameter may run over several lines.
                        If currentBlockByte = 59 And Not inString2 Then ' found end of possible random distance
                            possibleRandDist = False
                        Else
                            lastParameter &= Chr(currentBlockByte)
                            Continue While
                        End If
                        ' A parameter has ended at an unquoted ';'. Quote state is cleared because
                        ' the scan below retraces quotes inside the text itself.
                        inString2 = False
                        lastParameter = Trim(lastParameter)
                        ' Text starting with '#' is a comment and is dropped, but it still needs a
                        ' ';' to end. An unquoted brace inside it would start a nested block.
                        If Mid(lastParameter, 1, 1) = "#" Or Trim(lastParameter) = "" Then
                            lastParameter = ""
                            pstart = mem.Position
                        Else
                            Dim inBracket As Boolean = False
                            Dim foundFirstSpace As Boolean = False
                            Dim foundEquals As Boolean = False
                            Dim spacePos As Integer = 0
                            currentParameterString = 0
                            ' Finds the first unquoted '=', '(' or space; setting c to the length
                            ' ends the loop after this pass. Whichever comes first decides the
                            ' form, so 'name = x' is read as keyword 'name' with value '= x'. An
                            ' assignment therefore needs '=' directly after the name.
                            For c As Integer = 1 To lastParameter.Length
                                If Mid(lastParameter, c, 1) = Chr(34) Then inString2 = Not inString2
                                If Mid(lastParameter, c, 1) = "=" And Not inString2 Then foundEquals = True : spacePos = c : c = lastParameter.Length
                                If Mid(lastParameter, c, 1) = "(" And Not inString2 Then inBracket = True : spacePos = c : c = lastParameter.Length
                                If Mid(lastParameter, c, 1) = " " And Not inString2 Then foundFirstSpace = True : spacePos = c : c = lastParameter.Length
                            Next
                            ' With no separator the whole text is a bare keyword, valid only for
                            ' the block types listed; anything else returns 7 or 5.
                            If spacePos = 0 Then
                                Select Case thisByte.ToLower
                                    Case "extrusion", "endshape", "shapearray"
                                        ' Bare keywords are compared without lowercasing, so
                                        ' 'Drop' or 'MirrorX' return 7.
                                        Select Case lastParameter
                                            Case "vertices.break"
                                                ' Marks the last added vertex of this tool as an
                                                ' end; the tool must already have a vertex from
                                                ' 'vertices.add'.
                                                If currentVertexNum = -1 Then Return 7 ' error.no.vertices
                                                packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).vertices.vertex(currentVertexNum).isEnd = True
                                            Case "vertices.clear"
                                                packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).clear.value = True
                                            Case "drop"
                                                packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).drop.value = True
                                            Case "mirrorx"
                                                packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).mirrorX.value = True
                                            Case "mirrorz"
                                                packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).mirrorZ.value = True
                                            Case Else
                                                Return 7 ' error.invalid.paramter.definitions
                                        End Select
                                    Case "object"
                                        Select Case lastParameter
                                            Case "drop"
                                                packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).drop.value = True
                                            Case Else
                                                Return 7 ' error.invalid.parameter.definitions
                                        End Select
                                    Case "part"
                                        Select Case lastParameter
                                            Case "drop"
                                                packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).drop.value = True
                                            Case Else
                                                Return 7 ' error.invalid.paramter.definitions
                                        End Select
                                    Case "lod"
                                        Select Case lastParameter
                                            Case "drop"
                                                packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).drop.value = True
                                            Case Else
                                                Return 7 ' error.invalid.parameter.definitions
                                        End Select
                                    Case "materials"
                                        Select Case lastParameter
                                            Case "protect"
                                                packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.protect.value = True
                                            Case Else
                                                Return 7 ' error.invalid.parameter.definitions
                                        End Select
                                    Case "parts"
                                        Select Case lastParameter
                                            Case "protect"
                                                packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.protect.value = True
                                            Case Else
                                                Return 7 ' error.invalid.parameter.definitions
                                        End Select
                                    Case "lods"
                                        Select Case lastParameter
                                            Case "protect"
                                                packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.protect.value = True
                                            Case Else
                                                Return 7 ' error.invalid.parameter.definitions
                                        End Select
                                    Case Else
                                        Return 5 ' error.invalid.block.type
                                End Select
                            Else ' This section handles parameters with piped data
                                ' The name before the separator is lowercased and kept in
                                ' currentParameter. The value is everything after the separator,
                                ' and with '=' it is not trimmed, so 'name= "x"' starts with a
                                ' space.
                                Dim tvar As String = LCase(Mid(lastParameter, 1, spacePos - 1))
                                currentParameter = tvar
                                Dim passvar As String = Mid(lastParameter, spacePos + 1)
                                ' A value counts as a string only when its first and last
                                ' characters are quotes. Afterwards every quote is removed, so
                                ' 'name="A"' yields A and passvarIsString True.
                                Dim passvarIsString As Boolean = Mid(passvar, 1, 1) = Chr(34) And Mid(passvar, Len(passvar), 1) = Chr(34)
                                passvar = passvar.Replace(Chr(34), "")
                                ' The 'name(args)' form. Spaces and closing parentheses are
                                ' trimmed from both ends of the arguments, so 'draw(hull)' passes
                                ' 'hull'.
                                If inBracket And Not foundEquals Then
                                    passvar = passvar.Trim(" "c, ")"c)
                                    Select Case thisByte.ToLower
                                        Case "object"
                                            Select Case tvar
                                                Case "draw"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).drawparts.add(passvar, False)
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case "extrusion", "endshape", "shapearray"
                                            Select Case tvar
                                                Case "vertices.add"
                                                    Dim pos As Integer = 0
                                                    Dim idx As Integer = 0
                                                    Dim argx() As String = Split(passvar, ",")
                                                    Dim newVertex As dtxPrfVertex
                                                    ' Exactly five comma-separated values x, y, z, u, v
                                                    ' are required, otherwise 16. Val skips spaces and
                                                    ' yields 0 for non-numeric text, so '0, 1.5, 0, 0,
                                                    ' 1' gives y = 1.5.
                                                    If Not argx.Length = 5 Then Return 16 'error.invalid.paramter.definitions
                                                    newVertex.x = Val(argx(0))
                                                    newVertex.y = Val(argx(1))
                                                    newVertex.z = Val(argx(2))
                                                    newVertex.u = Val(argx(3))
                                                    newVertex.v = Val(argx(4))
                                                    currentVertexNum = packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).vertices.add(newVertex, False)
                                                Case Else
                                                    Return 7 'error.invalid.paramter.definitions
                                            End Select
                                        Case "lod"
                                            Select Case tvar
                                                Case Else
                                                    Return 7 'error.invalid.paramter.definitions
                                            End Select
                                        Case Else
                                            Return 5 ' error.invalid.block.type
                                    End Select
                                End If
                                ' The 'name value' form, used for 'inherits' and the drop
                                ' keywords. The value keeps any further spaces, since only the
                                ' first space splits.
                                If foundFirstSpace Then
                                    Select Case thisByte.ToLower
                                        Case "profile"
                                            Select Case tvar
                                                Case "inherits"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).inherit.value = passvar
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case "parts"
                                            Select Case tvar
                                                Case "inherits"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.inherit.value = passvar
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case "part"
                                            Select Case tvar
                                                Case "inherits"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).inherit.value = passvar
                                                Case "drop"
                                                    ' Adds a new part named by the value with the True
                                                    ' flag and makes it current, so later parameters in
                                                    ' this block go to that part.
                                                    currentPartNum = packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.add(passvar, True)
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case "extrusion", "endshape", "shapearray"
                                            Select Case tvar
                                                Case "inherits"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).inherit.value = passvar
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case "materials"
                                            Select Case tvar
                                                Case "inherits"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.inherit.value = passvar
                                                Case Else
                                                    Return 7
                                            End Select
                                        Case "material"
                                            Select Case tvar
                                                Case "inherits"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).inherit.value = passvar
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case "lods"
                                            Select Case tvar
                                                Case "inherits"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.inherit.value = passvar
                                                Case Else
                                                    Return 7 'error.invalid.parameter.definitions
                                            End Select
                                        Case "lod"
                                            Select Case tvar
                                                Case "inherits"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).inherit.value = passvar
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case "object"
                                            Select Case tvar
                                                Case "inherits"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).inherit.value = passvar
                                                Case "drop"
                                                    ' Likewise adds and selects an object by name in the
                                                    ' current LOD, so later object parameters here apply
                                                    ' to it.
                                                    currentObjectNum = packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.add(passvar, True)
                                                Case "droppart"
                                                    ' Adds a draw part with the True flag to the current
                                                    ' object; the plain 'draw(name)' form adds one with
                                                    ' False.
                                                    currentDrawPartNum = packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).drawparts.add(passvar, True)
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case Else
                                            Return 5 ' error.invalid.block.type
                                    End Select
                                End If
                                ' The 'name=value' form. Valid keys depend on the block type, and
                                ' an unknown key returns 7.
                                If foundEquals Then
                                    Select Case thisByte.ToLower
                                        Case "package"
                                            Select Case tvar
                                                Case "owner_name"
                                                    ' Package text fields must be quoted (otherwise 17),
                                                    ' while 'gauge' must not be (otherwise 18).
                                                    If Not passvarIsString Then Return 17 'error.paramter.isnotstring
                                                    packages.package(currentPackageNum).owner_name = passvar
                                                Case "owner_email"
                                                    If Not passvarIsString Then Return 17 'error.paramter.isnotstring
                                                    packages.package(currentPackageNum).owner_email = passvar
                                                Case "name"
                                                    If Not passvarIsString Then Return 17 'error.paramter.isnotstring
                                                    packages.package(currentPackageNum).name = passvar
                                                Case "type"
                                                    If Not passvarIsString Then Return 17 'error.paramter.isnotstring
                                                    packages.package(currentPackageNum).type.setType(passvar)
                                                Case "support_url"
                                                    If Not passvarIsString Then Return 17 'error.paramter.isnotstring
                                                    packages.package(currentPackageNum).support_url = passvar
                                                Case "support_email"
                                                    If Not passvarIsString Then Return 17 'error.paramter.isnotstring
                                                    packages.package(currentPackageNum).support_email = passvar
                                                Case "update_url"
                                                    If Not passvarIsString Then Return 17 'error.paramter.isnotstring
                                                    ' Each 'update_url' line appends another entry
                                                    ' rather than replacing the previous one.
                                                    packages.package(currentPackageNum).update_urls.add(passvar)
                                                Case "gauge"
                                                    If passvarIsString Then Return 18 'error.paramter.isstring
                                                    packages.package(currentPackageNum).gauge = Val(passvar)
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case "material"
                                            Select Case tvar
                                                Case "image"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).image.value = passvar
                                                Case "shader"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).shader.value = passvar
                                                Case "filter"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).filter.value = passvar
                                                Case "lighting"
                                                    Dim lightMatNum As Integer = common.lightMats(passvar) - 1
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).lightMatIdx.value = lightMatNum
                                                ' Accepted and ignored, so it raises no error.
                                                Case "lightmodelcfg"
                                                Case "alphatestmode"
                                                    Dim atm As Byte = 0
                                                    ' Names and digits are both accepted,
                                                    ' case-insensitively: 'Trans' and '1' both give 1.
                                                    ' Any other value returns 20, and zbuffermode below
                                                    ' uses 21 the same way.
                                                    Select Case LCase(passvar)
                                                        Case "none", "0"
                                                            atm = 0
                                                        Case "trans", "1"
                                                            atm = 1
                                                        Case Else
                                                            Return 20
                                                    End Select
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).atm.value = atm
                                                Case "zbuffermode"
                                                    Dim zbm As Byte = 0
                                                    Select Case LCase(passvar)
                                                        Case "none", "0"
                                                            zbm = 0
                                                        Case "normal", "1"
                                                            zbm = 1
                                                        Case "write", "2"
                                                            zbm = 2
                                                        Case "test", "3"
                                                            zbm = 3
                                                        Case Else
                                                            Return 21
                                                    End Select
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).zbm.value = zbm
                                                Case "bias"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).bias.value = Val(passvar)
                                                Case Else
                                                    Return 7
                                            End Select
                                        Case "lightmaterial"
                                            Select Case tvar
                                                Case "diffuseargb"
                                                    ' A colour that fails to parse shows a message box
                                                    ' but does not stop parsing, so the rest of the file
                                                    ' is still read.
                                                    If Not packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).lightMatCfg.diffCol.parse(passvar) Then MsgBox("Invalid light material diffusecolour config " & lastParameter)
                                                Case "ambientargb"
                                                    If Not packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).lightMatCfg.ambCol.parse(passvar) Then MsgBox("Invalid light material ambientcolour config " & lastParameter)
                                                Case "specularargb"
                                                    If Not packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).lightMatCfg.specCol.parse(passvar) Then MsgBox("Invalid light material specularcolour config " & lastParameter)
                                                Case "emissiveargb"
                                                    If Not packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).lightMatCfg.emissiveCol.parse(passvar) Then MsgBox("Invalid light material emissivecolour config " & lastParameter)
                                                Case "specpower"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).lightMatCfg.specPower = Val(passvar)
                                                Case "flags"
                                                    ' Prefixing '&h' makes Val read the value as
                                                    ' hexadecimal, so 'flags=10' stores 16.
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).lightMatCfg.flags = Val("&h" & passvar)
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case "lightmodelconfig"
                                            Select Case tvar
                                                Case "flags"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).lightModelCfg.flags = Val("&h" & passvar)
                                                Case "uv_op"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).materials.material(currentMaterialNum).lightModelCfg.uv_ops.add(passvar)
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case "extrusion"
                                            Select Case tvar
                                                Case "material"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).material.value = passvar
                                                Case "smoothing_group"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).smoothing_group.value = Val(passvar)
                                                Case "uscale"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).uScale.value = Val(passvar)
                                                Case "vscale"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).vScale.value = Val(passvar)
                                                Case "minsegangle"
                                                    ' The file gives the angle in degrees and it is
                                                    ' stored in radians: 90 gives about 1.5708.
                                                    Dim angle As Single = (Val(passvar) * Math.PI / 180)
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).minSegAng.value = angle
                                                Case "minseglength"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).minSegLen.value = Val(passvar)
                                                Case "maxseglength"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).maxSegLen.value = Val(passvar)
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case "endshape"
                                            Select Case tvar
                                                Case "material"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).material.value = passvar
                                                Case "smoothing_group"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).smoothing_group.value = Val(passvar)
                                                Case Else
                                                    Return 7 ' error.invalid.paramerter.definitions
                                            End Select
                                        Case "shapearray"
                                            Select Case tvar
                                                Case "material"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).material.value = passvar
                                                Case "smoothing_group"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).smoothing_group.value = Val(passvar)
                                                Case "offset"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).offset.value = Val(passvar)
                                                Case "interval"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).parts.part(currentPartNum).tools.tool(currentToolNum).interval.value = Val(passvar)
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select


                                        Case "profile"
                                            Select Case tvar
                                                Case "name"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).name = passvar
                                                Case Else
                                                    Return 7 ' error.invalid.paramter.definitions
                                            End Select
                                        Case "lod"
                                            Select Case tvar
                                                Case "distance"
                                                    Dim dist As Single = Val(passvar)
                                                    ' A distance already used in this profile returns 22
                                                    ' before the range is checked. Values outside 1 to
                                                    ' 2000 inclusive return 20; Val turns text into 0,
                                                    ' which fails the range.
                                                    If packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.exists("", dist) Then Return 22 ' error.duplicate.lod.distance
                                                    If Not dist >= 1 Or Not dist <= 2000 Then Return 20 'error.invalid.lod.distance.value
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).distance.value = dist
                                                Case "quality"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).quality.value = Val(passvar)
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select

                                        Case "object"
                                            Select Case tvar
                                                Case "subobjectid"
                                                    packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).subobjectid.value = Val(passvar)
                                                Case "origin"
                                                    ' Origin takes three values x, y, z or four with an
                                                    ' angle. Any other count shows a message box and
                                                    ' leaves the origin unchanged without returning an
                                                    ' error.
                                                    passvar = passvar.Trim(" "c)
                                                    Dim argorg() As String = Split(passvar, ",")
                                                    If argorg.Length >= 3 And argorg.Length < 5 Then
                                                        packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).origin_x.value = Val(argorg(0))
                                                        packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).origin_y.value = Val(argorg(1))
                                                        packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).origin_z.value = Val(argorg(2))
                                                        If argorg.Length = 4 Then packages.package(currentPackageNum).profiles.profile(currentProfileNum).lods.lod(currentLodNum).objects.obj(currentObjectNum).origin_angle.value = Val(argorg(3))
                                                    Else
                                                        MsgBox("Invalid number of origin values: " & lastParameter)
                                                    End If
                                                Case Else
                                                    Return 7 ' error.invalid.parameter.definitions
                                            End Select
                                        Case Else
                                            Return 5 ' error.invalid.block.type
                                    End Select
                                End If
                            End If
                            ' The parameter is finished. pstart moves past the ';' so that a
                            ' following nested block's header is read from here.
                            lastParameter = ""
                            pstart = mem.Position
                            inString2 = False
                        End If
                    End If
                End If
            End If
        End While
        ' Reaching pend with every parameter and nested block accepted returns 0.
        Return 0
Errhand:
        ' Runtime errors after the handler was set end here with 255.
        Return 255
    End Function
End Class
