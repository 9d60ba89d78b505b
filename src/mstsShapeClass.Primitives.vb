Option Explicit On
Option Strict Off

Partial Class mstsShapeClass


    Partial Structure tsShape 'class tsShape
        Partial Structure tsLodControls 'list tsLodControl
            Partial Structure tsLodControl
                Partial Structure tsDistanceLevels 'list of tsDistanceLevels per lodControl
                    Partial Structure tsDistanceLevel 'single level of detail group (1 list)
                        Partial Structure tsSubObjects ': TokenIDArray 'class tsSubObjects, array of 0..n tsSubObject, n = sub_object_header.Count

                            Partial Structure tsVertices
                                'vertex(:TokenID):Integer(count)
                                Partial Structure _vertexSets 'list of _vertexSets
                                    Partial Structure _vertexSet 'set of Vertices

                                        Partial Structure _vertices ': TokenIDArray 'class _vertices
                                            '_vertex(:TokenID):Integer(8) 'flags, point index, normal index, color1, color 2, uv coordinates count. Class _vertex, array of 0..n-1 _vertex (n = count)
                                            Partial Structure _vertex 'single vertex
                                                'Types:
                                                'uvPoint:Integer(uvCount)

                                                'Returns the bytes() which represent this _vertex data for writing to shape file
                                                Public ReadOnly Property getBytes() As Byte()
                                                    Get
                                                        ' Field order is fixed: flags, point index, normal
                                                        ' index, colour1, colour2, then the uv block. The
                                                        ' 0x31 uv token goes inside the data, and the whole
                                                        ' is then wrapped in the 0x30 token.
                                                        Dim b() As Byte = dwordToBytes(flags)                   'flags as dword, followed by:
                                                        appendBytes(b, uint32ToBytes(pointIdx))                 'Point IDX integer
                                                        appendBytes(b, uint32ToBytes(normalIdx))                'Normal IDX integer
                                                        appendBytes(b, dwordToBytes(colour1))                   'Colour1 dword
                                                        appendBytes(b, dwordToBytes(colour2))                   'Color2 dword
                                                        ' The uv block is the count followed by one uint32
                                                        ' per uv point index. With two uv points it holds
                                                        ' three values: 2, idx0, idx1.
                                                        Dim c() As Byte = uint32ToBytes(vertex_uvs.count)       'UV point count integer
                                                        Dim n As Integer
                                                        'Loop once for each in uvCount
                                                        For n = 0 To vertex_uvs.count - 1  'Add it to the uv point array
                                                            ' Each uv point index is written as its own uint32,
                                                            ' in list order.
                                                            appendBytes(c, uint32ToBytes(vertex_uvs.uvPointIdx(n)))   'uvPointIdx as int
                                                        Next
                                                        Const vertex_uvsToken As Int64 = &H31 '49
                                                        appendBytes(b, writeByteToken(vertex_uvsToken, c, -1, ""))      'Write the byteToken
                                                        Const vertexToken As Int64 = &H30 '48
                                                        Return writeByteToken(vertexToken, b, -1, "")                   'Add the token to the return() 
                                                    End Get
                                                End Property
                                            End Structure
                                        End Structure
                                    End Structure

                                End Structure

                            End Structure

                            Structure tsPrimitives ': TokenIDArray 'class tsPrimitives, array of 0..n tsPrimitive, n = sub_obj_g_p_header.Count
                                'tsPrimitive(:TokenID):Integer ()                
                                Dim primitive() As tsPrimitive
                                'In common functions:
                                'prim_state_idx(:TokenID):Integer
                                'vertex_idxs(:TokenID):Integer (0..((n-2)*2)+1, where n = indexSize)
                                'indexed_trilist(:TokenID)
                                'prim_state_idx(:TokenID):Integer
                                'return # items
                                Public ReadOnly Property count()
                                    Get
                                        ' Length on an array that was never dimensioned throws.
                                        ' The Catch turns that case into 0, so loops over count
                                        ' simply do not run.
                                        Try
                                            Return primitive.Length()
                                        Catch
                                            'Array not dimensioned yet
                                            Return 0
                                        End Try
                                    End Get
                                End Property
                                'Add a primitive for the state, or return the existing one
                                Public Function add(ByVal primStateIdx As Int32) As Integer
                                    ' n is read before the resize, so it becomes the index of the
                                    ' new element.
                                    Dim n As Integer = count
                                    Dim i As Integer

                                    'Does this primitive state exist, if yes then exit with pointer
                                    For i = 0 To n - 1
                                        If primitive(i).prim_state_idx = primStateIdx Then
                                            Return i
                                        End If
                                    Next

                                    'Not found, so add it
                                    ReDim Preserve primitive(n)
                                    primitive(n).prim_state_idx = primStateIdx
                                    Return n
                                End Function

                                ''' <summary>
                                ''' The argument n is the indent depth for the text, not a primitive
                                ''' index; as the Default property, primitives(2) returns all
                                ''' primitives indented two levels.
                                ''' </summary>
                                Default Public ReadOnly Property getText(ByVal n As Integer)
                                    Get
                                        'NOTE: the primitives class just contains all information for how the vertices are connected
                                        '      the actual position and normals for the vertices are in the vertices class.
                                        '      for performance reasons the information is kept in two different structures.
                                        Dim s As String = indent(n) & "primitives ( " & count * 2
                                        ' With no primitives the block stays on one line,
                                        ' "primitives ( 0 )". Otherwise each primitive goes on its
                                        ' own lines and the closing bracket is indented.
                                        If count > 0 Then
                                            s = s & vbCrLf
                                        Else
                                            s = s & " "
                                        End If
                                        Dim i As Integer
                                        For i = 0 To count - 1
                                            s = s & _
                                                 indent(n + 1) & "prim_state_idx ( " & primitive(i).prim_state_idx & " )" & vbCrLf & _
                                                 indent(n + 1) & "indexed_trilist (" & vbCrLf
                                            'Vertex points in the sub-object
                                            s = s & _
                                                 indent(n + 2) & "vertex_idxs ( " & primitive(i).vertices
                                            Dim ii As Integer
                                            ii = 0
                                            For ii = 0 To primitive(i).vertices - 1
                                                s = s & " " & primitive(i).vertex_idxs(ii).vertexIdx
                                            Next
                                            s = s & " )" & vbCrLf

                                            s = s & _
                                                 indent(n + 2) & "normal_idxs ( " & primitive(i).faces
                                            ii = 0
                                            For ii = 0 To primitive(i).faces - 1
                                                ' The literal 3 after each normal index must stay in
                                                ' step with the binary writer, which writes the same
                                                ' pair.
                                                s = s & " " & primitive(i).normal_idxs(ii) & " 3"
                                            Next
                                            s = s & " )" & vbCrLf

                                            s = s & _
                                                 indent(n + 2) & "flags ( " & primitive(i).faces
                                            ii = 0
                                            For ii = 0 To primitive(i).faces - 1
                                                s = s & " " & dwordToString(primitive(i).flags(ii))
                                            Next
                                            s = s & " )" & vbCrLf
                                            s = s & indent(n + 1) & ")" & vbCrLf

                                        Next

                                        ' An indent is added only when the block spans several
                                        ' lines, so the closing bracket lines up with the header.
                                        If count > 0 Then
                                            s = s & indent(n)
                                        End If
                                        s = s & ")" & vbCrLf
                                        Return s
                                    End Get
                                End Property

                                'Return a byte array which represents the primitives data
                                Public ReadOnly Property getbytes() As Byte()
                                    Get
                                        Dim b() As Byte
                                        Dim n As Integer
                                        For n = 0 To count - 1

                                            Dim c() As Byte 'Bytestream for each primitive
                                            'prim_state_idx as uint32 - A line def or state for this primitive 
                                            Const primStateIdxToken As Int64 = &H38 '56 (prim_state_idx)
                                            ' This token must come first in the primitive's
                                            ' stream, before the trilist.
                                            c = writeByteToken(primStateIdxToken, uint32ToBytes(primitive(n).prim_state_idx), -1, "")

                                            Dim d() As Byte 'bytestream for vertex_idxs
                                            'vertex_idxs = (length (vertices) * (vertex index))
                                            d = uint32ToBytes(primitive(n).vertices)          'Add the vertex count
                                            Dim o, p As Integer
                                            For o = 0 To primitive(n).vertices - 1
                                                appendBytes(d, uint32ToBytes(primitive(n).vertex_idxs(o).vertexIdx))
                                            Next

                                            'normal_idxs = (length(normal_idxs) * [normal_idxs, 3])
                                            Dim e() As Byte
                                            e = uint32ToBytes(primitive(n).faces)             'Add the normal count for each face
                                            'Loop once for each in normals count
                                            For p = 0 To primitive(n).faces - 1
                                                'normal index followed by 3
                                                appendBytes(e, uint32ToBytes(primitive(n).normal_idxs(p)))
                                                ' Each face is written as a pair (normal index, 3),
                                                ' matching the " 3" after each normal in the text
                                                ' form. For one face, e holds 1, normalIdx, 3.
                                                appendBytes(e, uint32ToBytes(3))
                                            Next
                                            Dim f() As Byte
                                            ' This is the flag count followed by one dword per
                                            ' face.
                                            f = uint32ToBytes(primitive(n).faces)      'Add the flag count for each face
                                            Dim m As Integer
                                            'Loop once for each face
                                            For m = 0 To primitive(n).faces - 1   'Add the flags
                                                appendBytes(f, dwordToBytes(primitive(n).flags(m)))
                                            Next
                                            'Done building this class, so build the string for it first

                                            Dim g() As Byte
                                            ' Order inside indexed_trilist is vertex_idxs (0x3F),
                                            ' then normal_idxs (0x06), then flags (0x40), the same
                                            ' order the text form writes.
                                            Const vertexListToken As Int64 = &H3F '63 (vertex_idxs)
                                            g = writeByteToken(vertexListToken, d, -1, "")  'Add the h string start and then the data
                                            Const normallistToken As Int64 = &H6 '6  (normal_idxs)
                                            appendBytes(g, writeByteToken(normallistToken, e, -1, "")) 'Add the h data from the e string
                                            Const flagToken As Int64 = &H40 '64  (flags)
                                            appendBytes(g, writeByteToken(flagToken, f, -1, "")) 'Add the h data from the f string
                                            Const indexedTriListToken As Int64 = &H3C '60 (indexed_trilist)
                                            ' Each primitive's stream is its prim_state_idx token
                                            ' followed by its indexed_trilist token, so c must
                                            ' already hold the state token here.
                                            appendBytes(c, writeByteToken(indexedTriListToken, g, -1, ""))
                                            'Add the new string to the return() string
                                            appendBytes(b, c)
                                        Next
                                        ' The token id 0x35 marks the whole primitives block.
                                        Const primitivesToken As UInt32 = &H35 '53
                                        'Add the h value
                                        Return writeByteToken(primitivesToken, b, count * 2, "")
                                    End Get
                                End Property

                                ''' <summary>
                                ''' Only prim_state_idx and the three arrays are written out. The
                                ''' vertex positions and normals themselves are kept elsewhere.
                                ''' </summary>
                                Structure tsPrimitive 'tsTRILIST
                                    Dim prim_state_idx As Integer
                                    'Indexes IDs are not persistent between shape files, they are unique per file. They must be converted to text to be used between files.
                                    ''List of vertices in the tri-mesh, the count is available via .vertices
                                    Dim vertex_idxs() As tsVertexIdxs  'the VERTice IDentifiers for each individual vertex in the mesh
                                    ''List of normals in the shape file, the count is available via .faces
                                    Dim normal_idxs() As Integer
                                    ''List of flags in the shape file, one per face
                                    Dim flags() As Long
                                    ''' <summary>
                                    ''' Each call adds one triangle: three vertex entries plus one
                                    ''' normal and one flag. If only this method fills the arrays,
                                    ''' vertices stays three times faces. After two calls, vertices
                                    ''' is 6 and faces is 2.
                                    ''' </summary>
                                    Public Function add(ByVal vertexSet As Integer, ByVal vertexIdx1 As Integer, ByVal vertexIdx2 As Integer, _
                                                        ByVal vertexIdx3 As Integer, ByVal normalIdx As Integer, Optional ByVal flag As Long = 0)
                                        'Add the three (tri) points to the next array elements
                                        Dim v As Integer = vertices
                                        Dim n As Integer = faces
                                        ' This grows the array by exactly three elements, indices
                                        ' v to v+2. v was read before the resize, so it points at
                                        ' the first new slot.
                                        ReDim Preserve vertex_idxs(v + 2)
                                        ' vertexSet is stored per index, but only vertexIdx is
                                        ' written by getText and getbytes.
                                        vertex_idxs(v).vertexSet = vertexSet
                                        vertex_idxs(v + 1).vertexSet = vertexSet
                                        vertex_idxs(v + 2).vertexSet = vertexSet
                                        vertex_idxs(v).vertexIdx = vertexIdx1
                                        vertex_idxs(v + 1).vertexIdx = vertexIdx2
                                        vertex_idxs(v + 2).vertexIdx = vertexIdx3

                                        ' normal_idxs and flags grow together, so faces, which is
                                        ' read from normal_idxs, is also the flag count.
                                        ReDim Preserve normal_idxs(n)
                                        normal_idxs(n) = normalIdx

                                        ReDim Preserve flags(n)
                                        flags(n) = flag
                                    End Function
                                    ''' <summary>
                                    ''' There is no declared type, so with Option Strict Off this
                                    ''' returns Object holding an Integer.
                                    ''' </summary>
                                    Public ReadOnly Property vertices()

                                        Get
                                            'Number of vertex indices in the primitive
                                            Try
                                                ' This returns 0 for an array that was never
                                                ' dimensioned, so the write loops skip it.
                                                Return vertex_idxs.Length()
                                            Catch
                                                'Array not dimensioned yet
                                                Return 0
                                            End Try
                                        End Get
                                    End Property
                                    Public ReadOnly Property faces()
                                        Get
                                            'Number of normals (faces) in the primitive
                                            Try
                                                ' This returns 0 for an array that was never
                                                ' dimensioned. This property is also the count used
                                                ' for the flags.
                                                Return normal_idxs.Length()
                                            Catch
                                                'Array not dimensioned yet
                                                Return 0
                                            End Try
                                        End Get
                                    End Property
                                    ''' <summary>
                                    ''' A pair of set and index. Only vertexIdx reaches the file
                                    ''' output here.
                                    ''' </summary>
                                    Structure tsVertexIdxs ': tsVertexIdx
                                        'vertex_idxs(:TokenID):Integer (0..((n-2)*2)+1, where n = indexSize)
                                        Dim vertexSet As Integer
                                        Dim vertexIdx As Integer
                                    End Structure
                                End Structure
                            End Structure

                        End Structure

                    End Structure

                End Structure

            End Structure

        End Structure

        Structure tsMaterial 'written from combination of shape_m.dat, shape_0.dat
            'tsMaterial(:TokenID):Integer


            'In common functions:
            'material_name (:TokenID):Integer (:TokenID)
            'shor_name(:TokenID):Integer (:TokenID)
            'Unknown1 (common function with unknowns)(:TokenID):Integer (:TokenID)
            'Unknown2 (common function with unknowns)(:TokenID):Integer()

            Dim name As String 'name in material.mat
            Dim shader As String 'shader in material.mat
            Dim filter As String 'shader filter option
            Dim image As String 'image file name in shape file or material.mat
            Dim lightMat As tsLightMats.tsLightMat
            Dim lightMatIdx As Integer
            Dim lightCfg As tsLightModelCfgs.tsLightModelCfg
            Dim mipMapLodBias As Single
            Dim atm As Integer
            Dim zbm As Integer
            ''' <summary>
            ''' This is held outside the file fields, so it is not written as part of the material
            ''' record.
            ''' </summary>
            Friend shaderIdx As Integer 'can not be part of the file structure as we want to preserve the user re-arrangement of shaders for easier work.
            Friend filterIdx As Integer 'index to a filter
            Friend imageIdx As Integer 'we use an index to speed up the processing.
            Friend lightCfgIdx As Integer
            Friend textureIdx As Integer 'index to imageNames in tsShape
        End Structure

        ''' <summary>
        ''' The origin and angle fields are translation x, y, z and rotation x, y, z, in that order.
        ''' </summary>
        Structure tsObject 'This is the structure as it is in the tsShape structure

            'tsObject(:TokenID):Integer

            Dim name As String 'name=tsName(same name is also in the subObject as you can have more than one object with the same name)
            Dim subObjectId As Int64 '-1 according to MSTS files (subObject id not used)
            Dim parent As String 'parent object name
            'hierarchy (:TokenID):Integer
            Dim origin_x As Single
            Dim origin_y As Single
            Dim origin_z As Single
            'origin (:TokenID):Single, translation coords: x, y, z
            Dim origin_rx As Single
            Dim origin_ry As Single
            Dim origin_rz As Single
            'angles (:TokenID):Single, rotation coords: x, y, z


            Friend matrixIdx As Integer
            Dim faces As tsObjFaces
            'faces used in the separation of *.s files to subObj.obj per face.
        End Structure

    End Structure


    ''' <summary>
    ''' The four fields follow the four singles of vol_sphere in order: x, y, z, radius.
    ''' </summary>
    Structure volume 'common class based
        Dim x As Single
        Dim y As Single
        Dim z As Single
        Dim radius As Single
        'vol_sphere (:TokenID):Single(4)
    End Structure
End Class
