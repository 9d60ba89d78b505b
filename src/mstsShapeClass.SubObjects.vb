' Builds and serialises the sub-object records of a shape's distance level: a list of sub-objects
' keyed by id, each holding geometry info, shaders, light configs, vertex sets and primitives.
' addFaces turns one source object's triangles into that data, registering shared items such as
' points, normals, UV points, names, states and matrices in the shape-wide collections and keeping
' only their indices in the sub-object. getBounds derives a centre and radius from the resulting
' vertices and writes them into the volume and sort vector entries that tsSubObjects.add
' allocated. getText renders the nested text form and getBytes the token-wrapped binary form; both
' walk the same children in the same order, so the two outputs stay parallel. tsHierarchy.getBytes
' emits each matrix's parent index.
Option Strict Off
Option Explicit On
Partial Class mstsShapeClass

    Partial Structure tsShape

        Partial Structure tsLodControls

            Partial Structure tsLodControl

                Partial Structure tsDistanceLevels

                    Partial Structure tsDistanceLevel

                        Partial Structure tsDistanceLevelHeader

                            Partial Structure tsHierarchy

                                ''' <summary>
                                ''' This assemble the bytes data correctly to write
                                ''' </summary>
                                ''' <value></value>
                                ''' <returns></returns>
                                ''' <remarks></remarks>
                                Public ReadOnly Property getBytes() As Byte()
                                    Get
                                        ' The payload starts with the matrix count as an unsigned
                                        ' 32-bit value, followed by one parent index per matrix in
                                        ' matrix order, so a reader can pair entry i with matrix
                                        ' i. Example: three matrices whose parents are -1, 0, 0
                                        ' give four values: 3, then the three parents.
                                        Dim result As Byte() = uint32ToBytes(matrices.count)
                                        For i As Integer = 0 To matrices.count - 1
                                            appendBytes(result, uint32ToBytes(matrices.matrix(i).parent))
                                        Next
                                        ' Wrapped as token 67 with -1 as the count argument,
                                        ' unlike tsSubObjects.getBytes, which passes its element
                                        ' count.
                                        Return writeByteToken(67, result, -1, "")
                                    End Get
                                End Property

                            End Structure

                        End Structure

                        Partial Structure tsSubObjects

                            ''' <summary>
                            ''' Growable array of sub-objects. It stays Nothing until the first add,
                            ''' and count treats that state as empty.
                            ''' </summary>
                            Public sub_object() As tsSubObject


                            ''' <summary>
                            ''' Check if the index of a given lod/sub_object is available
                            ''' </summary>
                            ''' <value></value>
                            ''' <remarks></remarks>
                            Public ReadOnly Property exists(ByVal subObjectId As Object) As Object

                                Get
                                    ' A linear search by sub_object_id, not by array position. The
                                    ' Boolean is returned boxed because the property is typed
                                    ' Object, and the comparison is late-bound under Option Strict
                                    ' Off.
                                    For i As Integer = 0 To count - 1
                                        If sub_object(i).sub_object_id = subObjectId Then Return True
                                    Next

                                    Return False
                                End Get
                            End Property

                            Public ReadOnly Property count() As Object
                                Get
                                    ' UBound raises an error on a Nothing array. The Catch turns
                                    ' that into 0, so an empty list needs no separate check by
                                    ' callers such as add, exists, getText and getBytes.
                                    Try
                                        Return UBound(sub_object) + 1
                                    Catch
                                        Return 0
                                    End Try
                                End Get
                            End Property

                            ''' <summary>
                            ''' Returns the array position of the sub-object with this id and
                            ''' creates it on first request, so repeated calls with one id never
                            ''' duplicate an entry. Example: with two sub-objects holding ids 0 and
                            ''' 3, add(3) returns 1 and changes nothing, while add(5) grows the
                            ''' array to three entries and returns 2.
                            ''' </summary>
                            Public Function add(ByVal sub_object_id As Integer) As Integer
                                Dim c As Integer = count
                                Dim i As Integer = 0
                                Dim volIdx As Integer
                                Dim srtVecIdx As Integer

                                For i = 0 To c - 1
                                    If sub_object(i).sub_object_id = sub_object_id Then
                                        Return i
                                    End If
                                Next i

                                ' ReDim Preserve grows the array by one slot and keeps the
                                ' existing entries. The new slot starts with default field values,
                                ' so alpha begins False and the child collections are empty.
                                ReDim Preserve sub_object(c)
                                ' Each new sub-object gets its own volume and sort vector entry.
                                ' Their indices are stored so getBounds can later write the
                                ' computed centre and radius into them.
                                volIdx = volumes.add
                                srtVecIdx = sort_vectors.add

                                sub_object(c).sub_object_id = sub_object_id
                                sub_object(c).volidx = volIdx
                                sub_object(c).srtvecidx = srtVecIdx
                                ' New sub-objects start with one texture coordinate set and no
                                ' specular. These values drive the header flags that getText and
                                ' getBytes write.
                                sub_object(c).numtex = 1
                                sub_object(c).specular = False

                                Return c
                            End Function

                            ''' <summary>
                            ''' Iterate through the data to give a complete string
                            ''' </summary>
                            ''' <param name="n"></param>
                            ''' <value></value>
                            ''' <returns></returns>
                            ''' <remarks></remarks>
                            Default Public ReadOnly Property getText(ByVal n As Integer) As Object
                                Get
                                    ' Output shape: "sub_objects ( N", then a line break, then
                                    ' each child one indent deeper, then the closing parenthesis
                                    ' on its own indented line. With N = 0 it collapses to
                                    ' "sub_objects ( 0 )" on a single line.
                                    Dim result As String
                                    result = indent(n) & "sub_objects ( " & count

                                    If count > 0 Then
                                        result = result & Chr(13) & Chr(10)
                                    Else
                                        result = result & " "
                                    End If

                                    For i As Integer = 0 To count - 1
                                        result = result & sub_object(i).getText(n + 1)
                                    Next

                                    If count > 0 Then
                                        result = result & indent(n)
                                    End If

                                    result = result & ")" & Chr(13) & Chr(10)

                                    Return result
                                End Get
                            End Property

                            ''' <summary>
                            ''' This assemble the bytes data correctly to write
                            ''' </summary>
                            ''' <value></value>
                            ''' <returns></returns>
                            ''' <remarks></remarks>
                            Public ReadOnly Property getBytes() As Byte()
                                Get
                                    ' result is built up only by appendBytes in the loop. With no
                                    ' sub-objects it reaches writeByteToken without ever being
                                    ' assigned.
                                    Dim result As Byte()

                                    For i As Integer = 0 To count - 1
                                        appendBytes(result, sub_object(i).getBytes)
                                    Next

                                    ' Token 38 carries the element count, unlike the nested
                                    ' sub_object token 39, which passes -1.
                                    Return writeByteToken(38, result, count, "")
                                End Get
                            End Property

                            Partial Structure tsSubObject
                                ''' <summary>
                                ''' Key used by add and exists to find this entry. getText and
                                ''' getBytes also emit it at the end of the header, and only an id
                                ''' above 0 lets the alpha flag through.
                                ''' </summary>
                                Public sub_object_id As Long
                                ''' <summary>
                                ''' Index into the shape's volumes collection. tsSubObjects.add sets
                                ''' it and getBounds fills the entry; srtvecidx below plays the same
                                ''' role for sort_vectors.
                                ''' </summary>
                                Public volidx As Long
                                Public srtvecidx As Long
                                ''' <summary>
                                ''' Number of texture coordinate sets. getText and getBytes add the
                                ''' D3DFVF_TEX constant for values 1 to 8 and add nothing for any
                                ''' other value.
                                ''' </summary>
                                Public numtex As Byte
                                ''' <summary>
                                ''' Set by addFaces when a material's light material index is -6 or
                                ''' -7. While it is False, the header flags include 1024.
                                ''' </summary>
                                Public specular As Boolean
                                ''' <summary>
                                ''' Set by addFaces for the BlendATexDiff and BlendATex shaders and
                                ''' never cleared there, so one such material marks the whole
                                ''' sub-object.
                                ''' </summary>
                                Public alpha As Boolean
                                Public geometry_info As tsGeoInfo
                                Public subobject_shaders As tsSubObjectShaders
                                Public subobject_light_cfgs As tsSubobjectLightCfgs
                                Public vertices As tsVertices
                                Public primitives As tsPrimitives


                                ''' <summary>
                                ''' Add a matrix and a geometry node referring to it
                                ''' </summary>
                                ''' <param name="matrix"></param>
                                ''' <returns></returns>
                                ''' <remarks></remarks>
                                Public Function addMatrix(ByVal matrix As tsMatrix) As Integer
                                    ' matrices.add supplies the new matrix's index, which becomes
                                    ' the matrix of a new geometry node. The value returned is
                                    ' what geometry_nodes.add returns, not the matrix index.
                                    Return geometry_info.geometry_nodes.add(matrices.add(matrix))
                                End Function

                                ''' <summary>
                                ''' Total number of faces of all geometry nodes
                                ''' </summary>
                                ''' <remarks></remarks>
                                Public ReadOnly Property faces() As Integer
                                    Get
                                        ' Sums faceCount over every geometry node; addFaces
                                        ' records one face on its node per triangle through
                                        ' addFace.
                                        Dim result As Integer = 0
                                        Dim i As Integer
                                        For i = 0 To geometry_info.geometry_nodes.count - 1
                                            result = result + geometry_info.geometry_nodes.geometry_node(i).faceCount
                                        Next i
                                        ' Assigning to the property name sets the value the getter
                                        ' returns.
                                        faces = result
                                    End Get
                                End Property


                                ''' <summary>
                                ''' Compute the bounds of a sub_object
                                ''' </summary>
                                ''' <returns></returns>
                                ''' <remarks></remarks>
                                Public Function getBounds() As volume
                                    ' Computes an axis-aligned box over every vertex of every
                                    ' vertex set, then uses its per-axis midpoint as the centre
                                    ' and the farthest vertex from it as the radius.
                                    Dim result As volume
                                    Dim maxBound As volume
                                    Dim minBound As volume

                                    ' Min starts at the largest Single and max at the most
                                    ' negative one, so the first vertex replaces both. With no
                                    ' vertices they stay there, each sum is 0, and the centre
                                    ' comes out at the origin with radius 0.
                                    minBound.x = 3.4028235E+38
                                    minBound.y = 3.4028235E+38
                                    minBound.z = 3.4028235E+38
                                    maxBound.x = -3.4028235E+38
                                    maxBound.y = -3.4028235E+38
                                    maxBound.z = -3.4028235E+38
                                    result.x = 0
                                    result.y = 0
                                    result.z = 0

                                    For i As Integer = 0 To vertices.vertexSets.count - 1
                                        For j As Integer = 0 To vertices.vertexSets.vertexSet(i).vertices.count - 1
                                            ' A vertex position is its point plus only the
                                            ' translation part (m41, m42, m43) of its matrix. The
                                            ' rotation and scale parts of that matrix are not
                                            ' applied here.
                                            Dim pt As tsPoint = points.getPoint(vertices.vertexSets.vertexSet(i).vertices.vertex(j).pointIdx)
                                            Dim x = pt.x + matrices.matrix(vertices.vertexSets.vertexSet(i).vertices.vertex(j).matrixIdx).m41
                                            Dim y = pt.y + matrices.matrix(vertices.vertexSets.vertexSet(i).vertices.vertex(j).matrixIdx).m42
                                            Dim z = pt.z + matrices.matrix(vertices.vertexSets.vertexSet(i).vertices.vertex(j).matrixIdx).m43
                                            If x < minBound.x Then minBound.x = x
                                            If y < minBound.y Then minBound.y = y
                                            If z < minBound.z Then minBound.z = z
                                            If x > maxBound.x Then maxBound.x = x
                                            If y > maxBound.y Then maxBound.y = y
                                            If z > maxBound.z Then maxBound.z = z
                                        Next
                                    Next

                                    ' The centre is the midpoint of the box on each axis, rounded
                                    ' to four decimals. Example: x values ranging from -1 to 3
                                    ' give (3 + -1) / 2 = 1.
                                    result.x = Math.Round((maxBound.x + minBound.x) / 2, 4)
                                    result.y = Math.Round((maxBound.y + minBound.y) / 2, 4)
                                    result.z = Math.Round((maxBound.z + minBound.z) / 2, 4)

                                    ' Side effect: the centre is written into this sub-object's
                                    ' volume and sort vector entries, so callers do not store it
                                    ' themselves. volidx and srtvecidx must therefore already
                                    ' point at existing entries.
                                    volumes.volume(CInt(volIdx)).x = result.x
                                    volumes.volume(CInt(volIdx)).y = result.y
                                    volumes.volume(CInt(volIdx)).z = result.z
                                    sort_vectors.vector(CInt(srtvecidx)).x = result.x
                                    sort_vectors.vector(CInt(srtvecidx)).y = result.y
                                    sort_vectors.vector(CInt(srtvecidx)).Z = result.Z

                                    Dim radius As Single = 0
                                    ' A second pass measures the largest distance from the rounded
                                    ' centre, using the same translated positions. Continuing the
                                    ' example, a vertex at (3, 0, 0) with centre (1, 0, 0) gives r
                                    ' = 2.
                                    For i As Integer = 0 To vertices.vertexSets.count - 1
                                        For j As Integer = 0 To vertices.vertexSets.vertexSet(i).vertices.count - 1
                                            Dim pt As tsPoint = points.getPoint(vertices.vertexSets.vertexSet(i).vertices.vertex(j).pointIdx)
                                            Dim x As Single = pt.x - result.x + matrices.matrix(vertices.vertexSets.vertexSet(i).vertices.vertex(j).matrixIdx).m41
                                            Dim y As Single = pt.y - result.y + matrices.matrix(vertices.vertexSets.vertexSet(i).vertices.vertex(j).matrixIdx).m42
                                            Dim z As Single = pt.z - result.z + matrices.matrix(vertices.vertexSets.vertexSet(i).vertices.vertex(j).matrixIdx).m43
                                            Dim r As Single = Math.Sqrt((x ^ 2) + (y ^ 2) + (z ^ 2))
                                            If r > radius Then
                                                radius = r
                                            End If
                                        Next
                                    Next
                                    ' The stored volume radius is rounded to four decimals, while
                                    ' the returned result keeps the unrounded value.
                                    volumes.volume(CInt(volIdx)).radius = Math.Round(radius, 4)
                                    result.radius = radius
                                    getBounds = result
                                End Function

                                ''' <summary>
                                ''' Add faces to a geometry node.
                                ''' Check if the value given is not shared by another type (-1 etc.)
                                ''' </summary>
                                ''' <param name="objIdx">Faces.objIdx value</param>
                                ''' <param name="lod">lod index</param>
                                ''' <returns>1 = but trying to get a shared value (-1)
                                ''' 2 = object is nothing
                                ''' 4 = parent not found.
                                ''' else 0</returns>
                                ''' <remarks></remarks>
                                Public Function addFaces(ByVal objIdx As String, ByVal lod As Integer) As Integer
                                    ' Converts every triangle of one source object in the given
                                    ' lod into a new geometry node. It produces smoothed vertex
                                    ' normals, registered points, normals and UV points, and a
                                    ' vertex set plus primitive for each run of faces sharing a
                                    ' material. Early exits return 1, 2 or 4; otherwise it returns
                                    ' result, which nothing assigns, so 0.
                                    Dim result As Integer
                                    ' objIdx arrives as a String and is compared and converted
                                    ' numerically under Option Strict Off. A value of -1 is
                                    ' rejected here, before it can be used as an array index.
                                    If objIdx = -1 Then Return 1

                                    ' The source object is looked up by its position in the lod's
                                    ' object list.
                                    Dim srcObj As tsObject = objects.lods.lod(lod).objects.obj(CInt(objIdx))


                                    Dim tLightCfgIdx As tsPrimStates.tsIndex
                                    Dim tTexIdx As tsPrimStates.tsIndex
                                    Dim tZBufState As tsPrimStates.tsIndex
                                    Dim tABufState As tsPrimStates.tsIndex
                                    Dim i As Integer
                                    Dim j As Integer
                                    Dim primIdx As Integer
                                    Dim shader_name_idx As Integer
                                    Dim texture_filter_name_idx As Integer
                                    Dim image_name_idx As Integer
                                    Dim texture_idx As Integer
                                    Dim light_model_idx As Integer
                                    Dim light_material_idx As Integer
                                    Dim vtx_state_idx As Integer
                                    Dim prim_state_idx As Integer
                                    Dim normIdx As Integer
                                    Dim v1PointIdx As Integer
                                    Dim v2PointIdx As Integer
                                    Dim v3PointIdx As Integer
                                    Dim v1NormIdx As Integer
                                    Dim v2NormIdx As Integer
                                    Dim v3NormIdx As Integer
                                    Dim vtxSetIdx As Integer
                                    Dim s As Single
                                    Dim v1 As vertex
                                    Dim v2 As vertex
                                    Dim v3 As vertex
                                    Dim v1UvPoints As _uvPoints
                                    Dim v2UvPoints As _uvPoints
                                    Dim v3UvPoints As _uvPoints
                                    Dim v1Idx As Integer
                                    Dim v2Idx As Integer
                                    Dim v3Idx As Integer
                                    Dim gN As Integer
                                    Dim u As Integer
                                    Dim matrixIndex As Integer
                                    Dim face2 As tsObjFace
                                    Dim face1 As tsObjFace
                                    Dim lastMaterialIdx As Integer
                                    Dim objMat As tsMaterial
                                    Dim parentIdx As Integer

                                    ' An unnamed object returns 2 before any matrix, node or data
                                    ' is created.
                                    If srcObj.name = vbNullString Then Return 2

                                    'get idx of the parent object in the lod
                                    parentIdx = 0 'root
                                    If srcObj.parent <> vbNullString Then
                                        parentIdx = objects.lods.lod(lod).objects.getIdxByName(srcObj.parent)
                                    End If
                                    ' Returns 4 when a named parent is not found in the lod.
                                    ' Nothing has been added to the shape at this point either.
                                    If parentIdx = -1 Then Return 4

                                    matrixIndex = -1

                                    'if has already a matrixIdx, then use
                                    'else create new one
                                    If srcObj.matrixIdx = -1 Then
                                        ' The new matrix is built from the object's name, its
                                        ' parent's index in the lod and its origin. update then
                                        ' stores the index on the object by name, so a later call
                                        ' for the same object reuses it instead of adding another
                                        ' matrix.
                                        matrixIndex = matrices.addMatrix(srcObj.name,
                                                                         objects.lods.lod(lod).objects.getIdxByName(srcObj.parent),
                                                                         srcObj.origin_x,
                                                                         srcObj.origin_y,
                                                                         srcObj.origin_z)
                                        objects.lods.lod(lod).objects.update(srcObj.name, matrixIndex)
                                    Else
                                        matrixIndex = srcObj.matrixIdx
                                    End If

                                    ' Each call adds one geometry node tied to the matrix. Every
                                    ' triangle added below is linked to this node.
                                    gN = geometry_info.geometry_nodes.add(matrixIndex)

                                    'set initial values
                                    shader_name_idx = -1
                                    ' These indices start at -1 and only take real values once the
                                    ' material block below runs for a face.
                                    texture_filter_name_idx = -1
                                    texture_idx = -1
                                    image_name_idx = -1
                                    light_model_idx = -1
                                    light_material_idx = -1
                                    vtx_state_idx = -1
                                    primIdx = -1
                                    tLightCfgIdx = New tsPrimStates.tsIndex
                                    tTexIdx = New tsPrimStates.tsIndex
                                    tZBufState = New tsPrimStates.tsIndex
                                    tABufState = New tsPrimStates.tsIndex

                                    objMat = New tsMaterial
                                    ' Starting at -1 makes the material block run for the first
                                    ' face, which creates the vertex set and primitive that later
                                    ' faces with the same material reuse.
                                    lastMaterialIdx = -1
                                    vtxSetIdx = -1
                                    face2 = New tsObjFace
                                    face1 = New tsObjFace

                                    ' Link faces to vertices.
                                    For j = 0 To srcObj.faces.count - 1

                                        'store normals
                                        If Not (srcObj.faces.face(j).isFaceNormalSet) Then
                                            ' A face normal is computed only when it has not been
                                            ' set already; the inner loop applies the same rule to
                                            ' the faces it reads.
                                            srcObj.faces.face(j).calcNormal
                                        End If

                                        ' face2 is the face being emitted. A smoothed face resets
                                        ' its vertex normals to zero so the inner loop can
                                        ' accumulate them, while an unsmoothed face takes the face
                                        ' normal at every corner.
                                        face2 = srcObj.faces.face(j)
                                        If face2.smoothGroup <> 0 Then
                                            face2.vertex1.normal.clear()
                                            face2.vertex2.normal.clear()
                                            face2.vertex3.normal.clear()
                                        Else
                                            'set normal to face normal if not smooth shaded
                                            face2.setVertexNormalsToFaceNormal()
                                        End If

                                        ' This inner loop over all faces, including face j itself,
                                        ' makes the pass quadratic in face count. For each corner
                                        ' of face2, the normal of every face in the same nonzero
                                        ' smoothing group that has an equal vertex is added.
                                        ' Example: a corner shared by two group-1 faces with
                                        ' normals (0,0,1) and (1,0,0) sums to (1,0,1).
                                        For i = 0 To srcObj.faces.count - 1
                                            'store normals
                                            If Not (srcObj.faces.face(i).isFaceNormalSet) Then
                                                srcObj.faces.face(i).calcNormal()
                                            End If
                                            face1 = srcObj.faces.face(i)

                                            ' Group 0 never matches here, so unsmoothed faces keep
                                            ' the face normal assigned above.
                                            If face2.smoothGroup = face1.smoothGroup And (face2.smoothGroup <> 0) And (face1.smoothGroup <> 0) Then
                                                If face2.vertex1.isEqualTo(face1.vertex1) Or face2.vertex1.isEqualTo(face1.vertex2) Or face2.vertex1.isEqualTo(face1.vertex3) Then
                                                    face2.vertex1.normal.add(face1.normal)
                                                End If
                                                If face2.vertex2.isEqualTo(face1.vertex1) Or face2.vertex2.isEqualTo(face1.vertex2) Or face2.vertex2.isEqualTo(face1.vertex3) Then
                                                    face2.vertex2.normal.add(face1.normal)
                                                End If
                                                If face2.vertex3.isEqualTo(face1.vertex1) Or face2.vertex3.isEqualTo(face1.vertex2) Or face2.vertex3.isEqualTo(face1.vertex3) Then
                                                    face2.vertex3.normal.add(face1.normal)
                                                End If
                                            End If
                                        Next i

                                        ' The face normal is registered on its own, and its index
                                        ' is passed with the triangle when it is added to the
                                        ' primitive.
                                        normIdx = normals.add(face2.normal)
                                        'get vertex data

                                        v1 = face2.vertex1
                                        v2 = face2.vertex2
                                        v3 = face2.vertex3

                                        ' Each corner normal is scaled to unit length by dividing
                                        ' by its Euclidean length. The summed example (1,0,1) has
                                        ' length about 1.4142 and becomes about (0.7071, 0,
                                        ' 0.7071).
                                        s = Math.Sqrt(v1.normal.nx ^ 2 +
                                                      v1.normal.ny ^ 2 +
                                                      v1.normal.nz ^ 2)

                                        v1.normal.divide(s)

                                        s = Math.Sqrt(v2.normal.nx ^ 2 +
                                                  v2.normal.ny ^ 2 +
                                                  v2.normal.nz ^ 2)
                                        v2.normal.divide(s)

                                        s = Math.Sqrt(v3.normal.nx ^ 2 +
                                                      v3.normal.ny ^ 2 +
                                                      v3.normal.nz ^ 2)
                                        v3.normal.divide(s)


                                        ' Each UV pair of a corner is registered in the shape-wide
                                        ' uvpoints list. The returned indices are collected per
                                        ' corner, one for each texture coordinate set on that
                                        ' vertex.
                                        v1UvPoints = New _uvPoints
                                        u = 0
                                        For u = 0 To face2.vertex1.uvcount - 1
                                            v1UvPoints.add(uvpoints.addUvPoint(face2.vertex1.uv(u).u,
                                                                               face2.vertex1.uv(u).v))

                                        Next u

                                        v2UvPoints = New _uvPoints
                                        For u = 0 To face2.vertex2.uvcount - 1
                                            v2UvPoints.add(uvpoints.addUvPoint(face2.vertex2.uv(u).u,
                                                                               face2.vertex2.uv(u).v))
                                        Next u

                                        v3UvPoints = New _uvPoints
                                        For u = 0 To face2.vertex3.uvcount - 1
                                            v3UvPoints.add(uvpoints.addUvPoint(face2.vertex3.uv(u).u,
                                                                               face2.vertex3.uv(u).v))
                                        Next u

                                        ' The material block runs only when the material differs
                                        ' from the previous face's. Consecutive faces with one
                                        ' material therefore share a vertex set and primitive,
                                        ' while switching back to an earlier material after a
                                        ' different one starts a new set and primitive.
                                        If face2.materialIdx <> lastMaterialIdx Then

                                            objMat = materials.material(face2.materialIdx)

                                            ' alpha and specular are fields of this sub-object, so
                                            ' these flags cover everything in it and are only ever
                                            ' set to True here.
                                            If objMat.shader = "BlendATexDiff" Or
                                               objMat.shader = "BlendATex" Then
                                                alpha = True
                                            End If

                                            If objMat.lightMatIdx = -6 Or
                                                objMat.lightMatIdx = -7 Then
                                                specular = True
                                            End If

                                            ' Shader, filter, image and texture indices are cached
                                            ' back on the shared material entry. Each is
                                            ' registered once across every call that uses the
                                            ' material, and -1 means not yet registered.
                                            shader_name_idx = objMat.shaderIdx
                                            If shader_name_idx = -1 Then
                                                shader_name_idx = shader_names.add(objMat.shader)
                                                materials.material(face2.materialIdx).shaderIdx = shader_name_idx
                                            End If

                                            texture_filter_name_idx = objMat.filterIdx
                                            If texture_filter_name_idx = -1 Then
                                                texture_filter_name_idx = texture_filter_names.add(objMat.filter)
                                                materials.material(face2.materialIdx).filterIdx = texture_filter_name_idx
                                            End If

                                            image_name_idx = objMat.imageIdx
                                            If image_name_idx = -1 Then
                                                image_name_idx = images.add(objMat.image)
                                                materials.material(face2.materialIdx).imageIdx = image_name_idx
                                            End If

                                            texture_idx = objMat.textureIdx
                                            If texture_idx = -1 Then
                                                ' The texture is built from the image and filter
                                                ' indices resolved just above, so those two must be
                                                ' settled first.
                                                texture_idx = textures.add(image_name_idx,
                                                                           texture_filter_name_idx,
                                                                           objMat.mipMapLodBias,
                                                                           -16777216)
                                                materials.material(face2.materialIdx).textureIdx = texture_idx
                                            End If

                                            ' A light model config is added on every material
                                            ' change; unlike the indices above, no index is cached
                                            ' for it.
                                            light_model_idx = light_model_cfgs.add(objMat.lightCfg)

                                            ' Only non-negative light material indices are
                                            ' registered. Negative values such as -6 or -7 pass
                                            ' through unchanged as the vertex state's light
                                            ' material value.
                                            light_material_idx = objMat.lightMatIdx
                                            If light_material_idx >= 0 Then
                                                light_material_idx = light_materials.add(objMat.lightMat)
                                            End If

                                            ' The shader and light config indices are appended to
                                            ' this sub-object's own lists once per material
                                            ' change.
                                            subobject_shaders.add(shader_name_idx)
                                            subobject_light_cfgs.add(light_model_idx)

                                            ' The vertex state, vertex set and geometry node link
                                            ' must be created before any vertex is added. Vertices
                                            ' are appended to set vtxSetIdx, which only gets a
                                            ' value inside this block.
                                            vtx_state_idx = vtx_states.add(matrixIndex, light_material_idx, light_model_idx, 0, 2, Nothing)

                                            'load vertices
                                            vtxSetIdx = vertices.vertexSets.add(vtx_state_idx)
                                            geometry_info.geometry_nodes.geometry_node(gN).addVtxSet(vtxSetIdx)

                                            ' The index lists are cleared and refilled so that
                                            ' each prim state receives only the current material's
                                            ' values.
                                            tLightCfgIdx.clear()
                                            tLightCfgIdx.add(light_model_idx)

                                            tTexIdx.clear()
                                            tTexIdx.add(texture_idx)

                                            tZBufState.clear()
                                            tZBufState.add(objMat.zbm)
                                            tABufState.clear()
                                            tABufState.add(objMat.atm)

                                            ' The prim state combines the material name, shader,
                                            ' texture, vertex state, alpha and z-buffer modes, and
                                            ' light config. The primitive made from it is then
                                            ' linked to the geometry node.
                                            prim_state_idx = prim_states.add(objMat.name, shader_name_idx, tTexIdx, 0, vtx_state_idx, tABufState, tLightCfgIdx, tZBufState, 0)

                                            primIdx = primitives.add(prim_state_idx)
                                            geometry_info.geometry_nodes.geometry_node(gN).addPrimitive(primIdx)
                                        End If

                                        ' Each corner adds a point, its unit normal and a vertex
                                        ' in the current vertex set. The vertex carries the
                                        ' matrix, primitive, point, normal and UV indices and the
                                        ' smoothing group, and the returned vertex indices
                                        ' identify the triangle.
                                        v1PointIdx = points.addPoint(v1.x, v1.y, v1.z)
                                        v1NormIdx = normals.add(v1.normal)
                                        v1Idx = vertices.vertexSets.vertexSet(vtxSetIdx).vertices.add(matrixIndex, primIdx, v1PointIdx, v1NormIdx, v1UvPoints, face2.smoothGroup, 0, -6908266, -8355712)

                                        v2PointIdx = points.addPoint(v2.x, v2.y, v2.z)
                                        v2NormIdx = normals.add(v2.normal)

                                        v2Idx = vertices.vertexSets.vertexSet(vtxSetIdx).vertices.add(matrixIndex, primIdx, v2PointIdx, v2NormIdx, v2UvPoints, face2.smoothGroup, 0, -6908266, -8355712)

                                        v3PointIdx = points.addPoint(v3.x, v3.y, v3.z)
                                        v3NormIdx = normals.add(v3.normal)
                                        v3Idx = vertices.vertexSets.vertexSet(vtxSetIdx).vertices.add(matrixIndex,
                                                                                                     primIdx,
                                                                                                     v3PointIdx,
                                                                                                     v3NormIdx,
                                                                                                     v3UvPoints,
                                                                                                     face2.smoothGroup,
                                                                                                     0,
                                                                                                     -6908266,
                                                                                                     -8355712)


                                        'make face here
                                        primitives.primitive(primIdx).add(vtxSetIdx, v1Idx, v2Idx, v3Idx, normIdx, 0)
                                        ' After the triangle is added to the primitive, using its
                                        ' three vertex indices within vtxSetIdx and the face
                                        ' normal index, one face is recorded on the geometry node
                                        ' for the faces property.
                                        geometry_info.geometry_nodes.geometry_node(gN).addFace()

                                        ' Remembered so that the next face re-enters the material
                                        ' block only when its material changes.
                                        lastMaterialIdx = face2.materialIdx
                                    Next j

                                    ' result is never assigned in this method, so a conversion
                                    ' that reaches this point returns 0.
                                    Return result
                                End Function

                                ''' <summary>
                                ''' Iterate through the data to give a complete string
                                ''' </summary>
                                ''' <param name="n"></param>
                                ''' <value></value>
                                ''' <returns></returns>
                                ''' <remarks></remarks>
                                Default Public ReadOnly Property getText(ByVal n As Integer) As Object
                                    Get
                                        ' The header flags are 1024 when not specular, plus 256
                                        ' when alpha is set and sub_object_id is above 0. Example:
                                        ' a non-specular alpha sub-object with id 1 gets 1024 +
                                        ' 256 = 1280, while sub-object 0 never gets 256.
                                        Dim dstVtxFlags As Long
                                        Dim flags As Long = 0
                                        If Not specular Then
                                            flags = flags Or 1024
                                        End If
                                        If alpha And sub_object_id > 0 Then
                                            flags = flags + 256
                                        End If
                                        Dim srcVtxFlags As Long
                                        Dim result As String = indent(n) & "sub_object (" & vbCrLf
                                        ' The source vertex flags are fixed. The destination flags
                                        ' add the constant that matches numtex, which is 1 for
                                        ' sub-objects created by tsSubObjects.add.
                                        srcVtxFlags = 466
                                        dstVtxFlags = 196
                                        If numtex = 1 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX1
                                        End If
                                        If numtex = 2 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX2
                                        End If
                                        If numtex = 3 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX3
                                        End If
                                        If numtex = 4 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX4
                                        End If
                                        If numtex = 5 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX5
                                        End If
                                        If numtex = 6 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX6
                                        End If
                                        If numtex = 7 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX7
                                        End If
                                        If numtex = 8 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX8
                                        End If
                                        Dim i As Integer
                                        Dim vertexOffset As Integer
                                        ' The header fields run in this order: flags, sort vector
                                        ' index, volume index, source and destination vertex
                                        ' flags, then geometry info, shaders, light configs and
                                        ' the id. getBytes writes the same sequence.
                                        result = result & indent(n + 1) & "sub_object_header ( " & dwordToString(flags) & " " & srtvecidx & " " & volidx & " " & dwordToString(srcVtxFlags) & " " & dwordToString(dstVtxFlags) & vbCrLf
                                        result = result & geometry_info(n + 2)
                                        result = result & subobject_shaders(n + 2)
                                        result = result & subobject_light_cfgs(n + 2)
                                        result = result & " " & sub_object_id.ToString()
                                        result = result & vbCrLf & indent(n + 1) & ")" & vbCrLf
                                        ' Vertices are emitted as one flat list covering all sets.
                                        ' The vertex_sets entries below locate each set inside
                                        ' that list.
                                        result = result & vertices(n + 1)
                                        result = result & indent(n + 1) & "vertex_sets ( " & vertices.vertexSets.count
                                        If vertices.vertexSets.count > 0 Then
                                            result = result & vbCrLf
                                        Else
                                            result = result & " "
                                        End If
                                        ' vertexOffset is the running total of vertices in earlier
                                        ' sets. Example: sets of 6 and 3 vertices produce offsets
                                        ' 0 and 6 with counts 6 and 3.
                                        vertexOffset = 0
                                        For i = 0 To vertices.vertexSets.count - 1
                                            result = result & (indent(n + 2) & "vertex_set ( " & vertices.vertexSets.vertexSet(i).vertexIdx)
                                            result = result & (" " & vertexOffset & " " & vertices.vertexSets.vertexSet(i).vertices.count) & " ) " & vbCrLf
                                            vertexOffset = vertexOffset + vertices.vertexSets.vertexSet(i).vertices.count
                                        Next
                                        If vertices.vertexSets.count > 0 Then
                                            result = result & indent(n + 1)
                                        End If
                                        result = result & ")" & vbCrLf
                                        ' Primitives come last, after the vertex sets, at the same
                                        ' indent as the vertices.
                                        result = result & primitives(n + 1)
                                        result = result & indent(n) & ")" & vbCrLf
                                        Return result
                                    End Get
                                End Property

                                ''' <summary>
                                ''' This assemble the bytes data correctly to write
                                ''' </summary>
                                ''' <value></value>
                                ''' <returns></returns>
                                ''' <remarks></remarks>
                                Public ReadOnly Property getBytes() As Byte()
                                    Get
                                        ' Uses the same flag rules as getText. The binary form
                                        ' puts the header fields in token 40, then the vertices,
                                        ' then token 52 holding one token 51 per vertex set, then
                                        ' the primitives, all wrapped in token 39.
                                        Dim dstVtxFlags As Long
                                        Dim flags As Long = 0
                                        If Not specular Then
                                            flags = flags Or 1024
                                        End If
                                        If alpha And sub_object_id > 0 Then
                                            flags = flags + 256
                                        End If
                                        Dim primitiveBytes As Byte()
                                        Dim headerBytes As Byte()
                                        Dim srcVtxFlags As Long = 466
                                        dstVtxFlags = 196
                                        If numtex = 1 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX1
                                        End If
                                        If numtex = 2 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX2
                                        End If
                                        If numtex = 3 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX3
                                        End If
                                        If numtex = 4 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX4
                                        End If
                                        If numtex = 5 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX5
                                        End If
                                        If numtex = 6 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX6
                                        End If
                                        If numtex = 7 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX7
                                        End If
                                        If numtex = 8 Then
                                            dstVtxFlags = dstVtxFlags + D3DFVF_TEX8
                                        End If
                                        headerBytes = dwordToBytes(flags)
                                        ' The sort vector and volume indices are written as signed
                                        ' 32-bit values, while the id at the end of the header is
                                        ' written unsigned.
                                        appendBytes(headerBytes, sint32ToBytes(srtvecidx))
                                        appendBytes(headerBytes, sint32ToBytes(volidx))
                                        appendBytes(headerBytes, dwordToBytes(srcVtxFlags))
                                        appendBytes(headerBytes, dwordToBytes(dstVtxFlags))
                                        appendBytes(headerBytes, geometry_info.getbytes)
                                        appendBytes(headerBytes, subobject_shaders.getBytes)
                                        appendBytes(headerBytes, subobject_light_cfgs.getbytes)
                                        appendBytes(headerBytes, uint32ToBytes(sub_object_id))
                                        Dim result As Byte()
                                        appendBytes(result, writeByteToken(40, headerBytes, -1, ""))
                                        Dim vertexBytes As Byte() = vertices.getBytes
                                        appendBytes(result, vertexBytes)
                                        Dim i As Integer
                                        Dim vertexSetBytes As Byte()
                                        Dim vertexOffset As Integer = 0
                                        Dim setBytes As Byte()
                                        ' Each vertex set record holds the set's vertexIdx value,
                                        ' its start offset and its vertex count, with the offset
                                        ' accumulated exactly as in getText.
                                        For i = 0 To vertices.vertexSets.count - 1
                                            setBytes = uint32ToBytes(vertices.vertexSets.vertexSet(i).vertexIdx)
                                            appendBytes(setBytes, uint32ToBytes(vertexOffset))
                                            appendBytes(setBytes, uint32ToBytes(vertices.vertexSets.vertexSet(i).vertices.count))
                                            appendBytes(vertexSetBytes, writeByteToken(51, setBytes, -1, ""))
                                            vertexOffset = vertexOffset + vertices.vertexSets.vertexSet(i).vertices.count
                                        Next
                                        ' Token 52 carries the number of sets as its count. With
                                        ' no sets, vertexSetBytes is never assigned before this
                                        ' call.
                                        appendBytes(result, writeByteToken(52, vertexSetBytes, vertices.vertexSets.count, ""))
                                        primitiveBytes = primitives.getbytes
                                        appendBytes(result, primitiveBytes)
                                        Return writeByteToken(39, result, -1, "")
                                    End Get
                                End Property

                                Partial Structure tsGeoInfo

                                    Private faceCount As Integer
                                    ''' <summary>
                                    ''' The geometry nodes, each tied to one matrix, listing its
                                    ''' vertex sets and primitives and counting its faces. addFaces
                                    ''' adds one node per call.
                                    ''' </summary>
                                    Public geometry_nodes As tsGeoNodes


                                End Structure

                            End Structure
                        End Structure
                    End Structure
                End Structure
            End Structure
        End Structure

    End Structure
End Class
