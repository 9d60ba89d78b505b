' Holds the list structures of a profile (LOD entries, parts, and each part's tools) and lets a
' profile take values inherited from another one. Inheritance runs top-down: a list's merge pairs
' its entries with a source list's entries by name, builds a dotted parent path such as
' "base.part1" for each, and calls the entry's merge. Entries missing locally are appended and
' flagged with setNew. Each merge sets a private complete flag, which the isComplete properties
' read back. The getBytes and getText properties skip entries flagged by setNew and write only
' loaded fields, so inherited values never reach the saved output.
Partial Public Class dtxProfileClass


    Partial Structure dtxPrfLods

        ''' <summary>
        ''' Sorts lod by distance.value with pairwise swaps over every (i, j) pair. For example,
        ''' distances 3,1 become 1,3: at i=1, j=0 the test 1 &lt; 3 swaps them.
        ''' </summary>
        Public Sub sort()
            Dim i As Integer
            Dim j As Integer
            Dim z As Integer
            Dim lodTemp As dtxPrfLod
            ' With an empty list z is -1, so neither loop runs.
            z = Me.count() - 1
            For i = 0 To z
                For j = 0 To z
                    If lod(i).distance.value < lod(j).distance.value Then
                        lodTemp = lod(i)
                        lod(i) = lod(j)
                        lod(j) = lodTemp
                        ' Resets the inner scan after a swap. Next then raises j, so the scan
                        ' resumes at index 1, not 0.
                        j = 0
                    End If
                Next
            Next
        End Sub
        ''' <summary>
        ''' Merges lods from the source list, and _inherit names that source. An entry is matched by
        ''' name, and one missing here is appended as a new entry. The list is complete only if
        ''' every merged entry reports complete.
        ''' </summary>
        Public Sub merge(ByVal lods As dtxPrfLods, ByVal _inherit As String)
            ' Records the incoming source name before the exit checks, but only when no inherit
            ' was loaded. An explicitly loaded inherit is never overwritten.
            If inherit.loadedValue = "" Then inherit.inheritValue = _inherit
            If _inherit = "" Or inherit.value = "" Then Exit Sub
            ' A loaded inherit that names a different source blocks this merge entirely.
            If inherit.loadedValue <> "" AndAlso inherit.loadedValue <> _inherit Then Exit Sub

            Dim i As Integer
            Dim j As Integer
            Dim y As Boolean
            Dim z As Boolean = True
            Dim _parent As String
            Dim c As Integer
            For i = 0 To lods.count - 1
                y = False
                ' Builds the child's parent path. For example, _inherit "base" and lod "near" give
                ' "base.near".
                _parent = _inherit & "." & lods.lod(i).name
                For j = 0 To count - 1
                    If lod(j).name = lods.lod(i).name Then
                        If lod(j).inherit.loadedValue = "" Then lod(j).inherit.inheritValue = _parent
                        lod(j).merge(lods.lod(i), _parent)
                        If lod(j).isComplete = False Then z = False
                        ' Setting j to count ends the inner loop after the first name match, so
                        ' duplicate names here only receive the first match.
                        j = count()
                        y = True
                    End If
                Next
                ' If no local lod has this name, the lod is appended. setNew keeps it out of
                ' getBytes and getText, so it exists only as inherited data.
                If y = False Then
                    c = count()
                    ReDim Preserve lod(c)
                    lod(c).setNew()
                    lod(c).inherit.inheritValue = _parent
                    lod(c).name = lods.lod(i).name
                    lod(c).merge(lods.lod(i), _parent)
                    If lod(c).isComplete = False Then z = False
                End If
            Next
            ' Stored only when the merge got past the exit checks. Early exits leave complete
            ' unchanged.
            complete = z
        End Sub
        ''' <summary>
        ''' Is false when an inherit is set but no merge has marked it complete, or when any lod is
        ''' incomplete. An empty list with no inherit is complete.
        ''' </summary>
        Public ReadOnly Property iscomplete() As Boolean
            Get
                If inherit.value <> "" And complete = False Then Return False
                Dim i As Integer
                For i = 0 To count() - 1
                    If lod(i).isComplete = False Then Return False
                Next
                Return True
            End Get
        End Property


        ''' <summary>
        ''' Returns True if any lod matches either the name or the distance; one criterion is
        ''' enough. Passing only a distance still matches a lod literally named "*", and passing
        ''' only an id still matches a distance of -9999.
        ''' </summary>
        Public Function exists(Optional ByVal id As String = "*", Optional ByVal distance As Single = -9999) As Boolean
            Dim c As Integer = count()
            Dim i As Integer
            For i = 0 To c - 1
                If lod(i).name = id Or lod(i).distance.value = distance Then Return True
            Next
            Return False
        End Function

        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim i As Integer
                Dim c As Integer = 0
                Dim output() As Byte
                ' Writes the inherit token only when it was loaded, not when it was set by merge.
                If inherit.isLoaded = True Then
                    appendBytes(output, writeByteToken(DTXPRF_TOKEN_INHERIT, wrapStringToBytes(inherit.loadedValue)))
                End If
                c = 0
                For i = 0 To count() - 1
                    ' Lods appended by merge are skipped, and c counts only the written ones.
                    If Not lod(i).isNew Then
                        appendBytes(output, writeByteToken(DTXPRF_TOKEN_LOD, lod(i).getBytes))
                        c = c + 1
                    End If
                Next
                ' Wraps the joined lod tokens in one LODS token and passes the count of written
                ' lods.
                Return writeByteToken(DTXPRF_TOKEN_LODS, output, c)
            End Get
        End Property

        ''' <summary>
        ''' Builds the "Lods { ... }" block at two-tab indentation, with each lod supplying its own
        ''' text. The inherit name is not printed.
        ''' </summary>
        Public ReadOnly Property getText() As String
            Get
                Dim i As Integer
                Dim c As Integer = 0
                Dim output As String

                ' output starts as Nothing, which VB concatenates as an empty string.
                output = output & vbTab & vbTab & "Lods {" & vbNewLine
                For i = 0 To count() - 1
                    If Not lod(i).isNew Then
                        output = output & lod(i).getText
                        c = c + 1
                    End If
                Next
                ' If every lod is new or the list is empty, the header built above is dropped and
                ' nothing is printed.
                If c = 0 Then Return ""
                output = output & vbTab & vbTab & "}" & vbNewLine
                Return output
            End Get
        End Property

    End Structure

    ''' <summary>
    ''' A named list of parts that follows the same inherit/merge/serialize pattern as the lod list.
    ''' </summary>
    Structure dtxPrfParts
        Dim inherit As dtxPrfString
        Dim part() As dtxPrfPart
        ''' <summary>
        ''' Set only by merge and read by iscomplete.
        ''' </summary>
        Private complete As Boolean
        Dim protect As dtxPrfBoolean

        ''' <summary>
        ''' Appends a part with the given name and drop flag and returns its index. Returns -1 if
        ''' the name is already present, so names stay unique through add.
        ''' </summary>
        Function add(ByVal name As String, Optional ByVal drop As Boolean = False) As Integer
            Dim c As Short
            Dim i As Short
            c = count()
            For i = 0 To c - 1
                If part(i).name = name Then Return -1
            Next
            ' ReDim Preserve grows the array by one and keeps the existing parts. For example,
            ' with c = 2 the new part is at index 2.
            ReDim Preserve part(c)
            part(c).name = name
            part(c).drop.value = drop
            Return c
        End Function
        ReadOnly Property count() As Integer
            Get
                Dim output As Integer
                ' part is Nothing before the first add or after clear, and then Length throws. The
                ' Catch turns that into a count of 0.
                Try
                    output = part.Length()
                Catch
                    output = 0
                End Try
                Return output
            End Get
        End Property
        ''' <summary>
        ''' Drops every part, so count returns 0 afterwards.
        ''' </summary>
        Function clear()
            part = Nothing
        End Function
        ''' <summary>
        ''' Returns the index of the first part with this name, or -1 if there is none.
        ''' </summary>
        Function getIdByName(ByVal name As String) As Integer
            Dim i As Integer
            For i = 0 To count() - 1
                If part(i).name = name Then Return i
            Next
            Return -1
        End Function
        Function getByName(ByVal name As String) As dtxPrfPart
            Dim i As Integer
            For i = 0 To count() - 1
                If part(i).name = name Then Return part(i)
            Next
            ' When no part matches, a default part with no name is returned, not an error.
            Dim output As New dtxPrfPart
            Return output
        End Function
        ''' <summary>
        ''' Same pairing and append logic as the lod merge. Appended parts also have their tool list
        ''' emptied before they take inherited tools.
        ''' </summary>
        Sub merge(ByVal parts As dtxPrfParts, ByVal _inherit As String)
            If inherit.loadedValue = "" Then inherit.inheritValue = _inherit
            If _inherit = "" Or inherit.value = "" Then Exit Sub
            If inherit.loadedValue <> "" AndAlso inherit.loadedValue <> _inherit Then Exit Sub

            Dim i As Integer
            Dim j As Integer
            Dim y As Boolean
            Dim z As Boolean = True
            Dim _parent As String
            Dim c As Integer
            For i = 0 To parts.count - 1
                y = False
                ' For example, _inherit "base" and part "body" give "base.body". The part's own
                ' merge proceeds only when its inherit.value equals this path.
                _parent = _inherit & "." & parts.part(i).name
                For j = 0 To count() - 1
                    If part(j).name = parts.part(i).name Then
                        ' The path is only a default: a part with its own loaded inherit keeps
                        ' that value, and then dtxPrfPart.merge exits unless it matches _parent.
                        If part(j).inherit.loadedValue = "" Then part(j).inherit.inheritValue = _parent
                        part(j).merge(parts.part(i), _parent)
                        If part(j).isComplete = False Then z = False
                        j = count()
                        y = True
                    End If
                Next
                If y = False Then
                    c = count()
                    ReDim Preserve part(c)
                    ' Empties the new part's tool list so that the merge call below fills it only
                    ' from the source part.
                    part(c).clear()
                    part(c).setNew()
                    part(c).inherit.inheritValue = _parent
                    part(c).name = parts.part(i).name
                    part(c).merge(parts.part(i), _parent)
                    If part(c).isComplete = False Then z = False
                End If
            Next
            ' The list is complete only when every part touched by this merge reported complete
            ' afterwards.
            complete = z
        End Sub
        ''' <summary>
        ''' Requires a completed merge if an inherit is set, and every part complete.
        ''' </summary>
        Public ReadOnly Property iscomplete() As Boolean
            Get
                If inherit.value <> "" And complete = False Then Return False
                Dim i As Integer
                For i = 0 To count() - 1
                    If part(i).isComplete = False Then Return False
                Next
                Return True
            End Get
        End Property
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim i As Integer
                Dim c As Integer = 0
                Dim output() As Byte
                If inherit.isLoaded = True Then
                    appendBytes(output, writeByteToken(DTXPRF_TOKEN_INHERIT, wrapStringToBytes(inherit.loadedValue)))
                End If
                c = 0
                For i = 0 To count() - 1
                    If Me.part(i).isNew = False Then
                        appendBytes(output, writeByteToken(DTXPRF_TOKEN_PART, Me.part(i).getBytes))
                        c = c + 1
                    End If
                Next
                Return writeByteToken(DTXPRF_TOKEN_PARTS, output, c)
            End Get
        End Property


        Public ReadOnly Property getText() As String
            Get
                Dim i As Integer
                Dim c As Integer = 0
                Dim output As String

                output = output & vbTab & vbTab & "Parts {" & vbNewLine
                For i = 0 To count() - 1
                    If Me.part(i).isNew = False Then
                        output = output & Me.part(i).getText
                        c = c + 1
                    End If
                Next
                If c = 0 Then Return ""
                output = output & vbTab & vbTab & "}" & vbNewLine
                Return output
            End Get
        End Property

    End Structure

    ''' <summary>
    ''' A list of tools inside one part, merged by name in the same way as parts and lods.
    ''' </summary>
    Structure dtxPrfTools
        Dim tool() As dtxPrfTool
        Dim inherit As dtxPrfString
        Dim type As Char
        Private complete As Boolean

        ''' <summary>
        ''' Returns 0 when tool is Nothing, by catching the failed Length call. The property and the
        ''' local are untyped, so the result is an Object.
        ''' </summary>
        ReadOnly Property count()
            Get
                Dim output
                Try
                    output = tool.Length()
                Catch
                    output = 0
                End Try
                Return output
            End Get
        End Property
        Function getByName(ByVal name As String) As dtxPrfTool
            Dim i As Integer
            For i = 0 To count() - 1
                If tool(i).name = name Then Return tool(i)
            Next
            Dim output As New dtxPrfTool
            Return output
        End Function
        ''' <summary>
        ''' Appends a tool with the given type and returns its index, or -1 if the name is already
        ''' used.
        ''' </summary>
        Function add(ByVal name As String, ByVal type As Byte) As Integer
            Dim c As Integer
            Dim i As Integer
            c = count()
            For i = 0 To c - 1
                If tool(i).name = name Then Return -1
            Next
            ReDim Preserve tool(c)
            tool(c).name = name
            tool(c).type.value = type
            Return c
        End Function
        ''' <summary>
        ''' Called from dtxPrfPart.merge with the part's parent path. Each tool gets a path one
        ''' level deeper, for example "base.body.rim".
        ''' </summary>
        Sub merge(ByVal tools As dtxPrfTools, ByVal _inherit As String)
            If inherit.loadedValue = "" Then inherit.inheritValue = _inherit
            If _inherit = "" Or inherit.value = "" Then Exit Sub
            If inherit.loadedValue <> "" AndAlso inherit.loadedValue <> _inherit Then Exit Sub

            Dim i As Integer
            Dim j As Integer
            Dim y As Boolean
            Dim z As Boolean = True
            Dim _parent As String
            Dim c As Integer
            For i = 0 To tools.count - 1
                y = False
                ' Each tool gets the parent path extended with its own name.
                _parent = _inherit & "." & tools.tool(i).name
                For j = 0 To count() - 1
                    If tool(j).name = tools.tool(i).name Then
                        If tool(j).inherit.loadedValue = "" Then tool(j).inherit.inheritValue = _parent
                        tool(j).merge(tools.tool(i), _parent)
                        If tool(j).isComplete = False Then z = False
                        j = count()
                        y = True
                    End If
                Next
                If y = False Then
                    c = count()
                    ReDim Preserve tool(c)
                    tool(c).setNew()
                    tool(c).inherit.inheritValue = _parent
                    tool(c).name = tools.tool(i).name
                    tool(c).merge(tools.tool(i), _parent)
                    If tool(c).isComplete = False Then z = False
                End If
            Next
            complete = z
        End Sub
        Public ReadOnly Property iscomplete() As Boolean
            Get
                If inherit.value <> "" And complete = False Then Return False
                Dim i As Integer
                For i = 0 To count() - 1
                    If tool(i).isComplete = False Then Return False
                Next
                Return True
            End Get
        End Property


        ''' <summary>
        ''' Unlike the lod and part lists, no inherit token is written here. Only the tools not
        ''' added by merge are written, and their count goes into the TOOLS token.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim i As Integer = 0
                Dim c As Integer
                Dim output() As Byte
                c = 0
                For i = 0 To count() - 1
                    If tool(i).isNew = False Then
                        appendBytes(output, writeByteToken(DTXPRF_TOKEN_TOOL, tool(i).getBytes))
                        c = c + 1
                    End If
                Next
                Return writeByteToken(DTXPRF_TOKEN_TOOLS, output, c)
            End Get
        End Property

        ''' <summary>
        ''' Joins each loaded tool's own block without a surrounding header. Returns "" when no tool
        ''' qualifies.
        ''' </summary>
        Public ReadOnly Property getText() As String
            Get
                Dim i As Integer
                Dim c As Integer = 0
                Dim temp As String

                For i = 0 To count() - 1
                    If tool(i).isNew = False Then
                        temp = temp & tool(i).getText
                        c = c + 1
                    End If
                Next
                If c = 0 Then Return ""
                Return temp
            End Get
        End Property

    End Structure

    ''' <summary>
    ''' One tool inside a part. type selects which of the fields below apply: 0 extrusion, 1 end
    ''' shape, 2 shape array.
    ''' </summary>
    Structure dtxPrfTool
        Dim name As String
        Dim type As dtxPrfByte

        Dim drop As dtxPrfBoolean
        Dim clear As dtxPrfBoolean
        Dim inherit As dtxPrfString
        Dim smoothing_group As dtxPrfByte
        Dim vertices As dtxPrfVertices
        Dim material As dtxPrfString
        Dim uScale As dtxPrfSingle
        Dim vScale As dtxPrfSingle
        Dim uOffset As dtxPrfSingle
        Dim vOffset As dtxPrfSingle
        Dim minSegLen As dtxPrfSingle
        Dim maxSegLen As dtxPrfSingle
        Dim minSegAng As dtxPrfSingle
        Dim placement As dtxPrfByte
        Dim mirrorX As dtxPrfBoolean
        Dim mirrorZ As dtxPrfBoolean
        Dim atEnd As dtxPrfBoolean

        Dim offset As dtxPrfSingle
        Dim interval As dtxPrfSingle

        ''' <summary>
        ''' Set by merge and read by isComplete, so a tool takes values from a source at most once.
        ''' </summary>
        Private complete As Boolean
        ''' <summary>
        ''' Marks a tool that was created by inheritance, so that getBytes and getText leave it out.
        ''' </summary>
        Private added As Boolean

        ReadOnly Property isNew() As Boolean
            Get
                Return added
            End Get
        End Property
        Sub setNew()
            added = True
        End Sub

        Public ReadOnly Property isComplete() As Boolean
            Get
                If inherit.value <> "" And complete = False Then Return False
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Copies each non-empty field of the source tool into this tool's inheritValue, unless
        ''' this tool is already complete or the source tool is incomplete.
        ''' </summary>
        Sub merge(ByVal tool As dtxPrfTool, Optional ByVal _inherit As String = "")
            If complete = True Or tool.isComplete = False Then Exit Sub
            ' With an empty _inherit the path check is skipped; otherwise this tool's
            ' inherit.value must equal the parent path.
            If inherit.value <> _inherit And _inherit <> "" Then Exit Sub
            ' complete is set before the drop check, so a dropped tool counts as done without
            ' taking any values.
            complete = True
            If drop.value = True Then Exit Sub
            ' Source vertices are added unless this tool has its clear flag set.
            If clear.value = False Then vertices.addVertices(tool.vertices, True)

            ' Fields shared by every tool type are copied first.
            If tool.drop.isEmpty = False Then drop.inheritValue = tool.drop.value
            If tool.material.isEmpty = False Then material.inheritValue = tool.material.value
            If tool.smoothing_group.isEmpty = False Then smoothing_group.inheritValue = tool.smoothing_group.value
            If tool.type.isEmpty = False Then type.inheritValue = tool.type.value
            ' The switch uses the source tool's type to choose which type-specific fields to copy.
            Select Case tool.type.value
                Case 0 ' extrusion
                    If tool.uScale.isEmpty = False Then uScale.inheritValue = tool.uScale.value
                    If tool.vScale.isEmpty = False Then vScale.inheritValue = tool.vScale.value
                    If tool.uOffset.isEmpty = False Then uOffset.inheritValue = tool.uOffset.value
                    If tool.vOffset.isEmpty = False Then vOffset.inheritValue = tool.vOffset.value
                    If tool.minSegLen.isEmpty = False Then minSegLen.inheritValue = tool.minSegLen.value
                    If tool.maxSegLen.isEmpty = False Then maxSegLen.inheritValue = tool.maxSegLen.value
                    If tool.minSegAng.isEmpty = False Then minSegAng.inheritValue = tool.minSegAng.value
                Case 1 ' end shape
                    If tool.mirrorX.isEmpty = False Then mirrorX.inheritValue = tool.mirrorX.value
                    If tool.mirrorZ.isEmpty = False Then mirrorZ.inheritValue = tool.mirrorZ.value
                    If tool.placement.isEmpty = False Then placement.inheritValue = tool.placement.value
                Case 2 ' shape array
                    If tool.interval.isEmpty = False Then interval.inheritValue = tool.interval.value
                    If tool.offset.isEmpty = False Then offset.inheritValue = tool.offset.value

            End Select
        End Sub

        ''' <summary>
        ''' Writes the name always, then each other field only if it was loaded, so inherited values
        ''' are omitted. The vertices follow at the end.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim output() As Byte
                appendBytes(output, writeByteToken(DTXPRF_TOKEN_NAME, wrapStringToBytes(name)))
                If inherit.isLoaded = True Then
                    appendBytes(output, writeByteToken(DTXPRF_TOKEN_INHERIT, wrapStringToBytes(inherit.loadedValue)))
                End If
                If drop.isLoaded = True Then
                    appendBytes(output, writeByteToken(DTXPRF_TOKEN_DROP, booleanToByte(drop.loadedValue)))
                End If
                If clear.isLoaded = True Then
                    appendBytes(output, writeByteToken(DTXPRF_TOKEN_CLEAR, booleanToByte(clear.loadedValue)))
                End If
                If material.isLoaded = True Then
                    appendBytes(output, writeByteToken(DTXPRF_TOKEN_MATERIAL, wrapStringToBytes(material.loadedValue)))
                End If
                If smoothing_group.isLoaded = True Then
                    Dim b(0) As Byte
                    b(0) = smoothing_group.loadedValue
                    appendBytes(output, writeByteToken(DTXPRF_TOKEN_SMOOTHGROUP, b))
                End If
                ' Type-specific fields are written only when the type itself was loaded, and they
                ' are chosen by the loaded type.
                If type.isLoaded = True Then
                    Dim b(0) As Byte
                    b(0) = type.loadedValue
                    appendBytes(output, writeByteToken(DTXPRF_TOKEN_TYPE, b))
                    Select Case type.loadedValue
                        Case 0 ' extrusion
                            If uScale.isLoaded = True Then appendBytes(output, writeByteToken(DTXPRF_TOKEN_USCALE, uScale.getLoadedBytes))
                            If vScale.isLoaded = True Then appendBytes(output, writeByteToken(DTXPRF_TOKEN_VSCALE, vScale.getLoadedBytes))
                            If uOffset.isLoaded = True Then appendBytes(output, writeByteToken(DTXPRF_TOKEN_UOFFSET, uOffset.getLoadedBytes))
                            If vOffset.isLoaded = True Then appendBytes(output, writeByteToken(DTXPRF_TOKEN_VOFFSET, vOffset.getLoadedBytes))
                            If minSegLen.isLoaded = True Then appendBytes(output, writeByteToken(DTXPRF_TOKEN_MINSEGLEN, singleToBytes(minSegLen.loadedValue)))
                            If maxSegLen.isLoaded = True Then appendBytes(output, writeByteToken(DTXPRF_TOKEN_MAXSEGLEN, singleToBytes(maxSegLen.loadedValue)))
                            If minSegAng.isLoaded = True Then appendBytes(output, writeByteToken(DTXPRF_TOKEN_MINSEGANG, singleToBytes(minSegAng.loadedValue)))
                        Case 1 ' end shape
                            If placement.isLoaded = True Then
                                Dim d(0) As Byte
                                d(0) = placement.loadedValue
                                appendBytes(output, writeByteToken(DTXPRF_TOKEN_PLACEMENT, d))
                            End If
                            If mirrorX.isLoaded = True Then appendBytes(output, writeByteToken(DTXPRF_TOKEN_MIRRORX, booleanToByte(mirrorX.loadedValue)))
                            If mirrorZ.isLoaded = True Then appendBytes(output, writeByteToken(DTXPRF_TOKEN_MIRRORZ, booleanToByte(mirrorZ.loadedValue)))
                        Case 2 ' shape array
                            If interval.isLoaded = True Then appendBytes(output, writeByteToken(DTXPRF_TOKEN_INTERVAL, interval.getLoadedBytes))
                            If offset.isLoaded = True Then appendBytes(output, writeByteToken(DTXPRF_TOKEN_OFFSET, offset.getLoadedBytes))
                    End Select
                End If
                ' The vertex bytes are appended as they are, without an extra token from this
                ' method.
                appendBytes(output, vertices.getBytes)
                Return output
            End Get
        End Property

        ''' <summary>
        ''' Renders the tool as a keyword block at four tabs, with its members at five tabs. The
        ''' result is untyped.
        ''' </summary>
        Public ReadOnly Property getText()
            Get
                Dim temp As String
                Dim temp2 As String = ""
                ' A loaded type outside 0 to 2 leaves the keyword empty, and the line starts with
                ' a space and the name.
                Select Case Me.type.loadedValue
                    Case 0
                        temp2 = "Extrusion"
                    Case 1
                        temp2 = "EndShape"
                    Case 2
                        temp2 = "ShapeArray"
                End Select
                temp = vbTab & vbTab & vbTab & vbTab & temp2 & " " & name & " {" & vbNewLine
                ' Fields are printed only when they were loaded.
                If inherit.loadedValue <> "" Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "inherits " & inherit.loadedValue & ";" & vbNewLine
                If drop.loadedValue = True Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "drop;" & vbNewLine
                If material.loadedValue <> "" Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "material=" & material.loadedValue & ";" & vbNewLine
                ' The test checks the loaded flag, but the printed value comes from the value
                ' member.
                If smoothing_group.isLoaded = True Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "smoothing_group=" & smoothing_group.value & ";" & vbNewLine
                If minSegLen.isLoaded = True Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "minseglength=" & minSegLen.value & ";" & vbNewLine
                If maxSegLen.isLoaded = True Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "maxseglength=" & maxSegLen.value & ";" & vbNewLine
                ' Converts the angle from radians to degrees, rounded to three places. For
                ' example, 0.7854 gives 45.
                If minSegAng.isLoaded = True Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "minsegangle=" & Math.Round(minSegAng.value * 180 / (Math.PI), 3) & ";" & vbNewLine
                If uScale.isLoaded = True Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "uscale=" & uScale.value & ";" & vbNewLine
                If vScale.isLoaded = True Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "vscale=" & vScale.value & ";" & vbNewLine
                If offset.isLoaded = True Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "offset=" & offset.value & ";" & vbNewLine
                If interval.isLoaded = True Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "interval=" & interval.value & ";" & vbNewLine
                ' Printed before the vertex text, so the clear directive precedes any vertices
                ' listed.
                If clear.loadedValue = True Then temp = temp & vbTab & vbTab & vbTab & vbTab & vbTab & "vertices.clear;" & vbNewLine
                temp = temp & vertices.getText
                temp = temp & vbTab & vbTab & vbTab & vbTab & "}" & vbNewLine
                Return temp
            End Get
        End Property
    End Structure

    Partial Structure dtxPrfPart
        Dim drop As dtxPrfBoolean
        Dim inherit As dtxPrfString
        Dim name As String
        Dim tools As dtxPrfTools
        Private complete As Boolean
        Private added As Boolean
        ReadOnly Property isNew() As Boolean
            Get
                Return added
            End Get
        End Property
        Sub setNew()
            added = True
        End Sub


        ''' <summary>
        ''' Merges a source part into this one, and _inherit must equal this part's inherit.value.
        ''' Unlike the tool merge, an empty _inherit is not exempt from that check.
        ''' </summary>
        Sub merge(ByVal part As dtxPrfPart, Optional ByVal _inherit As String = "")
            ' Uses isComplete, which also checks the tools, so a part whose tool list is still
            ' incomplete is not merged again.
            If isComplete = True Or part.isComplete = False Then Exit Sub
            If inherit.value <> _inherit Then Exit Sub
            ' Marked complete before the drop check, so a dropped part keeps its tools and takes
            ' no inherited tools.
            complete = True
            If drop.value = True Then Exit Sub
            ' Passes this part's own path down, so the tools build paths beneath it.
            tools.merge(part.tools, _inherit)
        End Sub
        ''' <summary>
        ''' Is false when an inherit is set but no merge has completed, or when the tool list is
        ''' incomplete.
        ''' </summary>
        Public ReadOnly Property isComplete() As Boolean
            Get
                If inherit.value <> "" And complete = False Then Return False
                If tools.iscomplete = False Then Return False
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Empties the tool list. Parts.merge calls this on each part it appends.
        ''' </summary>
        Public Sub clear()
            tools.tool = Nothing
        End Sub

        ''' <summary>
        ''' Writes the name, the loaded inherit and drop tokens, then the serialized tool list.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim output() As Byte
                appendBytes(output, writeByteToken(DTXPRF_TOKEN_NAME, wrapStringToBytes(name)))
                If inherit.isLoaded = True Then
                    appendBytes(output, writeByteToken(DTXPRF_TOKEN_INHERIT, wrapStringToBytes(inherit.loadedValue)))
                End If
                If drop.isLoaded = True Then
                    appendBytes(output, writeByteToken(DTXPRF_TOKEN_DROP, booleanToByte(drop.loadedValue)))
                End If
                appendBytes(output, tools.getBytes)
                Return output
            End Get
        End Property

    End Structure

End Class
