' Builds and writes out a shape model held in shared collections on tsShape, plus the small
' geometry structures (vertices, normals, faces, points) used to fill it. populate turns per-level
' object lists into distance levels and sub-objects, rebases vertex indices and drops redundant
' levels. getText and getBinary then emit the same sections in the same order. saveBinary writes
' getBinary's stream to disk, compressed or not, and can add a small companion text file. Because
' nearly every collection is Shared, all instances see one model, and constructing any instance
' wipes it.
Option Explicit On 

Imports System.Math
Imports System.String
Imports System.IO
Imports System.Text


Partial Friend Class mstsShapeClass

    Private sint As New Int32
    Private uint As UInt32
    Private float As Single

    ''' <summary>
    ''' Only shape_header lives on this instance; every other tsShape collection is Shared and is
    ''' reached through the type name.
    ''' </summary>
    Private shape As tsShape

    ''' <summary>
    ''' Calls clear, so a new instance empties the shared model that any earlier instance had built.
    ''' </summary>
    Public Sub New()

        clear()

    End Sub

    ''' <summary>
    ''' Empties every shared tsShape collection but leaves the instance's shape_header as it is.
    ''' </summary>
    Public Sub clear()

        tsShape.objects.clear()
        tsShape.materials.clear()
        tsShape.volumes.clear()
        tsShape.shader_names.clear()
        tsShape.texture_filter_names.clear()
        tsShape.points.clear()
        tsShape.uvpoints.clear()
        tsShape.normals.clear()
        tsShape.sort_vectors.clear()
        tsShape.matrices.clear()
        tsShape.colours.clear()
        tsShape.images.clear()
        tsShape.textures.clear()
        tsShape.light_materials.clear()
        tsShape.light_model_cfgs.clear()
        tsShape.vtx_states.clear()
        tsShape.prim_states.clear()
        tsShape.lod_controls.clear()

    End Sub
    ''' <summary>
    ''' Fills lod control 0 from objects.lods, then makes each sub-object's vertex indices global
    ''' and prunes redundant and empty distance levels. Always returns True.
    ''' </summary>
    Public Function populate() As Boolean

        Dim lodDist As Single
        Dim lodDistIdx, subObjIdx, lodObjIdx As Integer
        Dim subObjId As Object
        Dim subObjectIdx, lodDistLevelIdx As Integer
        Dim vertIdx, vertexSetIdx, vertexTtl, primIdx, vertIdxIdx, obj_v_idx As Integer
        Dim lodIdx As Integer

        ' A shape with no lod control gets one, plus one volume; everything below writes into
        ' lod_control(0).
        If tsShape.lod_controls.count = 0 Then

            tsShape.lod_controls.add()
            tsShape.volumes.add()

        End If

        For lodIdx = 0 To tsShape.objects.lods.count - 1

            lodDist = tsShape.objects.lods.lod(lodIdx).distance

            ' add returns the new level's index, so the objects of this lod attach to the level
            ' just created.
            lodDistLevelIdx = tsShape.tsLodControls.lod_control(0).distance_levels.add(lodDist)

            'add object(s) to distance level:
            For lodObjIdx = 0 To tsShape.objects.lods.lod(lodIdx).objects.count - 1

                subObjId = tsShape.objects.lods.lod(lodIdx).objects.obj(lodObjIdx).subObjectId

                subObjIdx = tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx).sub_objects.add(CInt(subObjId))

                ' The object's position in this lod's list, passed as a string, together with
                ' lodIdx tells addFaces which source object's faces to copy.
                tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx).sub_objects.sub_object(subObjIdx).addFaces(lodObjIdx.ToString, lodIdx)

            Next

        Next

        'adjust vertex index:
        For lodDistLevelIdx = 0 To tsShape.tsLodControls.lod_control(0).distance_levels.count - 1

            ' Pass two: each primitive's vertex_idxs hold an index local to one vertex set. These
            ' are rebased so they index the sub-object's vertex sets laid end to end.
            For subObjectIdx = 0 To tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx).sub_objects.count - 1

                vertIdx = 0
                vertexTtl = 0

                ' vertexTtl holds the combined size of all earlier vertex sets. For sets of 10 and
                ' 6 vertices, an index 3 in set 1 becomes 3 + 10 = 13.
                For vertexSetIdx = 0 To tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx).sub_objects.sub_object(subObjectIdx).vertices.vertexSets.count - 1

                    primIdx = 0

                    ' vertIdxIdx only drives the loop count; primIdx advances in step with it and
                    ' is what indexes the primitive.
                    For vertIdxIdx = 0 To tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx).sub_objects.sub_object(subObjectIdx).primitives.count - 1

                        vertIdx = 0

                        For obj_v_idx = 0 To tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx).sub_objects.sub_object(subObjectIdx).primitives.primitive(primIdx).vertices - 1

                            ' Only entries that belong to the current vertex set get the offset.
                            ' The same primitive is visited again for each set, so each entry is
                            ' shifted exactly once.
                            If tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx).sub_objects.sub_object(subObjectIdx).primitives.primitive(primIdx).vertex_idxs(vertIdx).vertexSet = vertexSetIdx Then

                                tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx).sub_objects.sub_object(subObjectIdx).primitives.primitive(primIdx).vertex_idxs(vertIdx).vertexIdx += vertexTtl

                            End If

                            vertIdx += 1

                        Next

                        primIdx += 1

                    Next

                    ' The offset grows only after every primitive has been handled for this set,
                    ' so entries of set 0 keep an offset of zero.
                    vertexTtl += tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx).sub_objects.sub_object(subObjectIdx).vertices.vertexSets.vertexSet(vertexSetIdx).vertices.count

                Next

            Next

        Next


        'Remove dup lod levels (populated)
        lodDistIdx = tsShape.tsLodControls.lod_control(0).distance_levels.count - 1
        ' The upper bound is fixed when the loop starts, while deletions shrink the list. The
        ' check below skips indices that no longer exist.
        For lodDistLevelIdx = 1 To lodDistIdx

            If lodDistLevelIdx <= tsShape.tsLodControls.lod_control(0).distance_levels.count - 1 Then

                If tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx).faces = tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx - 1).faces Then

                    ' When two neighbouring levels have the same face count, the earlier one is
                    ' removed. Lowering the loop variable then makes the next pass compare the
                    ' level that moved into its place. For face counts 100, 100, 50, level 0 goes,
                    ' and 50 is then compared with 100 and kept.
                    tsShape.tsLodControls.lod_control(0).distance_levels.delete(lodDistLevelIdx - 1)

                    lodDistLevelIdx -= 1

                End If

            End If

        Next

        'Remove all empty lod levels (faces=0)
        For lodDistLevelIdx = tsShape.tsLodControls.lod_control(0).distance_levels.count - 1 To 0 Step -1

            ' Walking backwards means each deletion moves only levels already checked, so no level
            ' is skipped.
            If tsShape.tsLodControls.lod_control(0).distance_levels.distance_level(lodDistLevelIdx).faces = 0 Then _
                tsShape.tsLodControls.lod_control(0).distance_levels.delete(lodDistLevelIdx)

        Next

        Return True

    End Function
    ''' <summary>
    ''' Builds the text form: a fixed header line, then a "shape (" block holding each section in
    ''' the same order getBinary uses. Each section is asked for its text with the argument 1.
    ''' </summary>
    Public Function getText() As String

        Dim stream As String


        ' Bounds are computed before any section is written out, so the lod control text reflects
        ' the current geometry.
        If tsShape.lod_controls.count > 0 Then tsShape.tsLodControls.lod_control(0).getBounds()

        stream = "SIMISA@@@@@@@@@@JINX0s1t______" & vbCrLf & vbCrLf

        stream &= "shape (" & vbCrLf
        stream &= shape.shape_header(1)
        stream &= tsShape.volumes(1)
        stream &= tsShape.shader_names(1)
        stream &= tsShape.texture_filter_names(1)
        stream &= tsShape.points.getText(1)
        stream &= tsShape.uvpoints.getText(1)
        stream &= tsShape.normals.getText(1)
        stream &= tsShape.sort_vectors.getText(1)
        stream &= tsShape.colours.getText(1)
        stream &= tsShape.matrices.getText(1)
        stream &= tsShape.images.getText(1)
        stream &= tsShape.textures.getText(1)
        stream &= tsShape.light_materials(1)
        stream &= tsShape.light_model_cfgs(1)
        stream &= tsShape.vtx_states(1)
        stream &= tsShape.prim_states(1)
        stream &= tsShape.lod_controls(1)
        stream &= ")" & vbCrLf

        Return stream

    End Function
    ''' <summary>
    ''' Builds the binary form in two passes. All sections go into bodyData first, so the body's
    ''' size is known before the header that records it is written.
    ''' </summary>
    Public Function getBinary() As MemoryStream

        Dim binaryDesc As String

        Dim lodControlDataBytes() As Byte
        Dim sortVectorBytes() As Byte
        Dim binaryStream As MemoryStream

        Dim binaryLength As Long

        Dim colourBytes() As Byte
        Dim shaderNameBytes() As Byte
        Dim matrixBytes() As Byte
        Dim normalDataBytes() As Byte
        Dim positionBytes() As Byte
        Dim filterNameBytes() As Byte
        Dim imageNames() As Byte
        Dim textureDataBytes() As Byte
        Dim lightDataBytes() As Byte
        Dim lightConfigDataBytes() As Byte
        Dim vtxStateBytes() As Byte
        Dim primStateBytes() As Byte
        Dim uvCoordinateBytes As Byte()
        Dim bodyData As MemoryStream
        Dim volumeData As Byte()

        binaryStream = New MemoryStream

        If tsShape.lod_controls.count > 0 Then tsShape.tsLodControls.lod_control(0).getBounds()

        binaryDesc = "JINX0s1b______" & vbCrLf

        bodyData = New MemoryStream

        ' The section order here matches getText; changing one without the other makes the two
        ' forms disagree.
        shape.shape_header.getBinary().WriteTo(bodyData)
        volumeData = tsShape.volumes.getBytes
        bodyData.Write(volumeData, 0, volumeData.Length)
        shaderNameBytes = tsShape.shader_names.getBytes
        bodyData.Write(shaderNameBytes, 0, shaderNameBytes.Length)
        filterNameBytes = tsShape.texture_filter_names.getBytes
        bodyData.Write(filterNameBytes, 0, filterNameBytes.Length)
        positionBytes = tsShape.points.getBytes
        bodyData.Write(positionBytes, 0, positionBytes.Length)
        uvCoordinateBytes = tsShape.uvpoints.getBytes
        bodyData.Write(uvCoordinateBytes, 0, uvCoordinateBytes.Length)
        normalDataBytes = tsShape.normals.getBytes
        bodyData.Write(normalDataBytes, 0, normalDataBytes.Length)
        sortVectorBytes = tsShape.sort_vectors.getBytes
        bodyData.Write(sortVectorBytes, 0, sortVectorBytes.Length)
        colourBytes = tsShape.colours.getBytes
        bodyData.Write(colourBytes, 0, colourBytes.Length)
        matrixBytes = tsShape.matrices.getBytes
        bodyData.Write(matrixBytes, 0, matrixBytes.Length)
        imageNames = tsShape.images.getBytes
        bodyData.Write(imageNames, 0, imageNames.Length)
        textureDataBytes = tsShape.textures.getBytes
        bodyData.Write(textureDataBytes, 0, textureDataBytes.Length)
        lightDataBytes = tsShape.light_materials.getBytes
        bodyData.Write(lightDataBytes, 0, lightDataBytes.Length)
        lightConfigDataBytes = tsShape.light_model_cfgs.getBytes
        bodyData.Write(lightConfigDataBytes, 0, lightConfigDataBytes.Length)
        vtxStateBytes = tsShape.vtx_states.getBytes
        bodyData.Write(vtxStateBytes, 0, vtxStateBytes.Length)
        primStateBytes = tsShape.prim_states.getBytes
        bodyData.Write(primStateBytes, 0, primStateBytes.Length)
        lodControlDataBytes = tsShape.lod_controls.getBytes
        bodyData.Write(lodControlDataBytes, 0, lodControlDataBytes.Length)

        binaryLength = bodyData.Length

        ' asciiToBytes is assumed to give one byte per character, so the string length is used as
        ' the byte count.
        binaryStream.Write(common.asciiToBytes(binaryDesc), 0, binaryDesc.Length)
        binaryStream.Write(common.uint32ToBytes(&H47), 0, 4)
        ' The length field counts the body plus the single zero byte written on the next line.
        binaryStream.Write(common.uint32ToBytes(binaryLength + 1), 0, 4)
        binaryStream.WriteByte(0)

        bodyData.Position = 0

        ' WriteTo copies the whole buffer whatever the current position is, so the finished stream
        ' is header followed by body.
        bodyData.WriteTo(binaryStream)

        Return binaryStream

    End Function
    ''' <summary>
    ''' Writes the stream from getBinary to shapeFile, replacing any existing file. Returns False
    ''' after showing a message box if writing fails. With writeSd it also writes a text file whose
    ''' path is shapeFile with "d" appended.
    ''' </summary>
    Public Function saveBinary( _
                            ByVal shapeName As String, _
                            ByVal shapeFile As String, _
                            ByVal shape As MemoryStream, _
                            Optional ByVal writeSd As Boolean = False) As Boolean

        Dim shapeData() As Byte

        ' Rewinds first so Read copies the stream from its start.
        shape.Position = 0

        ' ReDim takes an upper bound, so Length - 1 gives an array of exactly Length bytes.
        ReDim shapeData(shape.Length - 1)
        shape.Read(shapeData, 0, CInt(shape.Length))

        Dim oStream As Stream

        Try

            oStream = File.Open(shapeFile, FileMode.Create, FileAccess.Write)

            ' The checked menu item selects the uncompressed layout: a 16-byte marker, then the
            ' raw data.
            If frm.menuShapeSaveUB.Checked = True Then

                oStream.Write(common.asciiToBytes("SIMISA@@@@@@@@@@"), 0, 16)

            Else

                Dim compressSize As Long

                oStream.Write(common.asciiToBytes("SIMISA@F"), 0, 8)
                ' The size written here is the uncompressed length. It has to be recorded before
                ' the compression call shrinks shapeData.
                oStream.Write(common.uint32ToBytes(shapeData.Length), 0, 4)
                oStream.Write(common.asciiToBytes("@@@@"), 0, 4)
                ' ZlibCompress replaces the contents of shapeData and returns the compressed byte
                ' count. The array is then cut to that size so only compressed bytes are written.
                compressSize = common.ZlibCompress(shapeData)
                ReDim Preserve shapeData(compressSize - 1)

            End If

            oStream.Write(shapeData, 0, shapeData.Length)
            oStream.Close()

        Catch e As Exception

            ' The nested Try lets the close attempt fail quietly, for example when File.Open
            ' itself threw and oStream was never assigned.
            Try : oStream.Close() : Catch : End Try
            MsgBox("Unable to save shape file:" & vbCrLf & vbCrLf & e.Message)
            Return False

        End Try

        ' This file is written only after the shape file succeeded. A failure here returns False
        ' even though the shape file is already on disk.
        If writeSd = True Then

            Dim sdStream As StreamWriter

            Try

                ' Encoding.Unicode writes the text as UTF-16, and False overwrites any existing
                ' file.
                sdStream = New StreamWriter(shapeFile & "d", False, System.Text.Encoding.Unicode)

                'Write simple SD file:

                sdStream.WriteLine("SIMISA@@@@@@@@@@JINX0t1t______")
                sdStream.WriteLine("")
                sdStream.WriteLine("shape ( " & shapeName)
                sdStream.WriteLine("      ESD_Detail_Level ( 0 )")
                sdStream.WriteLine("      ESD_Alternative_Texture ( 2 )")
                sdStream.WriteLine("      ESD_No_Visual_Obstruction ()")
                sdStream.WriteLine(")")

                sdStream.Close()

            Catch e As Exception

                Try : sdStream.Close() : Catch : End Try
                MsgBox("Unable to save shape data file:" & vbCrLf & vbCrLf & e.Message)
                Return False

            End Try

        End If


        Return True

    End Function
    ''' <summary>
    ''' Returns n tab characters. For n of zero or less the loop never runs and the result is
    ''' Nothing.
    ''' </summary>
    Public Shared Function indent(ByVal n As Integer) As String

        Dim i As Integer
        Dim s As String

        For i = 1 To n

            s &= vbTab

        Next

        Return s

    End Function
    ''' <summary>
    ''' Formats the low 32 bits as eight lowercase hex digits. 255 gives "ff", padded to "000000ff".
    ''' A wider value such as &amp;H1000000AB gives nine digits, and Mid keeps the last eight,
    ''' "000000ab". A negative value keeps the low eight digits of its 16-digit form.
    ''' </summary>
    Public Shared Function dwordToString(ByVal dword As Int64) As String

        Dim s As String

        s = Hex(dword).ToLower

        Do Until s.Length >= 8

            s = "0" & s

        Loop

        s = Mid$(s, s.Length - 7, 8)

        Return s

    End Function

    ''' <summary>
    ''' Works as a running sum: add accumulates components and counts them in n, and normalise turns
    ''' the sum into an average.
    ''' </summary>
    Public Structure normal

        Public idx As Integer
        Public nx, ny, nz As Single
        ''' <summary>
        ''' n counts accumulated normals. isFaceNormalSet treats n &gt; 0 as "set", and clear resets
        ''' it to 0.
        ''' </summary>
        Public n As Integer

        Public Sub add(ByVal normal As normal)

            nx += normal.nx
            ny += normal.ny
            nz += normal.nz
            n += 1

        End Sub
        Public Sub clear()
            nx = 0
            ny = 0
            nz = 0
            n = 0
        End Sub
        ''' <summary>
        ''' Divides by the count, so the result is the mean of the added vectors, not a vector
        ''' scaled to unit length. Afterwards n is 1, so a second call leaves the values as they
        ''' are. It expects at least one prior add.
        ''' </summary>
        Public Sub normalise()

            nx = CType(Math.Round(nx / n, 5), Single)
            ny = CType(Math.Round(ny / n, 5), Single)
            nz = CType(Math.Round(nz / n, 5), Single)

            n = 1

        End Sub
        ''' <summary>
        ''' Scales by d and rounds to 5 decimals without touching n. calcNormal uses it to make its
        ''' normal unit length.
        ''' </summary>
        Public Sub divide(ByVal d As Single)

            nx = CType(Math.Round(nx / d, 5), Single)
            ny = CType(Math.Round(ny / d, 5), Single)
            nz = CType(Math.Round(nz / d, 5), Single)

        End Sub

    End Structure
    Public Structure vertex

        Public x, y, z As Single

        Public uv() As _uv
        Public normal As normal
        ''' <summary>
        ''' Resets the position, drops the uv array and resets the normal.
        ''' </summary>
        Public Function clear()

            x = 0
            y = 0
            z = 0
            uv = Nothing
            normal.clear()

            Return Nothing

        End Function
        ''' <summary>
        ''' Compares position only, by exact Single equality; uv and normal are ignored.
        ''' </summary>
        Public Function isEqualTo(ByVal _vertex As vertex) As Boolean

            If Me.x = _vertex.x And Me.y = _vertex.y And Me.z = _vertex.z Then

                Return True

            Else

                Return False

            End If

        End Function
        ''' <summary>
        ''' The uv array is Nothing until setuv or adduv runs. Reading its Length then throws, and
        ''' the Catch reports 0 instead.
        ''' </summary>
        Public ReadOnly Property uvcount() As Integer
            Get
                Try

                    Return uv.Length

                Catch

                    Return 0

                End Try
            End Get
        End Property
        ''' <summary>
        ''' Replaces any existing coordinates with one uv pair.
        ''' </summary>
        Public Function setuv(ByVal u As Single, ByVal v As Single)

            ReDim Me.uv(0)
            uv(0).u = u
            uv(0).v = v

            Return Nothing

        End Function
        ''' <summary>
        ''' Appends a uv pair. Each call reallocates the array one element larger, keeping the
        ''' earlier pairs.
        ''' </summary>
        Public Function adduv(ByVal u As Single, ByVal v As Single)

            Dim i As Integer

            i = uvcount

            ReDim Preserve Me.uv(i)
            uv(i).u = u
            uv(i).v = v

            Return Nothing

        End Function
        ''' <summary>
        ''' Returns 12 bytes, x, y and z at offsets 0, 4 and 8, each rounded to 4 decimals before
        ''' conversion. tsPoint.getBytes does not round.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim vertexData(11) As Byte

                singleToBytes(CType(Math.Round(Me.x, 4), Single)).CopyTo(vertexData, 0)
                singleToBytes(CType(Math.Round(Me.y, 4), Single)).CopyTo(vertexData, 4)
                singleToBytes(CType(Math.Round(Me.z, 4), Single)).CopyTo(vertexData, 8)

                Return vertexData
            End Get
        End Property

        Structure _uv
            Public u, v As Single
        End Structure

    End Structure

    ''' <summary>
    ''' A growable face list; add and addface do the same thing.
    ''' </summary>
    Public Structure tsObjFaces

        Public face() As tsObjFace

        Public ReadOnly Property count() As Integer
            Get
                Try

                    Return face.Length

                Catch

                    Return 0

                End Try
            End Get
        End Property
        ''' <summary>
        ''' Each add reallocates the array one element larger. A count of 0 for a Nothing array
        ''' makes the first add create a one-element array.
        ''' </summary>
        Public Function add(ByVal newface As tsObjFace)

            Dim i As Integer = Me.count

            ReDim Preserve face(i)
            face(i) = newface

            Return Nothing

        End Function
        Public Function addface(ByVal newface As tsObjFace)

            Dim i As Integer = Me.count

            ReDim Preserve face(i)
            face(i) = newface

            Return Nothing

        End Function

    End Structure
    ''' <summary>
    ''' A face list like tsObjFaces, with clear added. It is the input type for tsObjects.addfaces.
    ''' </summary>
    Public Structure tsFaces

        Public face() As tsObjFace

        Public ReadOnly Property count() As Integer
            Get
                Try

                    Return face.Length

                Catch

                    Return 0

                End Try
            End Get
        End Property
        Public Sub clear()
            face = Nothing
        End Sub
        Public Function add(ByVal newface As tsObjFace)

            Dim i As Integer = Me.count

            ReDim Preserve face(i)
            face(i) = newface

            Return Nothing

        End Function

    End Structure
    ''' <summary>
    ''' A triangle of three full vertices, plus a face normal, material index and smoothing group,
    ''' each material and group stored in one byte.
    ''' </summary>
    Public Structure tsObjFace

        Public materialIdx, smoothGroup As Byte
        Public vertex1, vertex2, vertex3 As vertex
        Public normal As normal
        Public Sub clear()

            Me.vertex1.clear()
            Me.vertex2.clear()
            Me.vertex3.clear()
            Me.normal.clear()
            Me.smoothGroup = 0
            Me.materialIdx = 0

        End Sub
        ''' <summary>
        ''' normal is a Structure, so each vertex gets its own copy; changing one later does not
        ''' affect the others.
        ''' </summary>
        Public Sub setVertexNormalsToFaceNormal()

            Me.vertex1.normal = Me.normal
            Me.vertex2.normal = Me.normal
            Me.vertex3.normal = Me.normal

        End Sub
        ''' <summary>
        ''' True once calcNormal has run or a normal has been added, since both leave normal.n above
        ''' 0.
        ''' </summary>
        Public ReadOnly Property isFaceNormalSet()
            Get
                Return Me.normal.n > 0
            End Get
        End Property
        ''' <summary>
        ''' The face normal is the cross product of edges v1→v2 and v1→v3, scaled to unit length.
        ''' For (0,0,0), (1,0,0), (0,1,0) the edges are (1,0,0) and (0,1,0), giving (0,0,1).
        ''' Swapping the vertex order flips the sign.
        ''' </summary>
        Public Sub calcNormal()

            Dim length, a1, a2, a3, b1, b2, b3 As Single

            a1 = Me.vertex2.x - Me.vertex1.x
            a2 = Me.vertex2.y - Me.vertex1.y
            a3 = Me.vertex2.z - Me.vertex1.z
            b1 = Me.vertex3.x - Me.vertex1.x
            b2 = Me.vertex3.y - Me.vertex1.y
            b3 = Me.vertex3.z - Me.vertex1.z

            Me.normal.nx = a2 * b3 - a3 * b2
            Me.normal.ny = a3 * b1 - a1 * b3
            Me.normal.nz = a1 * b2 - a2 * b1
            Me.normal.n = 1

            ' The squares are worked out in Double and then narrowed back to Single.
            length = CType(Math.Sqrt(normal.nx ^ 2 + normal.ny ^ 2 + normal.nz ^ 2), Single)

            ' For a degenerate triangle the cross product is zero. Then nothing is divided, so the
            ' normal stays (0,0,0) with n = 1.
            If length > 0 Then

                Me.normal.divide(length)

            End If

        End Sub

    End Structure

    ''' <summary>
    ''' Keeps uv point indices both as an array and as a space-separated string, each index followed
    ''' by one space.
    ''' </summary>
    Public Structure _uvPoints

        Public uvPointIdx() As Integer

        Public text As String
        ''' <summary>
        ''' Returns the position of the new entry, which is the count before adding.
        ''' </summary>
        Public Function add(ByVal _uvpointIdx As Object) As Integer

            Dim i As Integer = Me.count

            ReDim Preserve Me.uvPointIdx(i)
            Me.uvPointIdx(i) = CInt(_uvpointIdx)
            Me.text &= _uvpointIdx & " "

            Return i

        End Function
        Public ReadOnly Property count() As Integer
            Get
                Try

                    Return Me.uvPointIdx.Length

                Catch

                    Return 0

                End Try
            End Get
        End Property

    End Structure
    ''' <summary>
    ''' Serialises as 12 bytes, x, y and z at offsets 0, 4 and 8, without rounding.
    ''' </summary>
    Public Structure tsPoint

        Public x, y, z As Single
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim pointData(11) As Byte

                singleToBytes(x).CopyTo(pointData, 0)
                singleToBytes(y).CopyTo(pointData, 4)
                singleToBytes(z).CopyTo(pointData, 8)

                Return pointData
            End Get
        End Property

    End Structure
    ''' <summary>
    ''' Serialises as 8 bytes, u at offset 0 and v at offset 4.
    ''' </summary>
    Public Structure tsUvPoint

        Public u, v As Single
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim uvPointDataBytes(7) As Byte

                singleToBytes(u).CopyTo(uvPointDataBytes, 0)
                singleToBytes(v).CopyTo(uvPointDataBytes, 4)

                Return uvPointDataBytes
            End Get
        End Property

    End Structure
    Partial Structure tsShape

        Public shape_header As tsShapeHeader
        ''' <summary>
        ''' Because these are Shared, every tsShape value and every mstsShapeClass instance reads
        ''' and writes the same collections.
        ''' </summary>
        Public Shared objects As tsStructure
        Public Shared materials As tsMaterials
        Public Shared volumes As tsVolumes
        Private compress As Boolean
        Public Shared texture_filter_names As tsFilterMode
        Public Shared points As tsPoints
        Public Shared uvpoints As tsUvPoints
        Public Shared normals As tsNormals
        Public Shared sort_vectors As tsSortVectors
        Public Shared colours As tsColours
        Public Shared matrices As tsMatrices
        Public Shared images As tsImages
        Public Shared textures As tsTextures
        Public Shared light_materials As tsLightMats
        Public Shared light_model_cfgs As tsLightModelCfgs
        Public Shared lod_controls As tsLodControls
        Public Shared vtx_states As tsVtxStates
        Public Shared prim_states As tsPrimStates
        Public Shared shader_names As tsShaders

        ''' <summary>
        ''' Adds a distance level to lod control 0, first creating that control and a volume if none
        ''' exists, as populate does. It always returns Nothing.
        ''' </summary>
        Public Function addLod(ByVal distance As Single) As Object

            If lod_controls.count = 0 Then

                lod_controls.add()
                volumes.add()

            End If

            tsLodControls.lod_control(0).distance_levels.add(distance)

            Return Nothing

        End Function

        Partial Structure tsObjects

            Public obj() As tsObject

            ''' <summary>
            ''' A Nothing array makes Length throw, so the Catch yields 0 for an empty list.
            ''' </summary>
            Public ReadOnly Property count()
                Get
                    Try

                        Return obj.Length

                    Catch

                        Return 0

                    End Try
                End Get
            End Property
            ''' <summary>
            ''' Appends an object unless its name is already taken, or unless it and an existing
            ''' object would both be roots (empty parent). Each case returns its own error value.
            ''' Success returns Nothing, so callers can test for a non-Nothing result.
            ''' </summary>
            Public Function add(ByVal name As String, _
                                ByVal subobjectid As Long, _
                                ByVal parent As String, _
                                ByVal origin_x As Single, ByVal origin_y As Single, ByVal origin_z As Single, _
                                Optional ByVal origin_rx As Single = 0, Optional ByVal origin_ry As Single = 0, Optional ByVal origin_rz As Single = 0)

                Dim i As Integer = CInt(count)
                Dim scanObj As Integer

                'Check if object or root parent already exists:
                For scanObj = 0 To (i - 1)

                    If obj(scanObj).name = name Then

                        Return dts_objadd_err_name_exists

                    End If

                    ' An object counts as a root when its parent is the empty string; this check
                    ' allows only one root.
                    If obj(scanObj).parent = "" And parent = "" Then

                        Return dts_objadd_err_root_exists

                    End If

                Next

                ReDim Preserve obj(i)

                obj(i).name = name
                obj(i).subObjectId = subobjectid
                obj(i).parent = parent

                ' Single.MinValue is taken to mean "no value given" and becomes 0. The rotations
                ' get no such treatment.
                If origin_x = Single.MinValue Then origin_x = 0F
                If origin_y = Single.MinValue Then origin_y = 0F
                If origin_z = Single.MinValue Then origin_z = 0F

                obj(i).origin_x = origin_x
                obj(i).origin_y = origin_y
                obj(i).origin_z = origin_z
                obj(i).origin_rx = origin_rx
                obj(i).origin_ry = origin_ry
                obj(i).origin_rz = origin_rz
                ' -1 is not a valid array index, so the new object starts with no matrix entry.
                obj(i).matrixIdx = -1

                Return Nothing

            End Function
            ''' <summary>
            ''' Finds the first object with this name and appends every face in faces to it,
            ''' computing each face normal first. Returns True even when faces is empty. When no
            ''' object matches it shows a message box and returns False.
            ''' </summary>
            Public Function addfaces(ByVal objectName As String, _
                                     ByVal faces As tsFaces) As Boolean

                Dim _objIdx, _faceIdx, _objCount As Integer

                _objCount = CInt(count)

                For _objIdx = 0 To (_objCount - 1)

                    If obj(_objIdx).name = objectName Then

                        _faceIdx = 0

                        For _faceIdx = 0 To (faces.count - 1)

                            ' faces is passed by value, but its face array is a reference type.
                            ' calcNormal therefore also updates the caller's array elements.
                            faces.face(_faceIdx).calcNormal()

                            obj(_objIdx).faces.addface(faces.face(_faceIdx))

                        Next


                        Return True

                    End If

                Next

                MsgBox("Object '" & objectName & "' does not exist")

                Return False

            End Function

        End Structure

    End Structure

End Class
