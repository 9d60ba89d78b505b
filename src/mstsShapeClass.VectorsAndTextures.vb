' Holds the primitive tables of a shape (texture coordinates, normals, sort vectors, colours,
' transform matrices, image names, textures and light materials) and writes each one out in two
' forms. Each table is a growable array whose count reads zero while the array is Nothing, an add
' method that returns the index of the entry, and a getText and getBytes pair. Most add methods
' first search for an equal entry and reuse its index, so other tables can refer to entries by
' position. Textures and light materials do not hold names or colours themselves: they add them to
' the images, texture_filter_names and colours tables reached through tsShape and keep the
' returned indices. As a result, those tables change whenever a texture or light material is
' added. getText builds an indented, bracketed block headed by the count, and getBytes wraps each
' element's bytes in a child token and then wraps the joined result in one list token carrying the
' count.
Partial Class mstsShapeClass

    Partial Public Structure tsShape

#Region "Primitives"
        Partial Public Structure tsUvPoints
            ''' <summary>
            ''' Builds the text block line by line, for example with two points at depth n:
            ''' "uv_points ( 2", then one "uv_point ( u v )" line per point at depth n+1, then ")"
            ''' at depth n. With no points the result is the single line "uv_points ( 0 )".
            ''' </summary>
            Public ReadOnly Property getText(ByVal n As Object) As String
                Get
                    Dim retText As String
                    Dim u As String
                    Dim v As String
                    Dim i As Integer

                    retText = indent(n) & "uv_points ( " & count
                    ' When the table is not empty, the header ends the line so that the child
                    ' lines can follow. When it is empty, a space keeps the closing bracket on the
                    ' header line.
                    If count > 0 Then
                        retText = retText & vbCrLf
                    Else
                        retText = retText & " "
                    End If
                    For i = 0 To count - 1
                        u = uvpoint(i).u.ToString
                        v = uvpoint(i).v.ToString
                        retText = retText & indent(n + 1) & "uv_point ( " & u & " " & v & " )" & vbCrLf
                    Next i

                    ' The closing bracket is indented only when child lines came before it, which
                    ' matches the header choice above.
                    If count > 0 Then
                        retText = retText & indent(n)
                    End If
                    retText = retText & ")" & vbCrLf
                    Return retText
                End Get
            End Property
            ''' <summary>
            ''' Each point's bytes go into a child token with count -1, and these are appended in
            ''' index order. The joined bytes are then wrapped in the outer list token together with
            ''' the real count.
            ''' </summary>
            Public ReadOnly Property getBytes() As Byte()
                Get
                    Dim retBytes As Byte()
                    Dim i As Integer

                    For i = 0 To count - 1
                        appendBytes(retBytes, writeByteToken(8, uvpoint(i).getBytes, -1, ""))
                    Next i

                    Return writeByteToken(9, retBytes, count, "")
                End Get
            End Property
            ''' <summary>
            ''' Accessing Length on an array that is Nothing throws, so the Catch turns a cleared or
            ''' never-filled table into a count of 0. The loops in this structure rely on that,
            ''' because they run from 0 to count - 1.
            ''' </summary>
            Public ReadOnly Property count()
                Get
                    Try
                        Return uvpoint.Length
                    Catch
                        Return 0
                    End Try
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Normal table whose entries are shared by index. Equal normals are stored only once, so
        ''' an index returned by add stays valid until clear erases the array.
        ''' </summary>
        Public Structure tsNormals
            Public vector() As mstsShapeClass.vertex
            Public Sub clear()
                Erase vector
            End Sub
            ''' <summary>
            ''' Returns the index of an existing entry that has the same rounded components, or
            ''' appends a new entry and returns its index. For example, adding (0.70712, 0, 0.70708)
            ''' stores (0.7071, 0, 0.7071), and a later call with (0.70709, 0, 0.70711) rounds to
            ''' the same values and gets the same index back.
            ''' </summary>
            Public Function add(ByVal _vector As mstsShapeClass.normal) As Integer
                Dim endIdx As Integer
                Dim vectorIdx As Integer
                ' Rounding to four decimals happens before the search, so values that differ only
                ' beyond that precision count as equal, and the stored entry holds the rounded
                ' values.
                _vector.nx = Math.Round(_vector.nx, 4)
                _vector.ny = Math.Round(_vector.ny, 4)
                _vector.nz = Math.Round(_vector.nz, 4)

                ' endIdx is taken before the array grows, so it is both the current length and the
                ' index that the new entry will get.
                endIdx = count

                ' The scan is linear over every stored normal, so adding N normals costs on the
                ' order of N squared comparisons.
                For vectorIdx = 0 To count - 1
                    If (vector(vectorIdx).x = _vector.nx) And _
                       (vector(vectorIdx).y = _vector.ny) And _
                       (vector(vectorIdx).z = _vector.nz) Then
                        Return vectorIdx
                    End If
                Next vectorIdx
                ' ReDim Preserve with upper bound endIdx grows the array by exactly one element
                ' and keeps the existing entries. When the array is Nothing, endIdx is 0 and this
                ' creates a one-element array.
                ReDim Preserve vector(endIdx)
                vector(endIdx).x = _vector.nx
                vector(endIdx).y = _vector.ny
                vector(endIdx).z = _vector.nz
                Return endIdx
            End Function

            ''' <summary>
            ''' Wraps three separate components into a normal and sends it through add, so the same
            ''' rounding and reuse apply.
            ''' </summary>
            Public Function addNormal(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Integer
                Dim _vector As mstsShapeClass.normal
                _vector.nx = x
                _vector.ny = y
                _vector.nz = z
                Return add(_vector)
            End Function

            ''' <summary>
            ''' Uses the same layout rules as the other getText blocks, with one "vector ( x y z )"
            ''' line per stored normal.
            ''' </summary>
            Public ReadOnly Property getText(ByVal n As Object) As String
                Get
                    Dim i          As Integer
                    Dim retString As String
                    Dim x          As String
                    Dim y          As String
                    Dim z          As String
                    retString = indent(n) & "normals ( " & count
                    If count > 0 Then retString = retString & vbCrLf Else retString = retString & " "
                    For i = 0 To count - 1
                        x = vector(i).x.ToString
                        y = vector(i).y.ToString
                        z = vector(i).z.ToString
                        retString = retString & indent(n + 1) & "vector ( " & x & " " & y & " " & z & " )" & vbCrLf
                    Next i
                    If count > 0 Then retString = retString & indent(n)
                    retString = retString & ")" & vbCrLf
                    Return retString
                End Get
            End Property

            ''' <summary>
            ''' The child elements and the list use different token numbers from those in
            ''' tsSortVectors, even though both kinds of element are written as vectors.
            ''' </summary>
            Public ReadOnly Property getBytes() As Byte()
                Get
                    Dim retBytes As Byte()
                    Dim i As Integer

                    For i = 0 To count - 1
                        appendBytes(retBytes, writeByteToken(3, vector(i).getBytes, -1, ""))
                    Next i
                    Return writeByteToken(5, retBytes, count, "")
                End Get
            End Property

            Public ReadOnly Property count()
                Get
                    Try
                        Return vector.Length
                    Catch
                        Return 0
                    End Try
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Plain three-component vector. Its binary form is the three Single values written back to
        ''' back.
        ''' </summary>
        Public Structure tsVector
            Public x As Single
            Public y As Single
            Public z As Single
            Public ReadOnly Property getBytes() As Byte()
                Get
                    Dim retBytes As Byte()
                    ' An upper bound of 11 gives 12 bytes: x is copied at offset 0, y at offset 4
                    ' and z at offset 8, four bytes each.
                    ReDim retBytes(11)
                    singleToBytes(x).CopyTo(retBytes, 0)
                    singleToBytes(y).CopyTo(retBytes, 4)
                    singleToBytes(z).CopyTo(retBytes, 8)
                    Return retBytes
                End Get
            End Property
        End Structure
        ''' <summary>
        ''' Sort vector table. Unlike the normals, entries are never merged, so every add creates a
        ''' new slot.
        ''' </summary>
        Public Structure tsSortVectors
            Public vector() As mstsShapeClass.tsShape.tsVector
            Public ReadOnly Property count() As Integer
                Get
                    Try
                        Return vector.Length
                    Catch
                        Return 0
                    End Try
                End Get
            End Property
            Public Sub clear()
                Erase vector
            End Sub
            ''' <summary>
            ''' Appends a zero-filled vector and returns its index, for example 0 on an empty table
            ''' and then 1. The caller must set x, y and z through vector(index) afterwards.
            ''' </summary>
            Public Function add() As Integer
                Dim retIdx As Integer
                retIdx = count
                ReDim Preserve vector(retIdx)
                Return retIdx
            End Function
            Public ReadOnly Property getText(ByVal n As Integer) As String
                Get
                    Dim i As Integer
                    Dim retText As String
                    ' The components go straight into the string through concatenation, without a
                    ' separate ToString step.
                    retText = indent(n) & "sort_vectors ( " & count
                    If count > 0 Then
                        retText = retText & vbCrLf
                    Else
                        retText = retText & " "
                    End If
                    For i = 0 To count - 1
                        retText = retText & indent(n + 1) & "vector ( " & vector(i).x & " " & vector(i).y & " " & vector(i).z & " )" & vbCrLf
                    Next i
                    If count > 0 Then retText = retText & indent(n)
                    retText = retText & ")" & vbCrLf
                    Return retText
                End Get
            End Property
            ''' <summary>
            ''' Each vector's 12 bytes become a child token with count -1, and the joined bytes go
            ''' into the list token with the number of vectors.
            ''' </summary>
            Public ReadOnly Property getBytes() As Byte()
                Get
                    Dim retBytes As Byte() = Nothing
                    Dim i As Integer
                    For i = 0 To count - 1
                        appendBytes(retBytes, writeByteToken(3, vector(i).getBytes, -1, ""))
                    Next i
                    Return writeByteToken(76, retBytes, count, "")
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Colour table shared by index. Light materials add their colours here and keep only the
        ''' returned positions.
        ''' </summary>
        Public Structure tsColours
            Public colour() As mstsShapeModule.tsArgb
            Public Sub clear()
                Erase colour
            End Sub
            ''' <summary>
            ''' A colour counts as a duplicate only when all four channels match. For example,
            ''' adding (a 1, r 0.5, g 0.5, b 0.5) twice returns the same index both times, while
            ''' changing only the alpha value creates a new entry.
            ''' </summary>
            Public Function add(ByVal _colour As mstsShapeModule.tsArgb) As Integer
                Dim endIdx As Integer
                Dim i As Integer
                endIdx = count()
                For i = 0 To endIdx - 1
                    If colour(i).a = _colour.a And _
                       colour(i).r = _colour.r And _
                       colour(i).g = _colour.g And _
                       colour(i).b = _colour.b Then
                        Return i
                    End If
                Next i
                ReDim Preserve colour(endIdx)
                colour(endIdx) = _colour
                Return endIdx
            End Function
            ''' <summary>
            ''' Each line lists the channels in the order alpha, red, green, blue. The same layout
            ''' rules as the other tables decide the line breaks around an empty or filled list.
            ''' </summary>
            Public ReadOnly Property getText(ByVal n As Integer)
                Get
                    Dim i As Integer
                    getText = indent(n) & "colours ( " & count()
                    If count() > 0 Then
                        getText = getText & vbCrLf
                    Else
                        getText = getText & " "
                    End If
                    For i = 0 To count() - 1
                        getText = getText & indent(n + 1) & "colour ( "
                        getText = getText & colour(i).a & " "
                        getText = getText & colour(i).r & " "
                        getText = getText & colour(i).g & " "
                        getText = getText & colour(i).b & " )" & vbCrLf
                    Next i
                    If count() > 0 Then getText = getText & indent(n)
                    getText = getText & ")" & vbCrLf
                End Get
            End Property
            ''' <summary>
            ''' Each colour's own bytes become a child token, and the list token carries the number
            ''' of colours.
            ''' </summary>
            Public ReadOnly Property getBytes() As Byte()
                Get
                    Dim i As Integer
                    Dim retBytes As Byte()
                    For i = 0 To count - 1
                        appendBytes(retBytes, writeByteToken(10, colour(i).getbytes, -1, ""))
                    Next i

                    Return writeByteToken(11, retBytes, count, "")
                End Get
            End Property
            Public ReadOnly Property count() As Integer
                Get
                    Try
                        Return colour.Length
                    Catch
                        Return 0
                    End Try
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Transform matrix table. Entries are identified by name and parent index.
        ''' </summary>
        Public Structure tsMatrices
            Public matrix() As mstsShapeClass.tsShape.tsMatrix
            Public Sub clear()
                Erase matrix
            End Sub
            ''' <summary>
            ''' Reuse depends only on the name and the parent. A second matrix with the same name
            ''' and parent but different values returns the existing index and leaves the stored
            ''' values unchanged.
            ''' </summary>
            Public Function add(ByVal _matrix As mstsShapeClass.tsShape.tsMatrix) As Integer
                Dim endIdx As Integer
                Dim i As Integer
                endIdx = count
                For i = 0 To endIdx - 1
                    If matrix(i).name = _matrix.name And _
                       matrix(i).parent = _matrix.parent Then
                        Return i
                    End If
                Next i
                ReDim Preserve matrix(endIdx)
                matrix(endIdx) = _matrix
                Return endIdx
            End Function
            ''' <summary>
            ''' Builds a matrix whose upper three-by-three block is the identity and whose fourth
            ''' row holds the origin, then adds it. For example, ("wheel", 0, 1, 2, 3) stores m41 =
            ''' 1, m42 = 2 and m43 = 3.
            ''' </summary>
            Public Function addMatrix(ByVal name As String, ByVal parent As Integer, ByVal origin_x As Single, ByVal origin_y As Single, ByVal origin_z As Single) As Integer
                Dim _matrix As mstsShapeClass.tsShape.tsMatrix
                With _matrix
                    .name = name
                    .parent = parent
                    .m11 = 1
                    .m12 = 0
                    .m13 = 0
                    .m21 = 0
                    .m22 = 1
                    .m23 = 0
                    .m31 = 0
                    .m32 = 0
                    .m33 = 1
                    .m41 = origin_x
                    .m42 = origin_y
                    .m43 = origin_z
                End With
                Return add(_matrix)
            End Function
            ''' <summary>
            ''' Each child line comes from the matrix's own getText at depth n+1. This block only
            ''' adds the header, the count and the closing bracket.
            ''' </summary>
            Public ReadOnly Property getText(ByVal n As Integer)
                Get
                    Dim i As Integer
                    getText = indent(n) & "matrices ( " & count
                    If count > 0 Then
                        getText = getText & vbCrLf
                    Else
                        getText = getText & " "
                    End If
                    For i = 0 To count - 1
                        getText = getText & matrix(i).getText(n + 1)
                    Next i
                    If count > 0 Then getText = getText & indent(n)
                    getText = getText & ")" & vbCrLf
                End Get
            End Property
            ''' <summary>
            ''' Unlike the other lists, each child token also receives the matrix name, so the
            ''' binary form keeps the name alongside the twelve values.
            ''' </summary>
            Public ReadOnly Property getBytes() As Byte()
                Get
                    Dim i As Integer
                    Dim retBytes As Byte()
                    retBytes = Nothing
                    For i = 0 To count - 1
                        appendBytes(retBytes, writeByteToken(65, matrix(i).getbytes, -1, matrix(i).name))
                    Next i
                    Return writeByteToken(66, retBytes, count, "")
                End Get
            End Property
            Public ReadOnly Property count() As Integer
                Get
                    Try
                        Return matrix.Length
                    Catch
                        Return 0
                    End Try
                End Get
            End Property
        End Structure
        ''' <summary>
        ''' Transform stored as four rows of three Single values plus a name and a parent index.
        ''' Rows m11 to m33 form the three-by-three part, and m41 to m43 hold the translation.
        ''' </summary>
        Public Structure tsMatrix
            Public name As String
            Public parent As Integer
            Public m11 As Single
            Public m12 As Single
            Public m13 As Single
            Public m21 As Single
            Public m22 As Single
            Public m23 As Single
            Public m31 As Single
            Public m32 As Single
            Public m33 As Single
            Public m41 As Single
            Public m42 As Single
            Public m43 As Single
            ''' <summary>
            ''' Fills this matrix in place with the same identity-and-origin layout that addMatrix
            ''' builds, without adding it to any table.
            ''' </summary>
            Public Function setMatrix(ByVal _name As String, ByVal _parent As Integer, ByVal x As Single, ByVal y As Single, ByVal z As Single) As Integer
                name = _name
                parent = _parent
                m11 = 1
                m12 = 0
                m13 = 0
                m21 = 0
                m22 = 1
                m23 = 0
                m31 = 0
                m32 = 0
                m33 = 1
                m41 = x
                m42 = y
                m43 = z
            End Function
            ''' <summary>
            ''' Writes "matrix name ( ... )" followed by the twelve values in row order, m11 to m43,
            ''' on one line. The name is written as it is, without quotes.
            ''' </summary>
            Public ReadOnly Property getText(ByVal n As Integer)
                Get
                    getText = indent(n) & "matrix " & name & " ( "
                    getText = getText & m11 & " "
                    getText = getText & m12 & " "
                    getText = getText & m13 & " "
                    getText = getText & m21 & " "
                    getText = getText & m22 & " "
                    getText = getText & m23 & " "
                    getText = getText & m31 & " "
                    getText = getText & m32 & " "
                    getText = getText & m33 & " "
                    getText = getText & m41 & " "
                    getText = getText & m42 & " "
                    getText = getText & m43 & " )" & vbCrLf
                End Get
            End Property
            ''' <summary>
            ''' Appends the twelve values in the same row order as the text form, so the two outputs
            ''' list the values identically.
            ''' </summary>
            Public ReadOnly Property getbytes() As Byte()
                Get
                    Dim retBytes As Byte()
                    retBytes = Nothing
                    appendBytes(retBytes, singleToBytes(m11))
                    appendBytes(retBytes, singleToBytes(m12))
                    appendBytes(retBytes, singleToBytes(m13))
                    appendBytes(retBytes, singleToBytes(m21))
                    appendBytes(retBytes, singleToBytes(m22))
                    appendBytes(retBytes, singleToBytes(m23))
                    appendBytes(retBytes, singleToBytes(m31))
                    appendBytes(retBytes, singleToBytes(m32))
                    appendBytes(retBytes, singleToBytes(m33))
                    appendBytes(retBytes, singleToBytes(m41))
                    appendBytes(retBytes, singleToBytes(m42))
                    appendBytes(retBytes, singleToBytes(m43))
                    Return retBytes
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Image name table. Textures refer to these names by index through imageIdx.
        ''' </summary>
        Public Structure tsImages
            Public image() As mstsShapeClass.tsShape.tsImages.tsImage
            Public ReadOnly Property count() As Integer
                Get
                    Try
                        Return image.Length
                    Catch
                        Return 0
                    End Try
                End Get
            End Property
            Public Sub clear()
                Erase image
            End Sub
            ''' <summary>
            ''' Exact, case-sensitive name match: the same string returns its existing index, and
            ''' any difference in spelling or case adds a new entry.
            ''' </summary>
            Public Function add(ByVal _image As String)
                Dim endIdx As Integer
                Dim i As Integer
                endIdx = count
                For i = 0 To count - 1
                    If image(i).name = _image Then
                        Return i
                    End If
                Next i
                ReDim Preserve image(endIdx)
                image(endIdx).name = _image
                Return endIdx
            End Function
            Public ReadOnly Property getText(ByVal n As Integer) As String
                Get
                    Dim i     As Integer
                    Dim name  As String
                    getText = indent(n) & "images ( " & count
                    If count > 0 Then getText = getText & vbCrLf Else getText = getText & " "
                    For i = 0 To count - 1
                        name = image(i).name
                        ' A name that contains a space is wrapped in double quotes so it stays one
                        ' value in the text form. For example, my tex.ace is written as "my
                        ' tex.ace", while names without spaces are left bare.
                        If InStr(name, " ") > 0 Then name = """" & name & """"
                        getText = getText & indent(n + 1) & "image ( " & name & " )" & vbCrLf
                    Next i
                    If count > 0 Then getText = getText & indent(n)
                    getText = getText & ")" & vbCrLf
                End Get
            End Property
            ''' <summary>
            ''' Each image's length-prefixed bytes become a child token, and the list token carries
            ''' the number of images.
            ''' </summary>
            Public ReadOnly Property getBytes() As Byte()
                Get
                    Dim i As Integer
                    Dim retBytes As Byte()

                    For i = 0 To count - 1
                        appendBytes(retBytes, writeByteToken(13, image(i).getBytes, -1, ""))
                    Next i

                    Return writeByteToken(14, retBytes, count, "")
                End Get
            End Property
            Public Structure tsImage
                Public name As String

                Public ReadOnly Property getBytes() As Byte()
                    Get
                        Dim retBytes As Byte()
                        ' The buffer holds a two-byte character count followed by two bytes per
                        ' character. For example, a five-character name gives an upper bound of
                        ' 11, which is 12 bytes, and the string is copied from offset 2.
                        ReDim retBytes(name.Length * 2 + 1)
                        uint16ToBytes(name.Length).CopyTo(retBytes, 0)
                        stringToBytes(name).CopyTo(retBytes, 2)
                        Return retBytes
                    End Get
                End Property
            End Structure
        End Structure

        ''' <summary>
        ''' Texture table. Each entry holds indices into the images and texture filter name tables
        ''' rather than the names themselves.
        ''' </summary>
        Public Structure tsTextures
            Public texture() As mstsShapeClass.tsShape.tsTextures.tsTexture
            Public Sub clear()
                Erase texture
            End Sub
            ''' <summary>
            ''' A texture is reused only when all four fields match: image index, filter index, LOD
            ''' bias and border colour. Leaving out the optional arguments compares against a bias
            ''' of 0 and a border of &amp;HFF000000.
            ''' </summary>
            Public Function add(ByVal imageIdx As Integer, ByVal filterIdx As Integer, Optional ByVal mipmaplodbias As Single = 0, Optional ByVal bordercolour As Long = &HFF000000) As Integer
                Dim endIdx As Integer
                Dim idx    As Integer

                endIdx = count

                For idx = 0 To endIdx - 1
                    If texture(idx).imageIdx = imageIdx And texture(idx).filterIdx = filterIdx And _
                       texture(idx).mipMapLodBias = mipmaplodbias And texture(idx).borderColour = bordercolour Then
                       Return idx
                    End If
                Next idx

                ReDim Preserve texture(endIdx)
                texture(endIdx).imageIdx = imageIdx
                texture(endIdx).filterIdx = filterIdx
                texture(endIdx).mipMapLodBias = mipmaplodbias
                texture(endIdx).borderColour = bordercolour 'Optional
                Return endIdx
            End Function


            ''' <summary>
            ''' Resolves the image name and the filter name to indices in their shared tables,
            ''' adding them when they are new, and then adds the texture. Calling it twice with the
            ''' same strings therefore returns the same texture index and adds nothing new.
            ''' </summary>
            Public Function addTexture(ByVal image As String, ByVal filter As String, Optional ByVal mipmaplodbias As Single = 0, Optional ByVal bordercolour As Long = &HFF000000) As Integer

                Dim imgIdx    As Integer
                Dim filterIdx As Integer

                imgIdx = tsShape.images.add(image)
                filterIdx = tsShape.texture_filter_names.add(filter)

                Return add(imgIdx, filterIdx, mipmaplodbias, bordercolour)

            End Function

            Public ReadOnly Property getText(ByVal n As Integer) As String
                Get
                    Dim i As Integer
                    Dim x As String

                    getText = indent(n) & "textures ( " & count
                    If count > 0 Then getText = getText & vbCrLf Else getText = getText & " "
                    For i = 0 To count - 1
                        ' Hex gives the border colour in uppercase without leading zeros, so it is
                        ' lowered and left-padded to eight digits. For example, &HFF becomes
                        ' "000000ff" and &HFF000000 becomes "ff000000".
                        x = LCase(Hex(texture(i).borderColour))
                        While x.Length < 8
                            x = "0" & x
                        End While
                        ' The last eight characters are kept, so a value whose hex form is longer
                        ' than eight digits is cut down to its low 32 bits.
                        x = Mid(x, x.Length - 7, 8)
                        getText = getText & _
                                  indent(n + 1) & _
                                  "texture ( " & _
                                  texture(i).imageIdx & " " & _
                                  texture(i).filterIdx & " " & _
                                  texture(i).mipMapLodBias & " " & _
                                  x & _
                                  " )" & vbCrLf
                    Next i
                    If count > 0 Then getText = getText & indent(n)
                    getText = getText & ")" & vbCrLf
                End Get
            End Property

            ''' <summary>
            ''' Each texture's 16 bytes become a child token, and the list token carries the number
            ''' of textures.
            ''' </summary>
            Public ReadOnly Property getBytes() As Byte()
                Get
                    Dim i As Integer
                    Dim retBytes As Byte()

                    For i = 0 To count - 1
                        appendBytes(retBytes, writeByteToken(15, texture(i).getBytes, -1, ""))
                    Next i

                    Return writeByteToken(16, retBytes, count, "")
                End Get
            End Property
            Public ReadOnly Property count()
                Get
                    Try
                        Return texture.Length
                    Catch
                        Return 0
                    End Try
                End Get
            End Property
            Public Structure tsTexture
                Public imageIdx As Integer
                Public filterIdx As Integer
                Public mipMapLodBias As Single
                Public borderColour As Long

                Public ReadOnly Property getBytes() As Byte()
                    Get
                        Dim retBytes As Byte()
                        ' The 16 bytes are laid out as image index at offset 0, filter index at 4,
                        ' LOD bias at 8 and border colour at 12, four bytes each.
                        ReDim retBytes(15)
                        uint32ToBytes(imageIdx).CopyTo(retBytes, 0)
                        uint32ToBytes(filterIdx).CopyTo(retBytes, 4)
                        singleToBytes(mipMapLodBias).CopyTo(retBytes, 8)
                        dwordToBytes(borderColour).CopyTo(retBytes, 12)
                        Return retBytes
                    End Get
                End Property
            End Structure
        End Structure

        Partial Public Structure tsLightMats
            ''' <summary>
            ''' Light material table. Entries keep colour indices into the shared colour table
            ''' together with specPower and flags.
            ''' </summary>
            Public light_material() As tsShape.tsLightMats.tsLightMat
            Public Sub clear()
                Erase light_material
            End Sub
            ''' <summary>
            ''' Takes a material that carries its four colours as values and returns the index of an
            ''' equal or newly stored material. Two materials count as equal when all four colour
            ''' indices, specPower and flags match.
            ''' </summary>
            Public Function add(ByVal lightMat As tsLightMat) As Integer
                Dim endIdx   As Integer
                Dim lightIdx As Integer

                ' The four colours go into the shared colour table before the duplicate search.
                ' This is needed because the comparison uses the indices that these calls return,
                ' and it means the colour table can grow even when the material itself is reused.
                lightMat.diffColIdx = tsShape.colours.add(lightMat.diffCol)
                lightMat.ambColIdx = tsShape.colours.add(lightMat.ambCol)
                lightMat.specColIdx = tsShape.colours.add(lightMat.specCol)
                lightMat.emissiveColIdx = tsShape.colours.add(lightMat.emissiveCol)
                endIdx = count
                For lightIdx = 0 To endIdx - 1
                    With light_material(lightIdx)
                        If .diffColIdx = lightMat.diffColIdx And _
                           .ambColIdx = lightMat.ambColIdx And _
                           .specColIdx = lightMat.specColIdx And _
                           .emissiveColIdx = lightMat.emissiveColIdx And _
                           .specPower = lightMat.specPower And _
                           .flags = lightMat.flags Then Return lightIdx
                    End With
                Next lightIdx
                ' Only the indices, specPower and flags are copied into the new slot. The colour
                ' values in lightMat are not stored here.
                ReDim Preserve light_material(endIdx)
                light_material(endIdx).diffColIdx = lightMat.diffColIdx
                light_material(endIdx).ambColIdx = lightMat.ambColIdx
                light_material(endIdx).specColIdx = lightMat.specColIdx
                light_material(endIdx).emissiveColIdx = lightMat.emissiveColIdx
                light_material(endIdx).specPower = lightMat.specPower
                light_material(endIdx).flags = lightMat.flags
                Return endIdx
            End Function
        End Structure
#End Region

    End Structure
End Class
