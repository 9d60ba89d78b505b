' Holds the per-subobject geometry and vertex data of the shape tree and writes it out in two
' forms: indented text through each default getText(n), where n is the indent depth, and binary
' through getBytes, where each block's payload is wrapped by writeByteToken. The containers are
' arrays grown one slot at a time by add-style methods, and each of these returns the index of an
' existing equal entry instead of storing a duplicate. Geometry nodes are keyed by matrix index
' and count primitives, vertex sets and faces, and geometry info sums those counts over all nodes
' for its header and map. Vertex sets own vertices keyed by point, normal, UV text and smoothing
' group, and the vertices text and binary blocks walk every set in order.
Partial Class mstsShapeClass


    Partial Public Structure tsShape
        Partial Public Structure tsLodControls
            Partial Public Structure tsLodControl
                Partial Public Structure tsDistanceLevels
                    Partial Public Structure tsDistanceLevel
                        Partial Public Structure tsSubObjects
                            Partial Public Structure tsSubObject
                                Partial Public Structure tsGeoInfo
                                    ''' <summary>
                                    ''' Geometry nodes of one subobject, kept so that no two nodes
                                    ''' added through add share a matrixIdx; the owning geometry
                                    ''' info reads this list for both its totals and its node map.
                                    ''' </summary>
                                    Public Structure tsGeoNodes
                                        Public temp
                                        Public geometry_node() As tsGeoNode
                                        ''' <summary>
                                        ''' Length of geometry_node, or 0 when the array has never
                                        ''' been allocated, because reading Length of a Nothing
                                        ''' array throws and the Catch turns that into an empty
                                        ''' count.
                                        ''' </summary>
                                        Public ReadOnly Property count() As Integer
                                            Get
                                                Dim n As Integer
                                                Try
                                                    n = geometry_node.Length
                                                Catch
                                                    n = 0
                                                End Try
                                                Return n
                                            End Get
                                        End Property
                                        ''' <summary>
                                        ''' Returns the index of the node bound to matrixIdx and
                                        ''' appends a new node only when none matches. The new node
                                        ''' has zero faces and no primitives or vertex sets until
                                        ''' its own add methods fill them. For example, adding
                                        ''' matrices 4, 7 and 4 gives indices 0, 1 and 0 and leaves
                                        ''' two nodes.
                                        ''' </summary>
                                        Public Function add(ByVal matrixIdx) As Integer
                                            Dim n As Integer
                                            Dim curNode As Integer
                                            n = count
                                            For curNode = 0 To n - 1
                                                If (geometry_node(curNode).matrixIdx = matrixIdx) Then
                                                    Return curNode
                                                End If
                                            Next
                                            ' ReDim Preserve to upper bound n grows the array by
                                            ' exactly one slot and keeps the earlier nodes, so the
                                            ' new node lands at index n. This is also what
                                            ' allocates the array on the first call, when count
                                            ' was 0.
                                            ReDim Preserve geometry_node(n)
                                            geometry_node(n).matrixIdx = matrixIdx
                                            Return n
                                        End Function
                                        ''' <summary>
                                        ''' Emits the geometry_nodes block with the node count on
                                        ''' the opening line. Each node is written one indent level
                                        ''' deeper, through its own default property.
                                        ''' </summary>
                                        Default Public ReadOnly Property getText(ByVal n As Integer)
                                            Get
                                                Dim i As Integer
                                                Dim result As String = indent(n) & "geometry_nodes ( " & count
                                                ' With no nodes the whole block stays on one line as
                                                ' "geometry_nodes ( 0 )". Otherwise the count is
                                                ' followed by a line break, the nodes come next, and
                                                ' the closing parenthesis goes on its own indented
                                                ' line.
                                                If (count > 0) Then
                                                    result = result & vbCrLf
                                                Else
                                                    result = result & " "
                                                End If
                                                For i = 0 To count - 1
                                                    result = result & geometry_node(i)(n + 1)
                                                Next
                                                If (count > 0) Then
                                                    result = result & indent(n)
                                                End If
                                                result = result & ")" & vbCrLf
                                                Return result
                                            End Get
                                        End Property
                                        ''' <summary>
                                        ''' Concatenates the binary form of every node in list order
                                        ''' and hands the result to writeByteToken with token
                                        ''' &amp;H2A and the node count.
                                        ''' </summary>
                                        Public ReadOnly Property getBytes() As Byte()
                                            Get
                                                Dim i As Integer
                                                Dim result As Byte()
                                                For i = 0 To count - 1
                                                    appendBytes(result, geometry_node(i).getBytes)
                                                Next
                                                Return writeByteToken(&H2A, result, count, "")
                                            End Get
                                        End Property
                                        ''' <summary>
                                        ''' One geometry node, tied to a matrix, that records which
                                        ''' primitive indices and vertex-set indices it uses and how
                                        ''' many faces it has. Its vertex total is derived from the
                                        ''' faces.
                                        ''' </summary>
                                        Public Structure tsGeoNode
                                            Public matrixIdx As Integer
                                            Public faceCount As Integer
                                            ''' <summary>
                                            ''' Number of distinct primitive indices held in prims.
                                            ''' It is 0 before the first addPrimitive, because the
                                            ''' Nothing array throws on Length and the Catch maps
                                            ''' that to 0.
                                            ''' </summary>
                                            Public ReadOnly Property primitives()
                                                Get
                                                    Dim count As Integer
                                                    Try
                                                        count = prims.Length
                                                    Catch
                                                        count = 0
                                                    End Try
                                                    Return count
                                                End Get
                                            End Property
                                            Public vtxSets() As Integer 'THE NUMBER OF VTX SETS USED BY THIS VTX_STATE
                                            ''' <summary>
                                            ''' Number of distinct vertex-set indices held in
                                            ''' vtxSets. It is 0 while the array is still Nothing,
                                            ''' through the same Catch.
                                            ''' </summary>
                                            Public ReadOnly Property vertexsets()
                                                Get
                                                    Dim count As Integer
                                                    Try
                                                        count = vtxSets.Length
                                                    Catch
                                                        count = 0
                                                    End Try
                                                    Return count
                                                End Get
                                            End Property
                                            Public ReadOnly Property faces()
                                                Get
                                                    Return faceCount
                                                End Get
                                            End Property
                                            ''' <summary>
                                            ''' Three vertices per face, so a node with 5 faces
                                            ''' reports 15 vertices. The value comes from faceCount
                                            ''' alone and does not come from the vertex sets.
                                            ''' </summary>
                                            Public ReadOnly Property vertices()
                                                Get
                                                    Return faceCount * 3
                                                End Get
                                            End Property
                                            Public prims() As Integer 'THE INDEX OF THE PRIMITIVE IN PRIM_STATES ARRAY

                                            ''' <summary>
                                            ''' Records a primitive index once and returns its
                                            ''' position in prims: an existing match returns its old
                                            ''' position, and a new index is appended at the end.
                                            ''' For example, adding 3, 9 and 3 returns 0, 1 and 0.
                                            ''' </summary>
                                            Public Function addPrimitive(ByVal primIdx) As Integer
                                                Dim count As Integer
                                                Try
                                                    count = prims.Length
                                                Catch
                                                    count = 0
                                                End Try
                                                For n As Integer = 0 To count - 1
                                                    If (prims(n) = primIdx) Then
                                                        Return n
                                                    End If
                                                Next
                                                ' Grows prims by one slot and keeps its contents.
                                                ' When prims was Nothing, count is 0, so this
                                                ' allocates a one-element array.
                                                ReDim Preserve prims(count)
                                                prims(count) = primIdx
                                                Return count
                                            End Function
                                            ''' <summary>
                                            ''' Same find-or-append rule as addPrimitive, applied to
                                            ''' vtxSets. The returned value is the position within
                                            ''' this node's list, and it is not the vertex-set index
                                            ''' itself.
                                            ''' </summary>
                                            Public Function addVtxSet(ByVal vtxSetIdx) As Integer
                                                Dim count As Integer
                                                Try
                                                    count = vtxSets.Length
                                                Catch
                                                    count = 0
                                                End Try
                                                For n As Integer = 0 To count - 1
                                                    If (vtxSets(n) = vtxSetIdx) Then
                                                        Return n
                                                    End If
                                                Next
                                                ReDim Preserve vtxSets(count)
                                                vtxSets(count) = vtxSetIdx
                                                Return count
                                            End Function
                                            ''' <summary>
                                            ''' Called once for each face the node receives. Nothing
                                            ''' deduplicates faces, so calling it twice for the same
                                            ''' face counts that face twice in faces and vertices.
                                            ''' </summary>
                                            Public Function addFace()
                                                faceCount = faceCount + 1
                                            End Function
                                            ''' <summary>
                                            ''' Writes the node's vertex-set count followed by four
                                            ''' literal zeros. It then writes a nested
                                            ''' cullable_prims line with the primitive, face and
                                            ''' vertex counts, all taken from the properties above.
                                            ''' </summary>
                                            Default Public ReadOnly Property getText(ByVal n As Integer) As String
                                                Get
                                                    Dim result As String = indent(n) & "geometry_node ( " & vertexsets & " 0 0 0 0" & vbCrLf
                                                    result = result & indent(n + 1) & "cullable_prims ( " & primitives & " " & faces & " " & vertices & " )" & vbCrLf
                                                    result = result & indent(n) & ")" & vbCrLf
                                                    Return result
                                                End Get
                                            End Property
                                            ''' <summary>
                                            ''' Binary layout matches the text form: the vertex-set
                                            ''' count and four zero uint32 values, then the three
                                            ''' cullable counts wrapped under token &amp;H2D, with
                                            ''' the whole node wrapped under token &amp;H2B. Both
                                            ''' wraps pass -1 where the node list passes its element
                                            ''' count.
                                            ''' </summary>
                                            Public ReadOnly Property getBytes() As Byte()
                                                Get
                                                    Dim cullable As Byte()
                                                    Dim result As Byte() = uint32ToBytes(vertexsets)
                                                    appendBytes(result, uint32ToBytes(0))
                                                    appendBytes(result, uint32ToBytes(0))
                                                    appendBytes(result, uint32ToBytes(0))
                                                    appendBytes(result, uint32ToBytes(0))
                                                    cullable = uint32ToBytes(primitives)
                                                    appendBytes(cullable, uint32ToBytes(faces))
                                                    appendBytes(cullable, uint32ToBytes(vertices))
                                                    appendBytes(result, writeByteToken(&H2D, cullable, -1, ""))
                                                    Return writeByteToken(&H2B, result, -1, "")
                                                End Get
                                            End Property
                                        End Structure
                                    End Structure

                                    ''' <summary>
                                    ''' Face total over all geometry nodes. It is 0 when there are
                                    ''' no nodes, because the loop body never runs and result starts
                                    ''' at 0.
                                    ''' </summary>
                                    Public ReadOnly Property faces() As Integer
                                        Get
                                            Dim n As Integer
                                            Dim result As Integer
                                            For n = 0 To geometry_nodes.count - 1
                                                result = result + geometry_nodes.geometry_node(n).faces
                                            Next
                                            Return result
                                        End Get
                                    End Property
                                    ''' <summary>
                                    ''' Sum of each node's distinct vertex-set count. A vertex set
                                    ''' used by two nodes is counted once for each node.
                                    ''' </summary>
                                    Public ReadOnly Property vertexSets() As Integer
                                        Get
                                            Dim n As Integer
                                            Dim result As Integer
                                            For n = 0 To geometry_nodes.count - 1
                                                result = result + geometry_nodes.geometry_node(n).vertexsets
                                            Next
                                            Return result
                                        End Get
                                    End Property
                                    ''' <summary>
                                    ''' Sum of each node's faces times three. Nodes with 2 and 4
                                    ''' faces give 18.
                                    ''' </summary>
                                    Public ReadOnly Property vertices() As Integer
                                        Get
                                            Dim n As Integer
                                            Dim result As Integer
                                            For n = 0 To geometry_nodes.count - 1
                                                result = result + geometry_nodes.geometry_node(n).vertices
                                            Next
                                            Return result
                                        End Get
                                    End Property
                                    ''' <summary>
                                    ''' Sum of each node's distinct primitive count, with a
                                    ''' primitive shared by two nodes counted once for each node.
                                    ''' </summary>
                                    Public ReadOnly Property primitives() As Integer
                                        Get
                                            Dim n As Integer
                                            Dim result As Integer
                                            For n = 0 To geometry_nodes.count - 1
                                                result = result + geometry_nodes.geometry_node(n).primitives
                                            Next
                                            Return result
                                        End Get
                                    End Property

                                    ''' <summary>
                                    ''' Writes the geometry_info header from the four totals, with
                                    ''' literal zeros in the fixed slots between them. It then
                                    ''' writes the nodes one level deeper and closes with the
                                    ''' geometry_node_map, which has one entry per matrix.
                                    ''' </summary>
                                    Default Public ReadOnly Property getText(ByVal n As Integer) As String
                                        Get
                                            ' Field order here must match getbytes: faces, vertex
                                            ' sets, 0, vertices, 0, 0, primitives, then three
                                            ' zeros.
                                            Dim result As String = indent(n) & "geometry_info ( " & faces & " " & vertexSets & " 0 " & vertices & " 0 0 " & primitives & " 0 0 0 " & vbCrLf
                                            result = result & geometry_nodes(n + 1)
                                            result = result & indent(n + 1) & "geometry_node_map ( " & matrices.count

                                            Dim i As Integer
                                            Dim t, c As Integer
                                            i = 0
                                            ' For each matrix index i, finds the node whose
                                            ' matrixIdx equals i and writes that node's position,
                                            ' or -1 when no node uses the matrix. For example,
                                            ' nodes with matrixIdx 2 and 0 and three matrices give
                                            ' the map " 1 -1 0".
                                            For i = 0 To matrices.count - 1

                                                t = -1
                                                For c = 0 To geometry_nodes.count - 1
                                                    If (geometry_nodes.geometry_node(c).matrixIdx = i) Then
                                                        t = c
                                                        ' Pushing c past the upper bound ends the inner loop
                                                        ' after the first match. Because add keeps matrixIdx
                                                        ' unique, there is at most one match anyway.
                                                        c = geometry_nodes.count + 1
                                                    End If
                                                Next
                                                result = result & " " & t

                                            Next

                                            result = result & " )" & vbCrLf
                                            result = result & indent(n) & ")" & vbCrLf
                                            Return result

                                        End Get
                                    End Property
                                    ''' <summary>
                                    ''' Binary counterpart of getText. It writes the same ten header
                                    ''' values in the same order, appends the node list block, then
                                    ''' the node map, and wraps everything under token &amp;H29.
                                    ''' </summary>
                                    Public ReadOnly Property getbytes() As Byte()
                                        Get
                                            Dim result As Byte() = uint32ToBytes(faces)
                                            appendBytes(result, uint32ToBytes(vertexSets))
                                            appendBytes(result, uint32ToBytes(0))
                                            appendBytes(result, uint32ToBytes(vertices))
                                            appendBytes(result, uint32ToBytes(0))
                                            appendBytes(result, uint32ToBytes(0))
                                            appendBytes(result, uint32ToBytes(primitives))
                                            appendBytes(result, uint32ToBytes(0))
                                            appendBytes(result, uint32ToBytes(0))
                                            appendBytes(result, uint32ToBytes(0))
                                            appendBytes(result, geometry_nodes.getBytes)

                                            ' The map payload starts with the matrix count,
                                            ' followed by one entry per matrix.
                                            Dim b2 As Byte() = uint32ToBytes(matrices.count)
                                            Dim i As Integer
                                            Dim t, c As Integer
                                            i = 0
                                            For i = 0 To matrices.count - 1

                                                t = -1
                                                For c = 0 To geometry_nodes.count - 1
                                                    If (geometry_nodes.geometry_node(c).matrixIdx = i) Then
                                                        t = c
                                                        c = geometry_nodes.count + 1
                                                    End If
                                                Next
                                                ' Entries are written as signed values because a
                                                ' matrix with no node is stored as -1.
                                                appendBytes(b2, sint32ToBytes(t))
                                            Next

                                            ' The map is wrapped under token &H2C before being
                                            ' appended after the nodes, so in the output it
                                            ' follows the node list, the same as in the text form.
                                            appendBytes(result, writeByteToken(&H2C, b2, -1, ""))
                                            Return writeByteToken(&H29, result, -1, "")
                                        End Get
                                    End Property
                                End Structure
                                ''' <summary>
                                ''' Index list of the shaders used by one subobject. Each index
                                ''' appears once, in order of first use.
                                ''' </summary>
                                Public Structure tsSubObjectShaders
                                    Public shader() As Integer
                                    ''' <summary>
                                    ''' Find-or-append on the shader array. It returns the position
                                    ''' in this subobject's list, which is not the global shader
                                    ''' index. Adding global indices 5, 2 and 5 returns 0, 1 and 0.
                                    ''' </summary>
                                    Public Function add(ByVal shaderIdx) As Integer
                                        Dim n As Integer
                                        Dim curShader As Integer
                                        n = count
                                        For curShader = 0 To n - 1
                                            If (shader(curShader) = shaderIdx) Then
                                                Return curShader
                                            End If
                                        Next
                                        ReDim Preserve shader(n)
                                        shader(n) = shaderIdx
                                        Return n
                                    End Function
                                    ''' <summary>
                                    ''' Registers the shader name in shader_names first, then
                                    ''' records the index that add returns. Asking twice for the
                                    ''' same shader name returns the same local position, provided
                                    ''' shader_names.add returns the same index for the same name.
                                    ''' </summary>
                                    Public Function addShader(ByVal shader As String) As Integer
                                        Return add(shader_names.add(shader))
                                    End Function
                                    ''' <summary>
                                    ''' Length of the shader array, or 0 while it is Nothing.
                                    ''' </summary>
                                    Public ReadOnly Property count()
                                        Get
                                            Dim n As Integer
                                            Try
                                                n = shader.Length
                                            Catch
                                                n = 0
                                            End Try
                                            Return n
                                        End Get
                                    End Property
                                    ''' <summary>
                                    ''' Writes the whole list on one line as the count followed by
                                    ''' each shader index, with no line break before the entries.
                                    ''' </summary>
                                    Default Public ReadOnly Property getText(ByVal n) As String
                                        Get
                                            Dim result As String = indent(n) & "subobject_shaders ( " & count
                                            Dim i As Integer
                                            For i = 0 To count - 1
                                                result = result & " " & shader(i)
                                            Next
                                            Return result & " )" & vbCrLf
                                        End Get
                                    End Property
                                    ''' <summary>
                                    ''' Binary form: the count as uint32, then each shader index as
                                    ''' uint32, wrapped under token &amp;H68. The count is written
                                    ''' into the payload itself and -1 is passed to writeByteToken.
                                    ''' </summary>
                                    Public ReadOnly Property getBytes() As Byte()
                                        Get
                                            Dim result() As Byte = uint32ToBytes(count)
                                            Dim i As Integer
                                            For i = 0 To count - 1
                                                appendBytes(result, uint32ToBytes(shader(i)))
                                            Next
                                            Return writeByteToken(&H68, result, -1, "")
                                        End Get
                                    End Property
                                End Structure
                                ''' <summary>
                                ''' Index list of the light model configurations used by one
                                ''' subobject. It follows the same find-or-append rule as the shader
                                ''' list.
                                ''' </summary>
                                Public Structure tsSubobjectLightCfgs
                                    Public lightCfg() As Integer
                                    ''' <summary>
                                    ''' Returns the existing position of lightCfgIdx or appends it.
                                    ''' The result is the position within this list, not the global
                                    ''' configuration index.
                                    ''' </summary>
                                    Public Function add(ByVal lightCfgIdx) As Integer
                                        Dim n As Integer
                                        Dim cfg As Integer
                                        n = count
                                        For cfg = 0 To n - 1
                                            If (lightCfg(cfg) = lightCfgIdx) Then
                                                Return cfg
                                            End If
                                        Next
                                        ReDim Preserve lightCfg(n)
                                        lightCfg(n) = lightCfgIdx
                                        Return n
                                    End Function
                                    ''' <summary>
                                    ''' Adds the configuration to light_model_cfgs, then records the
                                    ''' index that call returns. Whether two equal configurations
                                    ''' share one global entry depends on light_model_cfgs.add.
                                    ''' </summary>
                                    Public Function addLightCfg(ByVal lightcfg As tsLightModelCfgs.tsLightModelCfg) As Integer
                                        Return add(light_model_cfgs.add(lightcfg))
                                    End Function
                                    ''' <summary>
                                    ''' Length of lightCfg, or 0 while the array is Nothing.
                                    ''' </summary>
                                    Public ReadOnly Property count()
                                        Get
                                            Dim n As Integer
                                            Try
                                                n = lightCfg.Length
                                            Catch
                                                n = 0
                                            End Try
                                            Return n
                                        End Get
                                    End Property
                                    ''' <summary>
                                    ''' Single-line list: the count, then each configuration index.
                                    ''' The returned string has no trailing line break, unlike the
                                    ''' shader list.
                                    ''' </summary>
                                    Default Public ReadOnly Property getText(ByVal n) As String
                                        Get
                                            Dim result As String = indent(n) & "subobject_light_cfgs ( " & count
                                            Dim i As Integer
                                            For i = 0 To count - 1
                                                result = result & " " & lightCfg(i)
                                            Next
                                            Return result & " )"
                                        End Get
                                    End Property
                                    ''' <summary>
                                    ''' Count then each index, all as uint32, wrapped under token
                                    ''' &amp;H69.
                                    ''' </summary>
                                    Public ReadOnly Property getbytes() As Byte()
                                        Get
                                            Dim result As Byte() = uint32ToBytes(count)
                                            Dim i As Integer
                                            For i = 0 To count - 1
                                                appendBytes(result, uint32ToBytes(lightCfg(i)))
                                            Next
                                            Return writeByteToken(&H69, result, -1, "")
                                        End Get
                                    End Property
                                End Structure
                            End Structure
                            Partial Public Structure tsVertices

                                ''' <summary>
                                ''' All vertex sets of the subobject. Their vertices are written as
                                ''' one flat list, in set order.
                                ''' </summary>
                                Public vertexSets As _vertexSets

                                ''' <summary>
                                ''' Writes the vertices block with the total vertex count over all
                                ''' sets. It then writes each set's vertices in turn at one deeper
                                ''' indent, so a vertex's position in the output is its index within
                                ''' its set plus the sizes of all earlier sets.
                                ''' </summary>
                                Default Public ReadOnly Property getText(ByVal n)
                                    Get
                                        Dim result As String = indent(n) & "vertices ( " & vertexSets.vertices
                                        ' An empty block stays on one line as "vertices ( 0 )".
                                        ' Otherwise the entries start on the next line and the
                                        ' closing parenthesis gets its own indented line.
                                        If (vertexSets.vertices > 0) Then
                                            result = result & vbCrLf
                                        Else
                                            result = result & " "
                                        End If
                                        Dim i, j As Integer
                                        For i = 0 To vertexSets.count - 1
                                            For j = 0 To vertexSets.vertexSet(i).vertices.count - 1
                                                result = result & vertexSets.vertexSet(i).vertices.vertex(j)(n + 1)
                                            Next
                                        Next
                                        If (vertexSets.vertices > 0) Then
                                            result = result & indent(n)
                                        End If
                                        result = result & ")" & vbCrLf
                                        Return result
                                    End Get
                                End Property
                                ''' <summary>
                                ''' Appends each vertex's binary form in the same set-then-vertex
                                ''' order as the text. The result is wrapped under token &amp;H32
                                ''' with the total vertex count.
                                ''' </summary>
                                Public ReadOnly Property getBytes() As Byte()
                                    Get
                                        Dim result As Byte()
                                        Dim i, j As Integer
                                        For i = 0 To vertexSets.count - 1
                                            For j = 0 To vertexSets.vertexSet(i).vertices.count - 1
                                                appendBytes(result, vertexSets.vertexSet(i).vertices.vertex(j).getBytes)
                                            Next
                                        Next
                                        Return writeByteToken(&H32, result, vertexSets.vertices, "")
                                    End Get
                                End Property

                                Partial Public Structure _vertexSets

                                    ''' <summary>
                                    ''' Vertex sets, at most one per vertexIdx when filled through
                                    ''' add.
                                    ''' </summary>
                                    Public vertexSet() As _vertexSet

                                    ''' <summary>
                                    ''' Total vertex count across all sets; sets of 3 and 5 vertices
                                    ''' give 8. This total is what the vertices block writes as its
                                    ''' count.
                                    ''' </summary>
                                    Public ReadOnly Property vertices() As Integer
                                        Get
                                            Dim i As Integer = 0
                                            Dim ii As Integer = 0
                                            For ii = 0 To count - 1
                                                i = i + vertexSet(ii).vertices.count
                                            Next
                                            Return i
                                        End Get
                                    End Property
                                    ''' <summary>
                                    ''' Find-or-append keyed on vertexIdx. It returns the existing
                                    ''' set's position or appends an empty set whose vertices array
                                    ''' is still Nothing.
                                    ''' </summary>
                                    Public Function add(ByVal vertexIdx As Integer) As Integer
                                        Dim n As Integer
                                        Dim curVtx As Integer

                                        n = count
                                        For curVtx = 0 To count - 1
                                            If (vertexSet(curVtx).vertexIdx = vertexIdx) Then
                                                Return curVtx
                                            End If
                                        Next
                                        ReDim Preserve vertexSet(n)
                                        vertexSet(n).vertexIdx = vertexIdx
                                        Return n
                                    End Function
                                    ''' <summary>
                                    ''' Length of vertexSet, or 0 while the array is Nothing.
                                    ''' </summary>
                                    Public ReadOnly Property count() As Integer
                                        Get
                                            Dim n As Integer
                                            Try
                                                n = vertexSet.Length
                                            Catch
                                                n = 0
                                            End Try
                                            Return n
                                        End Get
                                    End Property
                                    Partial Public Structure _vertexSet
                                        ''' <summary>
                                        ''' Vertices belonging to this set. They are deduplicated by
                                        ''' the rule in _vertices.add.
                                        ''' </summary>
                                        Public vertices As _vertices
                                        Public vertexIdx
                                        Partial Public Structure _vertices
                                            ''' <summary>
                                            ''' Vertex list of one set.
                                            ''' </summary>
                                            Public vertex() As _vertex
                                            ''' <summary>
                                            ''' Length of vertex, or 0 while the array is Nothing,
                                            ''' so a freshly created set reports no vertices.
                                            ''' </summary>
                                            Public ReadOnly Property count() As Integer
                                                Get
                                                    Dim n As Integer
                                                    Try
                                                        n = vertex.Length
                                                    Catch
                                                        n = 0
                                                    End Try
                                                    Return n
                                                End Get
                                            End Property
                                            ''' <summary>
                                            ''' Returns the index of an existing vertex with the
                                            ''' same pointIdx, normalIdx, UV text and smoothing
                                            ''' group, and otherwise appends a new vertex with every
                                            ''' supplied field. matrixIdx, primIdx, flags and both
                                            ''' colours are not part of the match. A later call that
                                            ''' differs only in those fields therefore gets the
                                            ''' earlier vertex back, and that vertex keeps its
                                            ''' original values.
                                            ''' </summary>
                                            Public Function add(ByVal matrixIdx As Integer, ByVal primIdx As Integer, ByVal pointIdx As Integer, ByVal normalIdx As Integer, ByVal uvpoints As _uvPoints, Optional ByVal smoothgroup As Integer = 0, Optional ByVal flags As Long = &H0&, Optional ByVal colour1 As Long = &HFF969596, Optional ByVal colour2 As Long = &HFF808080) As Integer
                                                Dim n As Integer
                                                Dim curVtx As Integer

                                                'HOW MANY VERTICES IN iTH VERTEX SET?
                                                n = count
                                                'GO THROUGH ALL POINTS AND SEE IF VERTEX IS IN LIST
                                                For curVtx = 0 To n - 1
                                                    ' VB And evaluates every comparison, so
                                                    ' vertex_uvs.text is read for each stored vertex
                                                    ' even when an earlier field already differs. The UV
                                                    ' sets are matched by their text form rather than
                                                    ' field by field.
                                                    If (vertex(curVtx).pointIdx = pointIdx And vertex(curVtx).normalIdx = normalIdx And vertex(curVtx).vertex_uvs.text = uvpoints.text And vertex(curVtx).smoothGroup = smoothgroup) Then
                                                        Return curVtx
                                                    End If
                                                Next
                                                'VERTEX NOT FOUND, SO ADD IT
                                                ReDim Preserve vertex(n)
                                                ' Fields are filled only for the slot just created.
                                                ' A vertex returned by the loop above is never
                                                ' overwritten.
                                                vertex(n).matrixIdx = matrixIdx
                                                vertex(n).primIdx = primIdx
                                                vertex(n).pointIdx = pointIdx
                                                vertex(n).normalIdx = normalIdx
                                                vertex(n).vertex_uvs = uvpoints
                                                vertex(n).flags = flags
                                                vertex(n).colour1 = colour1
                                                vertex(n).colour2 = colour2
                                                vertex(n).smoothGroup = smoothgroup
                                                Return n
                                            End Function
                                            Partial Public Structure _vertex
                                                ''' <summary>
                                                ''' Matrix index recorded for the vertex. It is not
                                                ''' written by getText and does not affect matching.
                                                ''' </summary>
                                                Public matrixIdx As Integer
                                                Public primIdx As Integer
                                                ''' <summary>
                                                ''' Smoothing group used as part of the matching key
                                                ''' in _vertices.add. It is not written by getText.
                                                ''' </summary>
                                                Public smoothGroup As Integer
                                                ''' <summary>
                                                ''' Flags value written in the text form through
                                                ''' dwordToString.
                                                ''' </summary>
                                                Public flags As Long
                                                Public pointIdx As Integer
                                                Public normalIdx As Integer
                                                Public colour1 As Long 'AABBGGRR BYTE ORDER
                                                Public colour2 As Long 'AABBGGRR BYTE ORDER
                                                Public vertex_uvs As _uvPoints
                                                ''' <summary>
                                                ''' Writes the vertex line as flags, point index,
                                                ''' normal index and the two colours, followed by a
                                                ''' nested vertex_uvs line that gives the UV count and
                                                ''' each UV point index.
                                                ''' </summary>
                                                Default Public ReadOnly Property getText(ByVal n As Integer) As String
                                                    Get
                                                        Dim nn As Integer = normalIdx
                                                        ' A normal index of -1 is written as 0, so the text
                                                        ' never carries a negative normal reference.
                                                        If (nn = -1) Then
                                                            nn = 0
                                                        End If
                                                        Dim result As String = indent(n) & "vertex ( " & dwordToString(flags) & " " & pointIdx & " " & nn & " " & dwordToString(colour1) & " " & dwordToString(colour2) & vbCrLf
                                                        Dim i As Integer
                                                        result = result & indent(n + 1) & "vertex_uvs ( " & vertex_uvs.count
                                                        For i = 0 To vertex_uvs.count - 1
                                                            result = result & " " & vertex_uvs.uvPointIdx(i)
                                                        Next
                                                        result = result & " )" & vbCrLf
                                                        ' The closing parenthesis is preceded by a space,
                                                        ' unlike the other blocks in this file.
                                                        result = result & indent(n) & " )" & vbCrLf
                                                        Return result
                                                    End Get
                                                End Property
                                            End Structure
                                        End Structure
                                    End Structure
                                End Structure
                            End Structure
                        End Structure
                    End Structure
                End Structure
            End Structure
        End Structure
    End Structure
End Class
