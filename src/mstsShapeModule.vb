Option Explicit On
Imports Microsoft.Win32

' Wrappers for the minimalist msts shape generation library

Module mstsShapeModule

    ' *** constants
    Public Const dts_ok As Byte = 255

    ''' <summary>
    ''' Material add results use 255 for success, and each small value names one failure reason, so
    ''' callers test against dts_matadd_ok rather than against zero.
    ''' </summary>
    Public Const dts_matadd_ok As Byte = 255
    Public Const dts_matadd_err_root_exists As Byte = 1
    Public Const dts_matadd_err_name_exists As Byte = 2
    Public Const dts_matadd_err_unknown_filter As Byte = 3
    Public Const dts_matadd_err_atm_error As Byte = 4
    Public Const dts_matadd_err_zbm_error As Byte = 5
    Public Const dts_matadd_lightmatidx_error As Byte = 6

    ''' <summary>
    ''' Object add results follow the same pattern: 255 means success and 1 or 2 identifies the
    ''' failure.
    ''' </summary>
    Public Const dts_objadd_ok As Byte = 255
    Public Const dts_objadd_err_root_exists As Byte = 1
    Public Const dts_objadd_err_name_exists As Byte = 2

    ''' <summary>
    ''' Face add results also use 255 for success, with the values from 1 to 5 naming which lookup
    ''' or input check failed.
    ''' </summary>
    Public Const dts_faceadd_ok As Byte = 255
    Public Const dts_faceadd_err_null_object As Byte = 1
    Public Const dts_faceadd_err_unknown_object As Byte = 2
    Public Const dts_faceadd_err_no_faces As Byte = 3
    Public Const dts_faceadd_err_object_not_found As Byte = 4
    Public Const dts_faceadd_err_parentobject_not_found As Byte = 5

    Public Const dts_facesadd_ok As Byte = 255


    ''' <summary>
    ''' These values match the Direct3D texture address modes.
    ''' </summary>
    Public Const D3DTADDRESS_WRAP As Long = 1
    Public Const D3DTADDRESS_MIRROR As Long = 2
    Public Const D3DTADDRESS_CLAMP As Long = 3
    Public Const D3DTADDRESS_BORDER As Long = 4
    Public Const D3DTADDRESS_MIRRORONCE As Long = 5

    ''' <summary>
    ''' Flexible vertex format flags. The single-bit flags combine with Or, but each TEXn value is n
    ''' times 256 (for example TEX3 = 3 * 256 = 768), so it is a count and not a separate bit.
    ''' </summary>
    Public Const D3DFVF_XYZ As Long = 2&
    Public Const D3DFVF_XYZRHW As Long = 4&
    Public Const D3DFVF_NORMAL As Long = 16&
    Public Const D3DFVF_PSIZE As Long = 32&
    Public Const D3DFVF_DIFFUSE As Long = 64&
    Public Const D3DFVF_SPECULAR As Long = 128&
    Public Const D3DFVF_TEX1 As Long = 256&
    Public Const D3DFVF_TEX2 As Long = 512&
    Public Const D3DFVF_TEX3 As Long = 768&
    Public Const D3DFVF_TEX4 As Long = 1024&
    Public Const D3DFVF_TEX5 As Long = 1280&
    Public Const D3DFVF_TEX6 As Long = 1536&
    Public Const D3DFVF_TEX7 As Long = 1792&
    Public Const D3DFVF_TEX8 As Long = 2048&


    ''' <summary>
    ''' Colour with each channel held as a Single, stored in a, r, g, b order.
    ''' </summary>
    Public Structure tsArgb
        Dim a As Single
        Dim r As Single
        Dim g As Single
        Dim b As Single
        Public Function setColour(ByVal alpha As Single, ByVal red As Single, ByVal green As Single, ByVal blue As Single)
            a = alpha
            r = red
            g = green
            b = blue
        End Function
        ''' <summary>
        ''' Strips spaces and parentheses from both ends, splits on commas and needs exactly four
        ''' parts. For example "(1, 0.5, 0, 0)" gives a=1, r=0.5, g=0, b=0. Val reads the leading
        ''' number of each part, so non-numeric text becomes 0. When the count is wrong, False is
        ''' returned and the fields are left as they were.
        ''' </summary>
        Public Function parse(ByVal colourString As String) As Boolean
            Dim colourArray
            colourString = colourString.Trim(New Char() {" "c, "("c, ")"c})
            colourArray = Split(colourString, ",")
            If colourArray.Length <> 4 Then
                Return False
            Else
                a = Val(colourArray(0))
                r = Val(colourArray(1))
                g = Val(colourArray(2))
                b = Val(colourArray(3))
                Return True
            End If
        End Function
        ''' <summary>
        ''' Packs the channels into 16 bytes, four per Single, at offsets 0, 4, 8 and 12 in a, r, g,
        ''' b order.
        ''' </summary>
        Public ReadOnly Property getbytes() As Byte()
            Get
                Dim ret(15) As Byte
                singleToBytes(a).CopyTo(ret, 0)
                singleToBytes(r).CopyTo(ret, 4)
                singleToBytes(g).CopyTo(ret, 8)
                singleToBytes(b).CopyTo(ret, 12)
                getbytes = ret
            End Get
        End Property
    End Structure
    Public Function toArgb(ByVal a As Single, ByVal r As Single, ByVal g As Single, ByVal b As Single) As tsArgb
        Dim cl As tsArgb
        cl.a = a
        cl.r = r
        cl.g = g
        cl.b = b
        Return cl
    End Function
    ''' <summary>
    ''' Reflects each corner through x = offset_x / 2 by negating x and adding the offset. For
    ''' example x=2 with offset 10 becomes 8. If any step throws, an empty new tsFaces is returned
    ''' instead of partly mirrored faces.
    ''' </summary>
    Public Function mirror_X(ByVal faces As mstsShapeClass.tsFaces, Optional ByVal offset_x As Single = 0) As mstsShapeClass.tsFaces
        Try
            Dim i As Integer = 0
            For i = 0 To faces.count - 1
                faces.face(i).vertex1.x = (-faces.face(i).vertex1.x) + offset_x
                faces.face(i).vertex2.x = (-faces.face(i).vertex2.x) + offset_x
                faces.face(i).vertex3.x = (-faces.face(i).vertex3.x) + offset_x
                ' Mirroring reverses the winding, so two corners swap to keep the face's front.
                Dim v As mstsShapeClass.vertex = faces.face(i).vertex2
                faces.face(i).vertex2 = faces.face(i).vertex3
                faces.face(i).vertex3 = v
            Next
            mirror_X = faces
        Catch
            mirror_X = New mstsShapeClass.tsFaces
        End Try
    End Function
    Public Function rotateVertex(ByVal vertex As mstsShapeClass.vertex, ByVal angle_rads As Single)
        ' rotate about y
        Dim oldX As Single = vertex.x
        vertex.x = oldX * Math.Cos(angle_rads) - vertex.z * Math.Sin(angle_rads)
        vertex.z = oldX * Math.Sin(angle_rads) + vertex.z * Math.Cos(angle_rads)
        Return vertex
    End Function
    Public Function degsToRads(ByVal angle_degs) As Single
        ' Multiplies by pi/180, so 180 degrees gives pi and 90 gives about 1.5708.
        Return 0.01745329251994329576923690768489 * angle_degs
    End Function

End Module
