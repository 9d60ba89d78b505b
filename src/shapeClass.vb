''' <summary>
''' Builds a shape in memory from separate sections and writes it out as a nested, tab-indented text
''' block. The sections are header flags, bounding spheres, shader and filter names, points, texture
''' coordinates, normals, sort vectors and colours. Callers fill the sections through the public add
''' methods, each of which appends to one private structure's array and raises its count. addFace
''' instead appends three points, three uv points and one computed normal in a single call. toAscii
''' then collects each section's own text in a fixed order and wraps the result in a shape ( ... )
''' block.
''' </summary>
Public Class shapeClass
    ''' <summary>
    ''' Each section is a structure held directly in a field, so an add call made on the field
    ''' changes the stored value rather than a copy.
    ''' </summary>
    Dim volumes As volumeStruct
    Dim shapeHeader As headerStruct
    Dim shaders As shaderStruct
    Dim filters As filterStruct
    Dim points As pointsStruct
    Dim uvpoints As uvpointsStruct
    Dim normals As normalsStruct
    Dim sortvectors As sortVecStruct
    Dim colours As coloursStruct

    ''' <summary>
    ''' Shared by points, normals and sort vectors, which all store plain three-component values.
    ''' </summary>
    Public Structure xyzStruct
        Dim x As Single
        Dim y As Single
        Dim z As Single
    End Structure

    Public Structure uvStruct
        Dim u As Single
        Dim v As Single
    End Structure

    ''' <summary>
    ''' One triangle: the x, y, z position and the u, v texture coordinate of each of its three
    ''' corners, numbered 1 to 3.
    ''' </summary>
    Public Structure faceData
        Dim x1 As Single
        Dim x2 As Single
        Dim x3 As Single
        Dim y1 As Single
        Dim y2 As Single
        Dim y3 As Single
        Dim z1 As Single
        Dim z2 As Single
        Dim z3 As Single
        Dim u1 As Single
        Dim u2 As Single
        Dim u3 As Single
        Dim v1 As Single
        Dim v2 As Single
        Dim v3 As Single
    End Structure

    ''' <summary>
    ''' Output order is fixed here: the header comes first even though volumes is declared first.
    ''' Each section ends in a line break, so concatenation gives one line per entry; one point
    ''' (1,2,3) yields a points ( 1 line, a point ( 1 2 3 ) line and a closing ) line.
    ''' </summary>
    Public Function toAscii() As String
        Dim temp As String = "shape (" & common.crlf

        temp &= shapeHeader.toAscii
        temp &= volumes.toAscii
        temp &= shaders.toAscii
        temp &= filters.toAscii
        temp &= points.toAscii
        temp &= uvpoints.toAscii
        temp &= normals.toAscii
        temp &= sortvectors.toAscii
        temp &= colours.toascii

        temp &= ")" & common.crlf

        Return temp
    End Function

    ''' <summary>
    ''' Holds two Long flag values that are written only as hexadecimal text.
    ''' </summary>
    Private Structure headerStruct
        Dim flag0 As Long
        Dim flag1 As Long

        Public Function toAscii() As String
            Dim temp0 As String = Hex(flag0)
            Dim temp1 As String = Hex(flag1)
            ' Left-pads with zeros to at least eight digits; flag0 = 255 gives Hex "FF", which
            ' becomes "000000FF".
            While temp0.Length < 8
                temp0 = "0" & temp0
            End While
            While temp1.Length < 8
                temp1 = "0" & temp1
            End While

            Return common.tab & "shape_header ( " & temp0 & " " & temp1 & " )" & common.crlf
        End Function


    End Structure

    Private Structure volumeStruct
        Dim volume() As volsphereStruct
        Dim count As Integer
        Dim tag As String

        ''' <summary>
        ''' One bounding sphere, given by its centre and its radius.
        ''' </summary>
        Structure volsphereStruct
            Dim x As Single
            Dim y As Single
            Dim z As Single
            Dim radius As Single

            Function toAscii() As String
                Dim temp As String = common.tab & common.tab & "vol_sphere (" & common.crlf

                ' The radius is written on the same line, straight after the closing bracket of
                ' the centre vector.
                temp &= common.tab & common.tab & common.tab & "vector ( " & x & " " & y & " " & z & " )"
                temp &= " " & radius & common.crlf
                temp &= common.tab & common.tab & ")" & common.crlf

                Return temp
            End Function

            Function toBytes() As Byte()

            End Function
        End Structure

        ''' <summary>
        ''' Loops to count rather than to the array length, because add can leave spare slots at the
        ''' end of the array.
        ''' </summary>
        Public Function toAscii() As String
            Dim temp As String = common.tab & "volumes ( " & count & common.crlf
            For i As Integer = 0 To count - 1
                temp &= volume(i).toAscii
            Next
            temp &= common.tab & ")" & common.crlf
            Return temp
        End Function

        ''' <summary>
        ''' The first call creates a one-slot array. Later calls ReDim Preserve to an upper bound of
        ''' count + 1, which keeps earlier entries and leaves extra slots. For example, after a
        ''' second add the array has three slots, index 1 holds the new sphere and count is 2.
        ''' count, not the array size, marks how many entries are valid.
        ''' </summary>
        Public Function add(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal radius As Single)
            If count = 0 Then
                ReDim volume(0)
            Else
                ReDim Preserve volume(count + 1)
            End If

            volume(count).x = x
            volume(count).y = y
            volume(count).z = z
            volume(count).radius = radius

            count += 1
        End Function
    End Structure

    ''' <summary>
    ''' Shader names are written verbatim inside named_shader, with no quoting or escaping.
    ''' </summary>
    Private Structure shaderStruct
        Dim shader() As String
        Dim count As Integer

        Public Function toAscii() As String
            Dim temp As String = common.tab & "shader_names ( " & count & common.crlf
            For i As Integer = 0 To count - 1
                temp &= common.tab & common.tab & "named_shader ( " & shader(i) & " )" & common.crlf
            Next
            temp &= common.tab & ")" & common.crlf
            Return temp
        End Function

        ''' <summary>
        ''' Uses the same growth rule as the volumes add: count marks the valid entries.
        ''' </summary>
        Public Function add(ByVal shaderName As String)
            If count = 0 Then
                ReDim shader(0)
            Else
                ReDim Preserve shader(count + 1)
            End If

            shader(count) = shaderName

            count += 1
        End Function
    End Structure

    ''' <summary>
    ''' Filter names are written verbatim inside named_filter_mode entries.
    ''' </summary>
    Private Structure filterStruct
        Dim filter() As String
        Dim count As Integer

        Public Function toAscii() As String
            Dim temp As String = common.tab & "texture_filter_names ( " & count & common.crlf
            For i As Integer = 0 To count - 1
                temp &= common.tab & common.tab & "named_filter_mode ( " & filter(i) & " )" & common.crlf
            Next
            temp &= common.tab & ")" & common.crlf
            Return temp
        End Function

        ''' <summary>
        ''' Uses the same growth rule as the other sections, so the filter array can be longer than
        ''' count.
        ''' </summary>
        Public Function add(ByVal filterName As String)
            If count = 0 Then
                ReDim filter(0)
            Else
                ReDim Preserve filter(count + 1)
            End If

            filter(count) = filterName

            count += 1
        End Function
    End Structure

    ''' <summary>
    ''' Holds vertex positions, whether added directly or three at a time by addFace.
    ''' </summary>
    Private Structure pointsStruct
        Dim points() As xyzStruct
        Dim count As Integer

        Public Function toAscii() As String
            Dim temp As String = common.tab & "points ( " & count & common.crlf
            For i As Integer = 0 To count - 1
                temp &= common.tab & common.tab & "point ( " & points(i).x & " " & points(i).y & " " & points(i).z & " )" & common.crlf
            Next
            temp &= common.tab & ")" & common.crlf
            Return temp
        End Function

        Public Function add(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            If count = 0 Then
                ReDim points(0)
            Else
                ReDim Preserve points(count + 1)
            End If

            points(count).x = x
            points(count).y = y
            points(count).z = z

            count += 1
        End Function
    End Structure

    ''' <summary>
    ''' Holds texture coordinates; addFace appends them in step with points, so entry i matches
    ''' point i when only addFace is used.
    ''' </summary>
    Private Structure uvpointsStruct
        Dim uvpoints() As uvStruct
        Dim count As Integer

        Public Function toAscii() As String
            Dim temp As String = common.tab & "uvpoints ( " & count & common.crlf
            For i As Integer = 0 To count - 1
                temp &= common.tab & common.tab & "uvpoint ( " & uvpoints(i).u & " " & uvpoints(i).v & " )" & common.crlf
            Next
            temp &= common.tab & ")" & common.crlf
            Return temp
        End Function

        Public Function add(ByVal u As Single, ByVal v As Single)
            If count = 0 Then
                ReDim uvpoints(0)
            Else
                ReDim Preserve uvpoints(count + 1)
            End If

            uvpoints(count).u = u
            uvpoints(count).v = v

            count += 1
        End Function
    End Structure

    ''' <summary>
    ''' Each normal is written as a vector entry rather than under a name of its own.
    ''' </summary>
    Private Structure normalsStruct
        Dim normals() As xyzStruct
        Dim count As Integer

        Public Function toAscii() As String
            Dim temp As String = common.tab & "normals ( " & count & common.crlf
            For i As Integer = 0 To count - 1
                temp &= common.tab & common.tab & "vector ( " & normals(i).x & " " & normals(i).y & " " & normals(i).z & " )" & common.crlf
            Next
            temp &= common.tab & ")" & common.crlf
            Return temp
        End Function

        Public Function add(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            If count = 0 Then
                ReDim normals(0)
            Else
                ReDim Preserve normals(count + 1)
            End If

            normals(count).x = x
            normals(count).y = y
            normals(count).z = z

            count += 1
        End Function
    End Structure

    ''' <summary>
    ''' Sort vectors come only from addSortVec; addFace never touches them.
    ''' </summary>
    Private Structure sortVecStruct
        Dim sortVec() As xyzStruct
        Dim count As Integer

        Public Function toAscii() As String
            Dim temp As String = common.tab & "sort_vectors ( " & count & common.crlf
            For i As Integer = 0 To count - 1
                temp &= common.tab & common.tab & "vector ( " & sortVec(i).x & " " & sortVec(i).y & " " & sortVec(i).z & " )" & common.crlf
            Next
            temp &= common.tab & ")" & common.crlf
            Return temp
        End Function

        Public Function add(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            If count = 0 Then
                ReDim sortVec(0)
            Else
                ReDim Preserve sortVec(count + 1)
            End If

            sortVec(count).x = x
            sortVec(count).y = y
            sortVec(count).z = z

            count += 1
        End Function
    End Structure

    ''' <summary>
    ''' Always writes an empty colours block with a zero count, whatever the value of count.
    ''' </summary>
    Private Structure coloursStruct
        Dim count As Integer

        Public Function toascii() As String
            Return common.tab & "colours ( 0 )" & common.crlf
        End Function
    End Structure

    ''' <summary>
    ''' Each wrapper calls add on the field itself, so the appended entry stays in this shape.
    ''' </summary>
    Public Function addVolume(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal radius As Single)
        volumes.add(x, y, z, radius)
    End Function

    Public Function addShader(ByVal shaderName As String)
        shaders.add(shaderName)
    End Function

    Public Function addFilter(ByVal filterName As String)
        filters.add(filterName)
    End Function

    Public Function addPoint(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        points.add(x, y, z)
    End Function

    Public Function addUvPoint(ByVal u As Single, ByVal v As Single)
        uvpoints.add(u, v)
    End Function

    Public Function addNormal(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        normals.add(x, y, z)
    End Function

    Public Function addSortVec(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        sortvectors.add(x, y, z)
    End Function

    ''' <summary>
    ''' Corners are never shared with earlier faces. After n faces added only this way, there are 3n
    ''' points, 3n uv points and n normals, so normal i belongs to points 3i to 3i+2.
    ''' </summary>
    Public Function addFace(ByVal face As faceData)
        Dim dx As Single
        Dim dy As Single
        Dim dz As Single
        Dim l As Single
        Dim tx1 As Single, tx2 As Single, tx3 As Single, ty1 As Single, ty2 As Single, ty3 As Single
        Dim x1 As Single, x2 As Single, x3 As Single, y1 As Single, y2 As Single, y3 As Single, z1 As Single, z2 As Single, z3 As Single
        Dim u1 As Single, u2 As Single, u3 As Single, v1 As Single, v2 As Single, v3 As Single

        x1 = face.x1
        x2 = face.x2
        x3 = face.x3
        y1 = face.y1
        y2 = face.y2
        y3 = face.y3
        z1 = face.z1
        z2 = face.z2
        z3 = face.z3

        u1 = face.u1
        u2 = face.u2
        u3 = face.u3
        v1 = face.v1
        v2 = face.v2
        v3 = face.v3

        points.add(x1, y1, z1)
        points.add(x2, y2, z2)
        points.add(x3, y3, z3)

        uvpoints.add(u1, v1)
        uvpoints.add(u2, v2)
        uvpoints.add(u3, v3)

        ' tx is the edge B-A and ty is the edge B-C, both taken from the middle corner B.
        tx1 = x2 - x1 : ' B-A
        tx2 = y2 - y1 : ' B-A
        tx3 = z2 - z1 : ' B-A
        ty1 = x2 - x3 : ' B-C
        ty2 = y2 - y3 : ' B-C
        ty3 = z2 - z3 : ' B-C

        ' Computes the cross product ty × tx. For A=(0,0,0), B=(1,0,0), C=(0,1,0): tx=(1,0,0) and
        ' ty=(1,-1,0), giving (0,0,1), whose length is already 1.
        dx = tx3 * ty2 - tx2 * ty3
        dy = tx1 * ty3 - tx3 * ty1
        dz = tx2 * ty1 - tx1 * ty2


        ' Make the vector unit length
        l = Math.Sqrt(dx * dx + dy * dy + dz * dz)

        ' Collinear or repeated corners, such as (0,0,0), (1,0,0) and (2,0,0), give a zero vector.
        ' Setting the length to 1 avoids dividing by zero and leaves the vector at zero.
        If l = 0 Then
            l = 1
        End If

        dx /= l
        dy /= l
        dz /= l

        ' A zero normal left by the step above is replaced by the unit vector (0,1,0), so every
        ' face still gets a usable normal.
        If dx = 0 And dy = 0 And dz = 0 Then
            dx = 0 : dy = 1 : dz = 0
        End If

        ' Set the normal
        normals.add(dx, dy, dz)

    End Function


End Class
