' Holds the in-memory collections of a shape: objects grouped by LOD distance, materials, texture
' filter names, shader names, bounding volumes, points and UV points. Several of them can write
' themselves out as indented text blocks or as tagged binary tokens. Most collections are arrays
' grown one slot at a time with ReDim Preserve. Their count reads 0 while the array is Nothing, so
' clear() only has to drop the array. Most add methods first look for an equal entry and return
' its index, so each distinct value keeps one stable index.
Partial Class mstsShapeClass
	
	
	Partial Public Structure tsShape
		Partial Public Structure tsObjects
			''' <summary>
			''' Linear search that returns the first object with exactly this name. When nothing
			''' matches it returns a default tsObject value rather than a null, so callers that must
			''' detect absence should use getIdxByName.
			''' </summary>
			Public Function getByName(ByVal name As String) As tsObject
				Dim n As Integer
				For n = 0 To count - 1
					If obj(n).name = name Then Return obj(n)
				Next
				Return Nothing
			End Function
			''' <summary>
			''' Same search as getByName, but it returns the position, with -1 meaning not found.
			''' </summary>
			Public Function getIdxByName(ByVal name As String) As Integer
				Dim n As Integer
				For n = 0 To count - 1
					If obj(n).name = name Then Return n
				Next
				Return -1
			End Function
			''' <summary>
			''' Only the first matching object is touched, and its matrixIdx changes only when a
			''' value other than -1 is passed, so a call with just a name merely confirms the object
			''' exists. A missing name is shown to the user in a message box rather than raised as
			''' an error.
			''' </summary>
			Public Sub update(ByVal name As String, Optional ByVal matrixIdx As Integer = -1)
				Dim i As Integer
				For i = 0 To count - 1
					If obj(i).name = name Then
						' found
						If matrixIdx <> -1 Then
							obj(i).matrixIdx = matrixIdx
						End If
						Return
					End If
				Next
				MsgBox("Error: can't find object '" + name + "'")
			End Sub
		End Structure
		
		Public Structure tsObjLods
			Public lod() As tsObjLod
			''' <summary>
			''' The Try makes count 0 while lod is Nothing, because reading Length on a Nothing
			''' array throws.
			''' </summary>
			Public ReadOnly Property count()
				Get
					Try
						count = lod.Length
					Catch
						count = 0
					End Try
				End Get
			End Property
			
			
			''' <summary>
			''' Returns the index of the LOD with exactly this distance, appending a new LOD if none
			''' has it. Example: with distances 200 and 500 stored, add(500) returns 1, while
			''' add(1000) grows the array to three and returns 2.
			''' </summary>
			Public Function add(ByVal distance As Single) As Byte
				Dim n As Integer
				For n = 0 To count - 1
					If lod(n).distance = distance Then Return CByte(n)
				Next
				' ReDim Preserve to upper bound count adds exactly one slot; count is read again
				' afterwards, so count - 1 is the new slot.
				ReDim Preserve lod(count)
				lod(count - 1).distance = distance
				Return count - 1
			End Function
			
			Public Structure tsObjLod
				Public distance As Single
				Public objects As tsObjects
			End Structure
		End Structure
		
		Public Structure tsStructure
			Public profileId As String
			Public lods As tsObjLods
			''' <summary>
			''' Finds or creates the LOD for lodDist, then passes the object to that LOD's object
			''' list. The rotation defaults of Single.MaxValue are passed on unchanged to
			''' tsObjects.add.
			''' </summary>
			Public Function add(ByVal lodDist As Single, ByVal name As String, ByVal subobjectid As Byte, ByVal parent As String, _
				Optional ByVal origin_x As Single = 0, _
				Optional ByVal origin_y As Single = 0, _
				Optional ByVal origin_z As Single = 0, _
				Optional ByVal origin_rx As Single = Single.MaxValue, _
				Optional ByVal origin_ry As Single = Single.MaxValue, _
				Optional ByVal origin_rz As Single = Single.MaxValue _
			)
				Dim lodIdx As Integer = lods.add(lodDist)
				lods.lod(lodIdx).objects.add(name, subobjectid, parent, origin_x, origin_y, origin_z, origin_rx, origin_ry, origin_rz)
			End Function
			''' <summary>
			''' Blanks the profile id and drops every LOD, so lods.count becomes 0.
			''' </summary>
			Public Function clear()
				profileId = ""
				lods.lod = Nothing
			End Function
		End Structure
		
		Public Structure tsMaterials
			Public material() As tsMaterial
			Public ReadOnly Property count() As Integer 'material count
				Get
					Try
						count = material.Length
					Catch
						count = 0
					End Try
				End Get
			End Property
			Public Sub clear()
				material = Nothing
			End Sub
			''' <summary>
			''' Validates before changing anything, so a rejected material leaves the list
			''' untouched; the returned Byte is one of the dts_matadd status constants. The checks
			''' run in this order: duplicate name, filter name, alpha test mode 0 to 2, z-buffer
			''' mode 0 to 3, then lighting.
			''' </summary>
			Public Function add(ByVal name As String, ByVal shader As String, ByVal filter As String, ByVal image As String, ByVal lightMat As tsLightMats.tsLightMat, ByVal lightCfg As tsLightModelCfgs.tsLightModelCfg, ByVal lighting As String, ByVal mipmaplodbias As Integer, ByVal alphaTestMode As Integer, ByVal zBufferMode As Integer) As Byte
				Dim n As Integer
				For n = 0 To count - 1
					If material(n).name = name Then Return dts_matadd_err_name_exists ' already defined
				Next
				' Filter names are compared case-sensitively against the six accepted names.
				If filter <> "Point" And _
				filter <> "Linear" And _
				filter <> "MipPoint" And _
				filter <> "MipLinear" And _
				filter <> "LinearMipNearest" And _
				filter <> "LinearMipLinear" Then Return dts_matadd_err_unknown_filter ' syntax error
				If alphaTestMode < 0 Or alphaTestMode > 2 Then Return dts_matadd_err_atm_error ' syntax error
				If zBufferMode < 0 Or zBufferMode > 3 Then Return dts_matadd_err_zbm_error ' syntax error
				Dim lightMatIdx As Integer = 0
				' Lighting may be given as a name or as its numeric string, and both map to the
				' same index, from 0 down to -12. Example: "Fullbright" and "-4" both give -4, and
				' "" gives 0. Anything else, such as "4" or "fullbright" with a lower-case f, is
				' rejected.
				Select Case lighting
					Case "", "0"
						lightMatIdx = 0
					Case "specular0", "-1"
						lightMatIdx = -1
					Case "specular25", "-2"
						lightMatIdx = -2
					Case "specular750", "-3"
						lightMatIdx = -3
					Case "Fullbright", "-4"
						lightMatIdx = -4
					Case "OptSpecular0", "-5"
						lightMatIdx = -5
					Case "OptSpecular25", "-6"
						lightMatIdx = -6
					Case "OptSpecular750", "-7"
						lightMatIdx = -7
					Case "OptFullbright", "-8"
						lightMatIdx = -8
					Case "Cruciform", "-9"
						lightMatIdx = -9
					Case "CruciformLong", "-10"
						lightMatIdx = -10
					Case "OptHalfbright", "-11"
						lightMatIdx = -11
					Case "DarkShade", "-12"
						lightMatIdx = -12
					Case Else
						Return dts_matadd_lightmatidx_error ' invalid Lighting number/name
				End Select
				ReDim Preserve material(count)
				material(count - 1).name = name
				material(count - 1).shader = shader
				material(count - 1).filter = filter
				material(count - 1).image = image
				material(count - 1).lightMat = lightMat
				material(count - 1).lightMatIdx = lightMatIdx
				' A light config whose text is empty is replaced by setNormal(1, 0) instead of
				' being stored as passed.
				If lightCfg.text <> "" Then
					material(count - 1).lightCfg = lightCfg
				Else
					' patch fix for 'incorrect' lightCfg (when it has not been set earlier and it should not be a one of lighting value unknowns
					material(count - 1).lightCfg.setNormal(1, 0) ' else default lighting config 0
				End If
				material(count - 1).mipMapLodBias = mipmaplodbias
				material(count - 1).atm = alphaTestMode
				material(count - 1).zbm = zBufferMode
				' The filter, image, shader, light config and texture indices all start at -1;
				' this method never fills them.
				material(count - 1).filterIdx = -1
				material(count - 1).imageIdx = -1
				material(count - 1).shaderIdx = -1
				material(count - 1).lightCfgIdx = -1
				material(count - 1).textureIdx = -1
				' Recorded so that last() and lastMaterialIndex refer to the material just added;
				' a rejected add leaves it unchanged.
				lastIdx = count - 1
				Return dts_matadd_ok
			End Function
			''' <summary>
			''' Returns a default tsMaterial value when the list is empty.
			''' </summary>
			Public Function last() As tsMaterial
				If count = 0 Then Return Nothing
				Return material(lastIdx)
			End Function
			Public ReadOnly Property lastMaterialIndex() As Integer
				Get
					Return lastIdx
				End Get
			End Property

			''' <summary>
			''' Returns the first exact-name match. A missing name yields a default tsMaterial, so
			''' use getIdxByName, which returns -1, to test for absence.
			''' </summary>
			Public Function getByName(ByVal name As String) As tsMaterial
				Dim n As Integer
				For n = 0 To count - 1
					If material(n).name = name Then Return material(n)
				Next
				Return Nothing
			End Function
			Public Function getIdxByName(ByVal name As String) As Integer
				Dim n As Integer
				For n = 0 To count - 1
					If material(n).name = name Then Return n
				Next
				Return -1
			End Function
			
			Private lastIdx As Integer
		End Structure
		' tsMaterials

		'_____________________

		Public Structure tsShapeHeader
			Private flag1 As Long
			Private flag2 As Long
			Public Function setHeader(ByVal _flag1 As Long, ByVal _flag2 As Long)
				flag1 = _flag1
				flag2 = _flag2
			End Function
			''' <summary>
			''' Produces one line at indent level n, "shape_header ( a b )", with both flags
			''' formatted by dwordToString and ending in CRLF.
			''' </summary>
			Default Public ReadOnly Property getText(ByVal n As Integer) As String
				Get
					Return indent(n) + "shape_header ( " + dwordToString(flag1) + " " + dwordToString(flag2) + " )" + vbCrLf
				End Get
			End Property
			''' <summary>
			''' The body is the two flags at four bytes each, wrapped as token 70.
			''' </summary>
			Public Function getBinary() As IO.MemoryStream
				Dim m As New IO.MemoryStream
				m.Write(dwordToBytes(flag1), 0, 4)
				m.Write(dwordToBytes(flag2), 0, 4)
				Return writeBinaryToken(70, m, -1, "")
			End Function
		End Structure

		
		' _____________________

		Public Structure tsFilterMode
			Public named_filter_mode() As tsNamedFilter
			Public ReadOnly Property count() As Integer
				Get
					Try
						count = named_filter_mode.Length
					Catch
						count = 0
					End Try
				End Get
			End Property
			Public Sub clear()
				named_filter_mode = Nothing
			End Sub
			''' <summary>
			''' Returns the existing index for a name already present, otherwise appends the name
			''' and returns its new index. The function has no declared type, so the index comes
			''' back as an Object holding an Integer.
			''' </summary>
			Public Function add(ByVal filter As String)
				Dim n As Integer
				For n = 0 To count - 1
					If named_filter_mode(n).name = filter Then Return n
				Next
				ReDim Preserve named_filter_mode(count)
				named_filter_mode(count - 1).name = filter
				Return count - 1
			End Function
			''' <summary>
			''' Example with two names at level n: the first line is "texture_filter_names ( 2",
			''' then one named_filter_mode line per name at level n + 1, then ")" at level n. With
			''' no names the block collapses to "texture_filter_names ( 0 )". Names that contain a
			''' space are wrapped in double quotes.
			''' </summary>
			Default Public ReadOnly Property getText(ByVal n As Integer) As String
				Get
					Dim i As Integer
					Dim s As String = indent(n) & "texture_filter_names ( " & count
					If count > 0 Then
						s &= vbCrLf
					Else
						s &= " "
					End If
					Dim name As String
					For i = 0 To count - 1
						name = named_filter_mode(i).name
						If InStr(name, " ") > 0 Then
							name = """" & name & """"
						End If
						s = s & indent(n + 1) & "named_filter_mode ( " & name & " )" & vbCrLf
					Next
					If count > 0 Then
						s &= indent(n)
					End If
					s &= ")" & vbCrLf
					Return s
				End Get
			End Property
			''' <summary>
			''' Each name becomes a token 125, appended in order, and the whole run is wrapped in
			''' token 74 together with the entry count.
			''' </summary>
			Public ReadOnly Property getBytes() As Byte()
				Get
					Dim i As Integer
					Dim bytes() As Byte = Nothing
					For i = 0 To count - 1
						appendBytes(bytes, writeByteToken(125, named_filter_mode(i).getBytes, -1, ""))
					Next
					Return writeByteToken(74, bytes, count, "")
				End Get
			End Property
			Public Structure tsNamedFilter
				Public name As String
				Public ReadOnly Property getBytes() As Byte()
					Get
						' An upper bound of name.Length*2+1 gives name.Length*2+2 bytes: a
						' two-byte length at offset 0 and the string bytes from offset 2. Example:
						' "Linear" gives 14 bytes.
						Dim b(name.Length * 2 + 1) As Byte
						uint16ToBytes(name.Length).CopyTo(b, 0)
						stringToBytes(name).CopyTo(b, 2)
						Return b
					End Get
				End Property
			End Structure
		End Structure
		
		' _____________________

		Public Structure tsShaders
			Public named_shader() As tsNamedShader
			Public ReadOnly Property count() As Integer
				Get
					Try
						count = named_shader.Length
					Catch
						count = 0
					End Try
				End Get
			End Property
			''' <summary>
			''' Returns the index of the first shader with this name, or -1.
			''' </summary>
			Public Function getByName(ByVal shader As Object) As Integer
				Dim n As Integer
				For n = 0 To count - 1
					If named_shader(n).name = shader Then Return n
				Next
				Return -1
			End Function
			Public Sub clear()
				named_shader = Nothing
			End Sub
			''' <summary>
			''' Uses the same find-or-append pattern as tsFilterMode.add.
			''' </summary>
			Public Function add(ByVal shader As String)
				Dim n As Integer
				For n = 0 To count - 1
					If named_shader(n).name = shader Then Return n
				Next
				ReDim Preserve named_shader(count)
				named_shader(count - 1).name = shader
				Return count - 1
			End Function
			''' <summary>
			''' Uses the same layout as the filter list text, with shader_names and named_shader in
			''' place of the filter keywords.
			''' </summary>
			Default Public ReadOnly Property getText(ByVal n As Integer) As String
				Get
					Dim i As Integer
					Dim s As String = indent(n) & "shader_names ( " & count
					If count > 0 Then
						s &= vbCrLf
					Else
						s &= " "
					End If
					Dim name As String
					For i = 0 To count - 1
						name = named_shader(i).name
						If InStr(name, " ") > 0 Then
							name = """" & name & """"
						End If
						s = s & indent(n + 1) & "named_shader ( " & name & " )" & vbCrLf
					Next
					If count > 0 Then
						s &= indent(n)
					End If
					s &= ")" & vbCrLf
					Return s
				End Get
			End Property
			''' <summary>
			''' Each shader becomes a token 129, and all of them are wrapped in token 72 with the
			''' shader count.
			''' </summary>
			Public ReadOnly Property getBytes() As Byte()
				Get
					Dim i As Integer
					Dim bytes() As Byte = Nothing
					For i = 0 To count - 1
						appendBytes(bytes, writeByteToken(129, named_shader(i).getBytes, -1, ""))
					Next
					Return writeByteToken(72, bytes, count, "")
				End Get
			End Property
		End Structure

		Public Structure tsNamedShader
			Public name As String
			Public ReadOnly Property getBytes() As Byte()
				Get
					' Uses the same length-prefixed layout as tsNamedFilter.getBytes.
					Dim b(name.Length * 2 + 1) As Byte
					uint16ToBytes(name.Length).CopyTo(b, 0)
					stringToBytes(name).CopyTo(b, 2)
					Return b
				End Get
			End Property
		End Structure
		' _____________________

		Public Structure tsVolumes
			Public volume() As tsVolume
			Public ReadOnly Property count() As Integer
				Get
					Try
						count = volume.Length
					Catch
						count = 0
					End Try
				End Get
			End Property
			Public Sub clear()
				volume = Nothing
			End Sub
			''' <summary>
			''' Appends a zeroed volume without any duplicate check and returns its index; the
			''' caller then fills its fields through volume(index).
			''' </summary>
			Public Function add() As Integer
				ReDim Preserve volume(count)
				Return count - 1
			End Function
			''' <summary>
			''' Each volume is written as a vol_sphere block: a vector line with x y z one level
			''' deeper, and the radius after that line's closing bracket.
			''' </summary>
			Default Public ReadOnly Property getText(ByVal n As Integer) As String
				Get
					Dim s As String = indent(n) & "volumes ( " & count
					If count > 0 Then
						s &= vbCrLf
					Else
						s &= " "
					End If
					Dim i As Integer
					For i = 0 To count - 1
						s = s & indent(n + 1) & "vol_sphere ( " & vbCrLf
						s = s & indent(n + 2) & "vector ( " & volume(i).x & " " & volume(i).y & " " & volume(i).z & " ) " & volume(i).radius & vbCrLf
						s = s & indent(n + 1) & ")" & vbCrLf
					Next
					If count > 0 Then
						s &= indent(n)
					End If
					s &= ")" & vbCrLf
					Return s
				End Get
			End Property
			''' <summary>
			''' For each volume the centre is wrapped as token 3 and the radius bytes follow it;
			''' that pair becomes a token 69. All the spheres go inside token 68 together with the
			''' volume count.
			''' </summary>
			Public ReadOnly Property getBytes() As Byte()
				Get
					Dim i As Integer = 0
					Dim bytes() As Byte
					Dim sphere() As Byte
					For i = 0 To count - 1
						' sphere is reset on every pass so that each token 69 holds only its own
						' volume.
						sphere = Nothing
						appendBytes(sphere, writeByteToken(3, volume(i).getBytes, -1, ""))
						appendBytes(sphere, volume(i).getRadiusBytes)
						appendBytes(bytes, writeByteToken(69, sphere, -1, ""))
					Next
					Return writeByteToken(68, bytes, count, "")
				End Get
			End Property
			Public Structure tsVolume
				Public tag As String
				Public isLodControlVolume As Boolean
				Public x As Single
				Public y As Single
				Public z As Single
				Public radius As Single
				Public ReadOnly Property getBytes() As Byte()
					Get
						' Twelve bytes: x at offset 0, y at offset 4 and z at offset 8.
						Dim b(11) As Byte
						singleToBytes(x).CopyTo(b, 0)
						singleToBytes(y).CopyTo(b, 4)
						singleToBytes(z).CopyTo(b, 8)
						Return b
					End Get
				End Property
				Public ReadOnly Property getRadiusBytes() As Byte()
					Get
						Return singleToBytes(radius)
					End Get
				End Property
			End Structure
		End Structure

		' _____________________

		
		' _____________________

		Public Structure tsPoints
			Public point() As tsPoint
			Public Sub clear()
				point = Nothing
			End Sub
			''' <summary>
			''' Coordinates are rounded to 4 decimals before the search, so nearly equal points
			''' share one index. Example: after adding (1, 2, 3), adding (1.00004, 2, 3) rounds to
			''' (1, 2, 3) and returns 0 instead of appending. The rounded values are the ones
			''' stored.
			''' </summary>
			Public Function add(ByVal _point As tsPoint) As Integer
				_point.x = Math.Round(_point.x, 4)
				_point.y = Math.Round(_point.y, 4)
				_point.z = Math.Round(_point.z, 4)
				Dim n As Integer
				For n = 0 To count - 1
					If point(n).x = _point.x And point(n).y = _point.y And point(n).z = _point.z Then Return n
				Next
				ReDim Preserve point(count)
				point(count - 1) = _point
				Return count - 1
			End Function
			Public Function addPoint(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Integer
				Dim _point As tsPoint
				_point.x = x
				_point.y = y
				_point.z = z
				Return add(_point)
			End Function
			''' <summary>
			''' Returns a default tsPoint when the list is empty.
			''' </summary>
			Public ReadOnly Property getPoint(ByVal pointIdx As Object) As tsPoint
				Get
					If count = 0 Then Return Nothing
					Return point(pointIdx)
				End Get
			End Property
			''' <summary>
			''' Uses the same bracketed layout as the other lists, with one "point ( x y z )" line
			''' per point built from each Single's ToString.
			''' </summary>
			Default Public ReadOnly Property getText(ByVal n As Object) As String
				Get
					Dim i As Integer
					Dim s As String = indent(n) & "points ( " & count
					If count > 0 Then
						s &= vbCrLf
					Else
						s &= " "
					End If
					Dim x, y, z As String
					For i = 0 To count - 1
						x = point(i).x.ToString()
						y = point(i).y.ToString()
						z = point(i).z.ToString()
						s = s & indent(n + 1) & "point ( " & x & " " & y & " " & z & " )" & vbCrLf
					Next
					If count > 0 Then
						s &= indent(n)
					End If
					s &= ")" & vbCrLf
					Return s
				End Get
			End Property
			''' <summary>
			''' Each point becomes a token 2, and all of them are wrapped in token 7 with the point
			''' count.
			''' </summary>
			Public ReadOnly Property getBytes() As Byte()
				Get
					Dim i As Integer = 0
					Dim bytes() As Byte
					For i = 0 To count - 1
						appendBytes(bytes, writeByteToken(2, point(i).getBytes, -1, ""))
					Next
					Return writeByteToken(7, bytes, count, "")
				End Get
			End Property
			''' <summary>
			''' Has no declared type, so count is an Object holding an Integer; it reads 0 while
			''' point is Nothing.
			''' </summary>
			Public ReadOnly Property count()
				Get
					Try
						count = point.Length
					Catch
						count = 0
					End Try
				End Get
			End Property
		End Structure
		' _____________________

		Partial Public Structure tsUvPoints
			Public uvpoint() As tsUvPoint
			
			Public Sub clear()
				uvpoint = Nothing
			End Sub
			''' <summary>
			''' U and v are rounded to 5 decimals, one more than points use, before the duplicate
			''' search. Example: (0.123456, 0.5) is stored as (0.12346, 0.5), and any later pair
			''' that rounds to the same values gets that index.
			''' </summary>
			Public Function add(ByVal _uvpoint As tsUvPoint) As Integer
				Dim n As Integer
				_uvpoint.u = Math.Round(_uvpoint.u, 5)
				_uvpoint.v = Math.Round(_uvpoint.v, 5)
				For n = 0 To count - 1
					If uvpoint(n).u = _uvpoint.u And uvpoint(n).v = _uvpoint.v Then Return n
				Next
				ReDim Preserve uvpoint(count)
				uvpoint(count - 1) = _uvpoint
				Return count - 1
			End Function
			''' <summary>
			''' Builds the tsUvPoint for the caller; the rounding and the duplicate search happen in
			''' add.
			''' </summary>
			Public Function addUvPoint(ByVal u As Single, ByVal v As Single) As Integer
				Dim _uvpoint As tsUvPoint
				_uvpoint.u = u
				_uvpoint.v = v
				Return add(_uvpoint)
			End Function
		End Structure

		' _____________________

	End Structure
	
	
End Class
