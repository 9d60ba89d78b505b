' Holds the lighting parts of a shape: light materials, light model configurations with their uv
' operations, and the vertex-state list. Each list lives in an array field that stays Nothing
' until the first entry is added. Every count property reads the array length inside Try and
' returns 0 when the array is Nothing, so loops over count do nothing for an empty or cleared
' list. getText(n) builds the indented, bracketed text form, and getBytes builds nested binary
' tokens through writeByteToken and appendBytes. Uv operations are stored as text lines, and
' getBytes parses those same lines back into numbers, so the text written by the addUvOp methods
' is also the input to the binary writer.
Option Explicit On

Partial Class mstsShapeClass


    Partial Public Structure tsShape

'#########################################################################################################################################################################################
'#### C L A S S    L I G H T    M A T E R I A L S
'#########################################################################################################################################################################################
        Partial Structure tsLightMats
            ''' <summary>
            ''' Writes the light_materials block at indent level n: a header with the count, one
            ''' light_material line per entry at level n+1, then a closing bracket. With count 0 the
            ''' whole block is one line, "light_materials ( 0 )". Otherwise the header ends its line
            ''' and the closing bracket gets its own line at level n.
            ''' </summary>
            Default ReadOnly Property getText(ByVal n As Integer) As String
                Get
                    getText = indent(n) + "light_materials ( " & count
                    If count > 0 Then
                        getText = getText & vbNewLine
                    Else
                        ' The space keeps the empty form on one line, so it reads "( 0 )".
                        getText = getText & " "
                    End If
                    For k As Int32 = 0 To count - 1
                        ' Flags are printed as exactly eight lowercase hex digits. Short values
                        ' are left-padded with zeros and longer ones are cut to their last eight.
                        ' For example, 255 gives "ff" and then "000000ff". A Long of -1 gives
                        ' sixteen f digits, and Mid keeps the last eight.
                        Dim s As String = LCase(Hex(light_material(k).flags))
                        Do While s.Length < 8 : s = "0" & s : Loop
                        s = Mid(s, s.Length - 7, 8)
                        ' After the flags come the four colour indexes and the specular power. The
                        ' tsArgb colour values themselves are not part of the text.
                        getText = getText & indent(n + 1) + "light_material ( " & s _
                            & " " & light_material(k).diffColIdx _
                            & " " & light_material(k).ambColIdx _
                            & " " & light_material(k).specColIdx _
                            & " " & light_material(k).emissiveColIdx _
                            & " " & light_material(k).specPower _
                            & " )" & vbNewLine
                    Next
                    ' The closing bracket is indented only when entries were written, which
                    ' matches the one-line empty form.
                    If count > 0 Then getText = getText & indent(n)
                    getText = getText & ")" & vbNewLine
                End Get
            End Property
            ''' <summary>
            ''' Each material's record is wrapped in token 17 with -1 passed as the count. The
            ''' records are concatenated into data, which is then wrapped in token 18 together with
            ''' the material count.
            ''' </summary>
            ReadOnly Property getBytes() As Byte()
                Get
                    Dim data() As Byte
                    For k As Integer = 0 To count - 1
                        appendBytes(data, writeByteToken(17, light_material(k).getBytes, -1, ""))
                    Next
                    Return writeByteToken(18, data, count, "")
                End Get
            End Property
            ''' <summary>
            ''' Returns the array length, or 0 when light_material is Nothing and reading Length
            ''' throws. This is how getText and getBytes treat an unfilled list as empty.
            ''' </summary>
            ReadOnly Property count() As Object
                Get
                    Try : Return light_material.Length
                    Catch : Return 0
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' One light material: flags, four colour index fields that getText and getBytes write,
            ''' the matching colour values that setLightMat fills, a specular power and a loaded
            ''' marker.
            ''' </summary>
            Structure tsLightMat
                Dim flags As long
                Friend diffColIdx As Int32       'ts DWORD;          {Index of diffuse color in vtx_color array}
                Dim diffCol As tsArgb
                Friend ambColIdx As Int32 'ts DWORD;          {Index of ambient color in vtx_color array}
                Dim ambCol As tsArgb
                Friend specColIdx As Int32       'ts DWORD;          {Index of specular color in vtx_color array}
                Dim specCol As tsArgb
                Friend emissiveColIdx As Int32      'ts DWORD;          {Index of emmissive color in vtx_color array}
                Dim emissiveCol As tsArgb
                Dim specPower As Single   'ts float;          {Specular power depends on hardware}
                ''' <summary>
                ''' Set to True by setLightMat.
                ''' </summary>
                Dim isLoaded As Boolean

                ''' <summary>
                ''' Copies the four colours, the specular power and the flags (0 when omitted) into
                ''' the record and marks it loaded. The colour index fields are left unchanged by
                ''' this call, so they have to be set on their own before getText or getBytes write
                ''' them.
                ''' </summary>
                Public Sub setLightMat(diffuse As tsArgb, ambient As tsArgb, emissive As tsArgb, specular As tsArgb, _specpower As Single, Optional ByVal _flags As Long = 0)
                    diffCol = diffuse
                    ambCol = ambient
                    specCol = specular
                    emissiveCol = emissive
                    specPower = _specpower
                    flags = _flags
                    isLoaded = True
                End Sub
                ReadOnly Property getBytes() As Byte()
                    Get
                        ' Builds a fixed 24-byte record. Flags sit at offset 0; the diffuse,
                        ' ambient, specular and emissive indexes sit at 4, 8, 12 and 16; the
                        ' specular power sits at 20. Each converter has to give four bytes, or
                        ' CopyTo throws once a copy runs past the end of the array.
                        Dim data(23) as byte
                        dwordToBytes(flags).CopyTo(data, 0)
                        uint32ToBytes(diffColIdx).CopyTo(data, 4)
                        uint32ToBytes(ambColIdx).CopyTo(data, 8)
                        uint32ToBytes(specColIdx).CopyTo(data, 12)
                        uint32ToBytes(emissiveColIdx).CopyTo(data, 16)
                        singleToBytes(specPower).CopyTo(data, 20)
                        Return data
                    End Get
                End Property
            End Structure
        End Structure


'#########################################################################################################################################################################################
'#### C L A S S    O F    L I G H T    M O D E L
'#########################################################################################################################################################################################
        Structure tsLightModelCfgs
            ''' <summary>
            ''' Configurations are kept once each: add compares their text keys, so an equal
            ''' configuration reuses the existing index.
            ''' </summary>
            Dim light_model_cfg() As tsLightModelCfg
            '++++++++++++++++++++++++++++++++++++++++++++++++++++
            ' Clear
            '++++++++++++++++++++++++++++++++++++++++++++++++++++
            Public Sub clear()
                ' After clearing, count returns 0 and the next add starts a fresh array at index
                ' 0.
                light_model_cfg = Nothing
            End Sub

            '++++++++++++++++++++++++++++++++++++++++++++++++++++
            ' Add
            '++++++++++++++++++++++++++++++++++++++++++++++++++++
            Public Function add(ByVal lightModelCfg As tsLightModelCfg) As Integer
                ' Searches linearly for an entry whose text key matches and returns its index. If
                ' none matches, it appends the configuration and returns the new index n. For
                ' example, calling addNormal twice with the same arguments returns 0 both times
                ' and leaves one entry. Because text is empty for a configuration with no uv ops,
                ' any two such configurations compare equal here whatever their flags.
                Dim n As Integer = count
                For i As Integer = 0 To n - 1
                    If light_model_cfg(i).text = lightModelCfg.text Then Return i
                Next
                ' ReDim Preserve grows the array by one. When the array was Nothing (n = 0), this
                ' creates a one-element array.
                ReDim Preserve light_model_cfg(n)
                light_model_cfg(n) = lightModelCfg
                Return n
            End Function
            '+++++++++++++++++++++++++++++++++++++++
            ' Add standard light model normal
            '+++++++++++++++++++++++++++++++++++++++
            Public Function addNormal(Optional ByVal texAddrMode As Integer = 2, Optional ByVal SrcUVIdx As Integer = 0) As Integer
                ' Builds a configuration with a single copy op, "uv_op_copy ( 2 0 )" for the
                ' defaults, and returns its index through add so that duplicates are shared.
                Dim cfg As New tsLightModelCfg
                cfg.uv_ops.addUvOpCopy(texAddrMode, SrcUVIdx)
                Return add(cfg)
            End Function


            '+++++++++++++++++++++++++++++++++++++++
            ' Add standard reflectmap
            '+++++++++++++++++++++++++++++++++++++++
            Public Function addReflectMapFull(Optional ByVal texAddrMode As Integer = 2, Optional ByVal SrcUVIdx As Integer = 0) As Integer
                ' Adds a copy op and then a reflectmapfull op, both with the same address mode.
                ' With the defaults the lines read "uv_op_copy ( 2 0 )" and "uv_op_reflectmapfull
                ' ( 2 )".
                Dim cfg As New tsLightModelCfg
                cfg.uv_ops.addUvOpCopy(texAddrMode, SrcUVIdx)
                cfg.uv_ops.addUvOpReflectMapFull(texAddrMode)
                Return add(cfg)
            End Function

            '+++++++++++++++++++++++++++++++++++++++
            ' Get text representation
            '+++++++++++++++++++++++++++++++++++++++
            Default ReadOnly Property getText(ByVal n As Integer) As String
                Get
                    ' Writes light_model_cfgs at level n. Each cfg sits at n+1 with its flags, its
                    ' uv_ops block sits at n+2, and each stored op line sits at n+3. Empty lists
                    ' collapse to one line, as in light_materials.
                    getText = indent(n) + "light_model_cfgs ( " & count
                    If count > 0 Then
                        getText = getText & vbNewLine
                    Else
                        getText = getText & " "
                    End If
                    For i As Integer = 0 To count - 1
                        ' Uses the same eight-digit lowercase hex formatting as the light material
                        ' flags.
                        Dim s As String = LCase(Hex(light_model_cfg(i).flags))
                        Do While s.Length < 8 : s = "0" & s : Loop
                        s = Mid(s, s.Length - 7, 8)
                        getText = getText + indent(n + 1) + "light_model_cfg ( " + s + vbNewLine
                        getText = getText + indent(n + 2) + "uv_ops ( " & light_model_cfg(i).uv_ops.count
                        If light_model_cfg(i).uv_ops.count > 0 Then
                            getText = getText + vbNewLine
                        Else
                            getText = getText + " "
                        End If
                        For j As Integer = 0 To light_model_cfg(i).uv_ops.count - 1
                            ' Op strings are emitted exactly as stored, so the format written by
                            ' the addUvOp methods is what appears here.
                            getText = getText + indent(n + 3) + light_model_cfg(i).uv_ops.uv_op(j) & vbNewLine
                        Next
                        ' Both the uv_ops block and the cfg block close with a bracket, and the
                        ' inner one is indented only when ops were written.
                        If light_model_cfg(i).uv_ops.count > 0 Then getText = getText + indent(n + 2)
                        getText = getText + ")" & vbNewLine
                        getText = getText + indent(n + 1) + ")" & vbNewLine
                    Next
                    If count > 0 Then getText = getText + indent(n)
                    getText = getText + ")" & vbNewLine
                End Get
            End Property
            ''' <summary>
            ''' For each configuration, parses every uv op line back into values and builds nested
            ''' tokens. The op tokens (82 to 97) go inside token 81 with the op count. The flags
            ''' dword and that token go inside token 80. All token 80 blocks go inside token 79 with
            ''' the configuration count.
            ''' </summary>
            ReadOnly Property getBytes() As Byte()
                Get
                    Dim cfgsData(), data(), uvOpData(), uvCfgData() As Byte
                    For i As Integer = 0 To count - 1
                        ' The per-configuration buffers are reset on each pass, so appendBytes
                        ' starts empty and no bytes carry over from the previous configuration.
                        data = Nothing
                        uvOpData = Nothing
                        uvCfgData = Nothing
                        Dim opsCount As Integer = light_model_cfg(i).uv_ops.count
                        For j2 As Integer = 0 To opsCount - 1
                            ' Strips the brackets and collapses double spaces so the line splits
                            ' into a name followed by its arguments. For "uv_op_copy ( 2 0 )" this
                            ' gives "uv_op_copy 2 0 ", which Split turns into uv_op_copy, 2, 0 and
                            ' a trailing empty string. The two Replace passes reduce any run of up
                            ' to four spaces to one.
                            Dim s As String = light_model_cfg(i).uv_ops.uv_op(j2).Trim.Replace("(", "").Replace(")", "").Replace("  "," ").Replace("  "," ")
                            Dim ss() As String = Split(s, " ")
                            ' The name is matched case-insensitively. A name that matches no case
                            ' adds no bytes, yet the count given to token 81 still includes that
                            ' line.
                            Select Case LCase(ss(0))
                                Case "uvop_copy"
                                    ' Val reads the leading number of the argument and returns 0
                                    ' for text that starts without one. CLng turns the result into
                                    ' the integer that is written as an unsigned 32-bit value.
                                    Dim a = Val(ss(1))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(uvOpData, writeByteToken(82, _data, -1, ""))
                                Case "uv_op_share"
                                    Dim a = Val(ss(1))
                                    Dim b = Val(ss(2))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(_data, uint32ToBytes(CLng(b)))
                                    appendBytes(uvOpData, writeByteToken(83, _data, -1, ""))
                                Case "uv_op_copy"
                                    Dim a = Val(ss(1))
                                    Dim b = Val(ss(2))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(_data, uint32ToBytes(CLng(b)))
                                    ' This is the form addUvOpCopy writes: the address mode and
                                    ' the source uv index as two unsigned ints in token 84. For
                                    ' "uv_op_copy ( 2 0 )" the payload is the bytes of 2 followed
                                    ' by the bytes of 0.
                                    appendBytes(uvOpData, writeByteToken(84, _data, -1, ""))
                                Case "uv_op_uniformscale"
                                    Dim a = Val(ss(1))
                                    Dim b = Val(ss(2))
                                    ' The third argument is a scale, written as a single-precision
                                    ' float after the two integers.
                                    Dim c As Single = CSng(Val(ss(3)))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(_data, uint32ToBytes(CLng(b)))
                                    appendBytes(_data, singleToBytes(c))
                                    appendBytes(uvOpData, writeByteToken(85, _data, -1, ""))
                                Case "uv_op_user_uniformscale"
                                    Dim a = Val(ss(1))
                                    Dim b = Val(ss(2))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(_data, uint32ToBytes(CLng(b)))
                                    appendBytes(uvOpData, writeByteToken(86, _data, -1, ""))
                                Case "uv_op_nonuniformscale"
                                    Dim a = Val(ss(1))
                                    Dim b = Val(ss(2))
                                    Dim c As Single = CSng(Val(ss(3)))
                                    ' Non-uniform scale carries two floats, one per axis value
                                    ' given, after the two integers.
                                    Dim d As Single = CSng(Val(ss(4)))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(_data, uint32ToBytes(CLng(b)))
                                    appendBytes(_data, singleToBytes(c))
                                    appendBytes(_data, singleToBytes(d))
                                    appendBytes(uvOpData, writeByteToken(87, _data, -1, ""))
                                Case "uv_op_user_nonuniformscale"
                                    Dim a = Val(ss(1))
                                    Dim b = Val(ss(2))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(_data, uint32ToBytes(CLng(b)))
                                    appendBytes(uvOpData, writeByteToken(88, _data, -1, ""))
                                Case "uv_op_transform"
                                    Dim a = Val(ss(1))
                                    Dim b = Val(ss(2))
                                    ' Transform reads six float arguments, ss(3) to ss(8), and
                                    ' writes them in order after the two integers, so the line
                                    ' needs eight arguments in all.
                                    Dim c As Single = CSng(Val(ss(3)))
                                    Dim d As Single = CSng(Val(ss(4)))
                                    Dim e As Single = CSng(Val(ss(5)))
                                    Dim f As Single = CSng(Val(ss(6)))
                                    Dim g As Single = CSng(Val(ss(7)))
                                    Dim h As Single = CSng(Val(ss(8)))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(_data, uint32ToBytes(CLng(b)))
                                    appendBytes(_data, singleToBytes(c))
                                    appendBytes(_data, singleToBytes(d))
                                    appendBytes(_data, singleToBytes(e))
                                    appendBytes(_data, singleToBytes(f))
                                    appendBytes(_data, singleToBytes(g))
                                    appendBytes(_data, singleToBytes(h))
                                    appendBytes(uvOpData, writeByteToken(89, _data, -1, ""))
                                Case "uv_op_user_transform"
                                    Dim a = Val(ss(1))
                                    Dim b = Val(ss(2))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(_data, uint32ToBytes(CLng(b)))
                                    appendBytes(uvOpData, writeByteToken(90, _data, -1, ""))
                                Case "uv_op_reflectmap"
                                    Dim a = Val(ss(1))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    ' These map ops take only the address mode. Reflectmap,
                                    ' reflectmapfull, spheremap, spheremapfull and specularmap
                                    ' become tokens 92, 93, 94, 95 and 96.
                                    appendBytes(uvOpData, writeByteToken(92, _data, -1, ""))
                                Case "uv_op_reflectmapfull"
                                    Dim a = Val(ss(1))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(uvOpData, writeByteToken(93, _data, -1, ""))
                                Case "uv_op_spheremap"
                                    Dim a = Val(ss(1))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(uvOpData, writeByteToken(94, _data, -1, ""))
                                Case "uv_op_spheremapfull"
                                    Dim a = Val(ss(1))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(uvOpData, writeByteToken(95, _data, -1, ""))
                                Case "uv_op_specularmap"
                                    Dim a = Val(ss(1))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(uvOpData, writeByteToken(96, _data, -1, ""))
                                Case "uv_op_embossbump"
                                    Dim a = Val(ss(1))
                                    Dim b = Val(ss(2))
                                    ' Written like uniform scale: two integers, then the shift
                                    ' scale as a float, in token 97. The default scale of 1 from
                                    ' addUvOpEmbossBump is written as float 1.
                                    Dim c As Single = CSng(Val(ss(3)))
                                    Dim _data As byte() = uint32ToBytes(CLng(a))
                                    appendBytes(_data, uint32ToBytes(CLng(b)))
                                    appendBytes(_data, singleToBytes(c))
                                    appendBytes(uvOpData, writeByteToken(97, _data, -1, ""))
                            End Select
                        Next

                        ' The count passed here is the number of stored op lines, whether or not
                        ' each one produced bytes.
                        appendBytes(uvCfgData, writeByteToken(81, uvOpData, light_model_cfg(i).uv_ops.count, ""))

                        ' Within each token 80 the flags come first, followed by the uv ops token.
                        appendBytes(data, dwordToBytes(light_model_cfg(i).flags))
                        appendBytes(data, uvCfgData)

                        appendBytes(cfgsData, writeByteToken(80, data, -1, ""))
                    Next
                    Return writeByteToken(79, cfgsData, count, "")
                End Get
            End Property
            ''' <summary>
            ''' Returns 0 while light_model_cfg is Nothing, so getText, getBytes and add see an
            ''' empty list.
            ''' </summary>
            ReadOnly Property count() As Object
                Get
                    Try : Return light_model_cfg.Length
                    Catch : Return 0
                    End Try
                End Get
            End Property

            Structure tsLightModelCfg
                ''' <summary>
                ''' Written in decimal in the text key and as hex or a dword in getText and
                ''' getBytes.
                ''' </summary>
                Dim flags As long
                ''' <summary>
                ''' Ordered op lines that define how texture coordinates are produced for this
                ''' configuration.
                ''' </summary>
                Dim uv_ops As tsUvOps
                '+++++++++++++++++++++++++++++++++++++++
                ' Set to standard texture light model
                '+++++++++++++++++++++++++++++++++++++++
                Public Function setNormal(Optional ByVal texAddrMode As Integer = 1, Optional ByVal SrcUVIdx As Integer = 0) As Integer
                    ' Discards any existing ops and leaves exactly one copy op. The address mode
                    ' default here is 1, while addNormal uses 2.
                    uv_ops.uv_op = Nothing
                    uv_ops.addUvOpCopy(texAddrMode, SrcUVIdx)
                    Return Nothing
                End Function
                '+++++++++++++++++++++++++++++++++++++++
                ' Set to full reflect map light model
                '+++++++++++++++++++++++++++++++++++++++
                Public Function setReflectMapFull(Optional ByVal texAddrMode As Integer = 2, Optional ByVal SrcUVIdx As Integer = 0) As Integer
                    ' Replaces the ops with a copy op followed by a full reflect-map op with the
                    ' same address mode.
                    uv_ops.uv_op = Nothing
                    uv_ops.addUvOpCopy(texAddrMode, SrcUVIdx)
                    uv_ops.addUvOpReflectMapFull(texAddrMode)
                    Return Nothing
                End Function
                '+++++++++++++++++++++++++++++++++++++++
                ' Get text representation
                '+++++++++++++++++++++++++++++++++++++++
                Public ReadOnly Property text()
                    Get
                        ' Builds the key that add compares: flags in decimal, then every op line
                        ' in order inside "uvops ( ... )". Flags 0 with one default copy op yield
                        ' "0 uvops ( uv_op_copy ( 2 0 ) )". With no ops the key stays empty and
                        ' the flags are ignored.
                        text = ""
                        If uv_ops.count > 0 Then
                            text = flags & " uvops ( "
                            For i As Integer = 0 To uv_ops.count - 1
                                text = text + uv_ops.uv_op(i) + " "
                            Next
                            text = text + ")"
                        End If
                    End Get
                End Property

                ''' <summary>
                ''' Ops are held as text lines in the layout that getBytes parses. Lines keep the
                ''' order they were added, and both output forms use that order.
                ''' </summary>
                Structure tsUvOps
                    'UVops are added to the light model configuration, to define how two textures are to be mapped onto an object. 
                    'Texture mapping is done via uv coordinates. Each texture has its own uv coordinates. 
                    'In two-texture rendering, one set of uv coordinates can be copied from another. Also, the unit vector of a sphere can be
                    'used to calculate uv coordinates (making the object reflect its surrounding, like a mirror.)
                    Dim uv_op() As String
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    'Add UV operation
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    Public Function add(ByVal _uv_op As String) As Integer
                        ' Appends the given line unchanged, so it must follow the "name ( args )"
                        ' layout for getBytes to read its arguments.
                        Dim n As Integer = count
                        ReDim Preserve uv_op(n)
                        uv_op(n) = _uv_op
                    End Function
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    'Add UV operation UVoCOPY for 2nd texture
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    Public Function addUvOpCopy(Optional ByVal TexAddrMode As Integer = 2, Optional ByVal SrcUVIdx As Integer = 0) As Integer
                        ' For TexAddrMode 1 and SrcUVIdx 0 this stores "uv_op_copy ( 1 0 )".
                        ' Growing from an empty list gives index 0.
                        Dim n As Integer = count
                        ReDim Preserve uv_op(n)
                        uv_op(n) = "uv_op_copy ( " & TexAddrMode & " " & SrcUVIdx & " )"
                    End Function
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    'ReflectMap UV operation
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    Public Function addUvOpReflectMap(Optional ByVal TexAddrMode As Integer = 2) As Integer
                        Dim n As Integer = count
                        ReDim Preserve uv_op(n)
                        ' A single-argument line, "uv_op_reflectmap ( 2 )" with the default, which
                        ' getBytes writes as token 92.
                        uv_op(n) = "uv_op_reflectmap ( " & TexAddrMode & " )"
                    End Function
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    'ReflectMap UV operation - full reflection
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    Public Function addUvOpReflectMapFull(Optional ByVal TexAddrMode As Integer = 2) As Integer
                        Dim n As Integer = count
                        ReDim Preserve uv_op(n)
                        ' Produces "uv_op_reflectmapfull ( 2 )" by default, which getBytes turns
                        ' into token 93.
                        uv_op(n) = "uv_op_reflectmapfull ( " & TexAddrMode & " )"
                    End Function
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    'SphereMap UV operation
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    Public Function addUvOpSphereMap(Optional ByVal TexAddrMode As Integer = 2) As Integer
                        Dim n As Integer = count
                        ReDim Preserve uv_op(n)
                        ' Produces "uv_op_spheremap ( 2 )" by default, which getBytes turns into
                        ' token 94.
                        uv_op(n) = "uv_op_spheremap ( " & TexAddrMode & " )"
                    End Function
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    'SphereMap full spherical UV operation
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    Public Function addUvOpSphereMapFull(Optional ByVal TexAddrMode As Integer = 2) As Integer
                        Dim n As Integer = count
                        ReDim Preserve uv_op(n)
                        ' Produces "uv_op_spheremapfull ( 2 )" by default, which getBytes turns
                        ' into token 95.
                        uv_op(n) = "uv_op_spheremapfull ( " & TexAddrMode & " )"
                    End Function
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    'SpecularMap UV operation
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    Public Function addUvOpSpecularMap(Optional ByVal TexAddrMode As Integer = 2) As Integer
                        Dim n As Integer = count
                        ReDim Preserve uv_op(n)
                        ' Produces "uv_op_specularmap ( 2 )" by default, which getBytes turns into
                        ' token 96.
                        uv_op(n) = "uv_op_specularmap ( " & TexAddrMode & " )"
                    End Function
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    'EmbossBump UV operation
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    Public Function addUvOpEmbossBump(Optional ByVal TexAddrMode As Integer = 2, Optional ByVal srcUvIdx As Integer = 0, Optional ByVal uvShiftScale As Single = 1) As Integer
                        Dim n As Integer = count
                        ReDim Preserve uv_op(n)
                        ' Stores three arguments, "uv_op_embossbump ( 2 0 1 )" for the defaults,
                        ' which getBytes reads as two integers and a float.
                        uv_op(n) = "uv_op_embossbump ( " & TexAddrMode & " " & srcUvIdx & " " & uvShiftScale & " )"
                    End Function
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    'count
                    '++++++++++++++++++++++++++++++++++++++++++++++
                    ReadOnly Property count() As Object
                        Get
                            ' Returns 0 while uv_op is Nothing, which lets every add method grow
                            ' the array from empty.
                            Try : Return uv_op.Length
                            Catch : Return 0
                            End Try
                        End Get
                    End Property
                End Structure
            End Structure
        End Structure



'#########################################################################################################################################################################################
'#### C L A S S    V E R T E X    S T A T E S    -    R E F E R E N C E S    P O I N T S   T O    M A T R I C E S
'#########################################################################################################################################################################################
        Partial Structure tsVtxStates
            ''' <summary>
            ''' Entries stay Nothing until filled, and clear returns the list to that state.
            ''' </summary>
            Dim vtx_state() As tsVtxState
            ''' <summary>
            ''' Returns the array length, or 0 when vtx_state is Nothing and reading Length throws.
            ''' </summary>
            ReadOnly Property count() As Integer
                Get
                    Try : Return vtx_state.Length
                    Catch : Return 0
                    End Try
                End Get
            End Property
            Public Sub clear()
                ' After clearing, count reports 0.
                vtx_state = Nothing
            End Sub
        End Structure

    End Structure
End Class
