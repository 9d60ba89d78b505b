' Keeps a shape's vertex states, primitive states and level-of-detail controls in growable arrays,
' and writes each collection out in two forms. The default getText property builds indented text,
' with n as the nesting depth raised by one for each child level. getBytes builds the children's
' bytes first and then wraps them in a numbered token through writeByteToken, sometimes with an
' element count. The add methods return the index of a matching entry when one exists, so callers
' get stable indexes to store in other records. getBounds walks distance levels, sub-objects,
' vertex sets and vertices to enlarge the shape's first volume.
Option Strict Off
Option Explicit On 
Imports System.Math
Partial Friend Class mstsShapeClass
	
	Partial Public Structure tsShape
		
		
		Partial Public Structure tsVtxStates
			
			''' <summary>
			''' Returns an existing index when matrixIdx, lightMatIdx, lightCfgIdx, flags and
			''' lightFlags all match, and matrix2 is left out of the test. For example, if entry 0
			''' holds (3, 0, 0, 0, &amp;H2), add(3, 0, 0) returns 0, while add(3, 1, 0) appends a
			''' new entry at index count.
			''' </summary>
			Public Function add(ByVal matrixIdx As Integer, ByVal lightMatIdx As Integer, ByVal lightCfgIdx As Integer, Optional ByVal flags As Long = 0, Optional ByVal lightFlags As Long = &H2&, Optional ByVal matrix2() As Integer = Nothing) As Integer
				Dim k As Integer
				Dim i As Integer
				
				' Check against existing vtx_states to avoid duplicates
				k = count
				
				For i = 0 To k - 1
					If vtx_state(i).matrixIdx = matrixIdx And vtx_state(i).lightMatIdx = lightMatIdx And vtx_state(i).lightModelCfgIdx = lightCfgIdx Then
						If vtx_state(i).flags = flags And vtx_state(i).lightFlags = lightFlags Then
							Return i
						End If
					End If
				Next 
				
				' Add new vtx_state if no duplicate found
				
				ReDim Preserve vtx_state(k)
				
				' The ReDim above grows the array by exactly one element, so k is the index of the
				' new, default-valued last slot.
				vtx_state(k).flags = flags
				vtx_state(k).lightFlags = lightFlags
				vtx_state(k).matrixIdx = matrixIdx
				vtx_state(k).lightMatIdx = lightMatIdx
				vtx_state(k).lightModelCfgIdx = lightCfgIdx
				' matrix2 is kept only in memory, because neither getText nor getBytes writes it.
				vtx_state(k).matrix2 = matrix2
				Return k
			End Function
			
			''' <summary>
			''' An empty collection prints on one line as "vtx_states ( 0 )". With entries, each
			''' vtx_state gets its own line at depth n+1, and the closing parenthesis goes back to
			''' depth n.
			''' </summary>
			Default Public ReadOnly Property [getText](ByVal n As Integer) As Object
				Get
					Dim i As Integer
					Dim text As String
					
					text = indent(n) & "vtx_states ( " & CStr(count)
					If count > 0 Then
						text = text & vbCrLf
					Else
						text = text & " "
					End If
					For i = 0 To count - 1
						text = text & indent(n + 1) & "vtx_state ( "
						' The fields are written in the order flags, matrixIdx, lightMatIdx,
						' lightModelCfgIdx, lightFlags, which is the same order
						' tsVtxState.getBytes uses.
						text = text & dwordToString(vtx_state(i).flags) & " "
						text = text & CStr(vtx_state(i).matrixIdx) & " "
						text = text & CStr(vtx_state(i).lightMatIdx) & " "
						text = text & CStr(vtx_state(i).lightModelCfgIdx) & " "
						text = text & dwordToString(vtx_state(i).lightFlags) & " )" & vbCrLf
					Next 
					If count > 0 Then
						text = text & indent(n)
					End If
					text = text & ")" & vbCrLf
					
					getText = text
					
				End Get
			End Property
			
			
			Public Structure tsVtxState
				Public flags As Long
				Public matrixIdx As Integer
				Public lightMatIdx As Long
				Public lightModelCfgIdx As Integer
				Public lightFlags As Long
				Public matrix2() As Integer
				''' <summary>
				''' The return variable starts as Nothing, and appendBytes extends it field by
				''' field. lightMatIdx is written as signed 32-bit and the other integers as
				''' unsigned.
				''' </summary>
				Public ReadOnly Property getBytes() As Byte()
					Get
						appendBytes(getBytes, dwordToBytes(flags))
						appendBytes(getBytes, uint32ToBytes(matrixIdx))
						appendBytes(getBytes, sint32ToBytes(lightMatIdx))
						appendBytes(getBytes, uint32ToBytes(lightModelCfgIdx))
						appendBytes(getBytes, dwordToBytes(lightFlags))
					End Get
				End Property
			End Structure
			
			''' <summary>
			''' Each entry is wrapped in token 46, and the concatenation of those is then wrapped in
			''' token 47 together with the entry count.
			''' </summary>
			Public ReadOnly Property getBytes() As Byte()
				Get
					Dim i As Integer
					
					getBytes = Nothing
					For i = 0 To count - 1
						appendBytes(getBytes, writeByteToken(46, vtx_state(i).getBytes))
					Next 
					
					getBytes = writeByteToken(47, getBytes, count)
				End Get
			End Property
			
			'Write a reference to an existing vtx_state - used as a test
			Public Function addVtxState(ByVal matrix As tsMatrix, ByVal lightMat As tsLightMats.tsLightMat, ByVal lightCfg As tsLightModelCfgs.tsLightModelCfg, Optional ByVal flags As Long = 0, Optional ByVal lightFlags As Long = &H2&, Optional ByVal matrix2() As Integer = Nothing) As Integer
				Dim matrixIdx, lightMatIdx As Integer
				Dim lightCfgIdx As Integer
				
				' Each referenced object is turned into an index through its own collection's add.
				' The final vtx_states.add then deduplicates on those indexes, so identical inputs
				' give back the same vertex state index.
				matrixIdx = matrices.add(matrix)
				lightMatIdx = light_materials.add(lightMat)
				lightCfgIdx = light_model_cfgs.add(lightCfg)
				Return vtx_states.add(matrixIdx, lightMatIdx, lightCfgIdx, flags, lightFlags, matrix2)
			End Function
		End Structure
		
		
		''' <summary>
		''' Holds the shape's primitive states, each of which ties a shader, a texture index list
		''' and a vertex state index together with depth and alpha settings.
		''' </summary>
		Public Structure tsPrimStates
			
			
			Public prim_state() As tsPrimState
			
			
			
			
			Public Sub clear()
				
				' Setting the array to Nothing makes count return 0, because UBound throws and
				' count catches the exception.
				prim_state = Nothing
				
			End Sub
			
			' Returns the index of the prim_state. If there is no such prim_state,
			' it creates a new one.
			Public Function add(ByVal tag As String, ByVal shaderIdx As Integer, ByVal texIdxs As tsIndex, ByVal zbias As Single, ByVal vtxStateIdx As Integer, ByVal alphaTestMode As tsIndex, ByVal lightCfgIdx As tsIndex, ByVal zbuffermode As tsIndex, Optional ByVal flags As Integer = 0) As Integer
				' A match needs only vtxStateIdx, shaderIdx and identical tex_idxs text. tag,
				' flags, zbias, alphaTestMode, lightCfgIdx and zBufferMode are ignored, so a
				' request that differs only in those reuses the earlier state. For example,
				' tex_idxs {2, 5} compares as " 2 5".
				Dim k As Integer
				Dim i As Integer
				Dim already_set As Boolean
				
				k = count
				
				For i = 0 To k - 1
					' Reset on every pass so that a match found on one entry cannot carry over to
					' the next.
					already_set = False
					If prim_state(i).vtxStateIdx = vtxStateIdx And prim_state(i).shaderIdx = shaderIdx Then
						If prim_state(i).tex_idxs.text = texIdxs.text Then
							already_set = True
						End If
					End If
					
					If already_set = True Then
						Return i
					End If
				Next 
				
				' Grows the array by one element, so k becomes the index of the new entry.
				ReDim Preserve prim_state(k)
				
				prim_state(k).tag = tag
				prim_state(k).flags = flags
				prim_state(k).shaderIdx = shaderIdx
				prim_state(k).tex_idxs = texIdxs
				prim_state(k).zbias = zbias
				prim_state(k).vtxStateIdx = vtxStateIdx
				prim_state(k).alphaTestMode = alphaTestMode
				prim_state(k).lightCfgIdx = lightCfgIdx
				prim_state(k).zBufferMode = zbuffermode
				add = k
				
			End Function
			
			''' <summary>
			''' The tag is optional. When a tag such as x is set, the line reads "prim_state x ( ",
			''' and when it is empty no extra space is added.
			''' </summary>
			Default Public ReadOnly Property [getText](ByVal n As Integer) As Object
				Get
					Dim i As Integer
					Dim text As String
					Dim tagText As String
					
					
					text = indent(n) & "prim_states ( " & count
					If count > 0 Then
						text = text & vbCrLf
					Else
						text = text & " "
					End If
					For i = 0 To count - 1
						tagText = prim_state(i).tag
						If tagText <> "" Then
							tagText = tagText & " "
						End If
						text = text & indent(n + 1) & "prim_state " & tagText & "( "
						text = text & dwordToString(prim_state(i).flags) & " "
						text = text & CStr(prim_state(i).shaderIdx) & vbCrLf
						text = text & indent(n + 2) & "tex_idxs ( "
						' tsIndex.text puts a space before every index, so a count of 2 with
						' indexes {2, 5} prints as "tex_idxs ( 2 2 5 ) ".
						text = text & CStr(prim_state(i).tex_idxs.count)
						text = text & prim_state(i).tex_idxs.text & " ) "
						text = text & CStr(prim_state(i).zbias) & " "
						text = text & CStr(prim_state(i).vtxStateIdx)
						' These three lists are printed with no count of their own. An empty list
						' adds nothing, so zbias and vtxStateIdx may end the line.
						text = text & prim_state(i).alphaTestMode.text
						text = text & prim_state(i).lightCfgIdx.text
						text = text & prim_state(i).zBufferMode.text
						text = text & vbCrLf
						text = text & indent(n + 1) & ")" & vbCrLf
					Next 
					If count > 0 Then
						text = text & indent(n)
					End If
					text = text & ")" & vbCrLf
					
					getText = text
					
				End Get
			End Property
			
			''' <summary>
			''' For each primitive state the payload is: flags, shaderIdx, a token 61 texture block,
			''' zbias, vtxStateIdx as signed, then the raw alpha, light config and z-buffer indexes.
			''' The payload is wrapped in token 54 with the tag, and all such payloads are wrapped
			''' in token 55 with the count.
			''' </summary>
			Public ReadOnly Property getBytes() As Byte()
				Get
					Dim i As Integer
					Dim n As Integer
					Dim tx_cnt As Integer
					Dim tagstr As String
					Dim tx_idxs_bytes() As Byte
					Dim tx_token_bytes() As Byte
					Dim prim_states_bytes() As Byte
					
					getBytes = Nothing
					For i = 0 To count - 1
						tagstr = prim_state(i).tag
						
						tx_cnt = prim_state(i).tex_idxs.count
						
						' Here the texture count is written inside the payload as its first value,
						' while the outer collections pass their count to writeByteToken instead.
						tx_idxs_bytes = uint32ToBytes(tx_cnt)
						For n = 0 To tx_cnt - 1
							appendBytes(tx_idxs_bytes, uint32ToBytes(tsShape.prim_states.prim_state(i).tex_idxs.idx(n)))
						Next 
						
						tx_token_bytes = writeByteToken(61, tx_idxs_bytes)
						
						' The field values are read through tsShape.prim_states, while the loop
						' bound comes from this instance's count.
						prim_states_bytes = dwordToBytes(tsShape.prim_states.prim_state(i).flags)
						appendBytes(prim_states_bytes, uint32ToBytes(tsShape.prim_states.prim_state(i).shaderIdx))
						appendBytes(prim_states_bytes, tx_token_bytes)
						appendBytes(prim_states_bytes, singleToBytes(tsShape.prim_states.prim_state(i).zbias))
						appendBytes(prim_states_bytes, sint32ToBytes(tsShape.prim_states.prim_state(i).vtxStateIdx))
						' No count is written before these indexes, so their number is implied
						' only by the bytes that follow.
						For n = 0 To tsShape.prim_states.prim_state(i).alphaTestMode.count - 1
							appendBytes(prim_states_bytes, uint32ToBytes(tsShape.prim_states.prim_state(i).alphaTestMode.idx(n)))
						Next 
						For n = 0 To tsShape.prim_states.prim_state(i).lightCfgIdx.count - 1
							appendBytes(prim_states_bytes, uint32ToBytes(tsShape.prim_states.prim_state(i).lightCfgIdx.idx(n)))
						Next 
						For n = 0 To tsShape.prim_states.prim_state(i).zBufferMode.count - 1
							appendBytes(prim_states_bytes, uint32ToBytes(tsShape.prim_states.prim_state(i).zBufferMode.idx(n)))
						Next 
						appendBytes(getBytes, writeByteToken(54, prim_states_bytes, , tagstr))
						
					Next 
					
					getBytes = writeByteToken(55, getBytes, count)
				End Get
			End Property
			
			''' <summary>
			''' UBound throws on an array that is Nothing, and that case is caught and reported as
			''' 0. A one-element array gives UBound 0 and therefore count 1.
			''' </summary>
			Public ReadOnly Property count() As Object
				Get
					Try 
						count = UBound(prim_state) + 1
					Catch 
						count = 0
					End Try
				End Get
			End Property
			
			
			''' <summary>
			''' An ordered list of integers that grows one element at a time and has a
			''' space-separated text form.
			''' </summary>
			Public Structure tsIndex
				
				Public idx() As Integer
				
				
				' Adds a single index to the list.
				Public Function add(ByVal index As Integer) As Object
					Dim n As Integer
					
					n = count
					
					' Appends one element, so indexes keep the order in which they were added.
					ReDim Preserve idx(n)
					idx(n) = index
					
				End Function
				
				' Clears all the indices
				Public Function clear()
					
					idx = Nothing
					
				End Function
				
				''' <summary>
				''' For example, {4, 7} gives " 4 7" with a leading space, and an empty list gives
				''' "".
				''' </summary>
				Public ReadOnly Property text() As String
					Get
						Dim i As Integer
						Dim a As String
						
						a = ""
						For i = 0 To count - 1
							a = a & " " & CStr(idx(i))
						Next 
						text = a
						
					End Get
				End Property
				
				Public ReadOnly Property count() As Integer
					Get
						Try 
							count = UBound(idx) + 1
						Catch 
							count = 0
						End Try
					End Get
				End Property
			End Structure
			
			''' <summary>
			''' One primitive state. The index fields point into the shader, texture and vertex
			''' state collections, and the three tsIndex fields are written without counts.
			''' </summary>
			Public Structure tsPrimState
				Public tag As String
				Public flags As Long
				Public shaderIdx As Integer
				Public tex_idxs As tsIndex
				Public zbias As Single
				Public vtxStateIdx As Integer
				Public alphaTestMode As tsIndex
				Public lightCfgIdx As tsIndex
				Public zBufferMode As tsIndex
			End Structure
		End Structure
		
		Partial Public Structure tsLodControls
			
			''' <summary>
			''' Shared, so every tsLodControls value sees and changes this one array, and clear or
			''' add on any instance affects all of them.
			''' </summary>
			Public Shared lod_control() As tsLodControl
			
			Public volIdx As Integer
			
			
			
			
			''' <summary>
			''' Returns 0 when the array is Nothing, because UBound throws and the exception is
			''' caught.
			''' </summary>
			Public ReadOnly Property count() As Object
				Get
					Try 
						count = UBound(lod_control) + 1
					Catch 
						count = 0
					End Try
				End Get
			End Property
			
			' Clears all the fields in all the lod_controls
			Public Sub clear()
				
				lod_control = Nothing
				
			End Sub
			
			' Adds a lod_control
			Public Function add() As Object
				' Adds one default lod_control. No return value is assigned, so callers find the
				' new entry at count - 1.
				Dim n As Integer
				
				n = count
				
				ReDim Preserve lod_control(n)
				
			End Function
			
			''' <summary>
			''' Delegates each control to its own getText at depth n+1. An empty list prints as
			''' "lod_controls ( 0 )".
			''' </summary>
			Default Public ReadOnly Property [getText](ByVal n As Integer) As Object
				Get
					Dim i As Integer
					Dim text As String
					
					text = indent(n) & "lod_controls ( " & count
					If count > 0 Then
						text = text & vbCrLf
					Else
						text = text & " "
					End If
					For i = 0 To count - 1
						text = text & lod_control(i).getText(n + 1)
					Next 
					If count > 0 Then
						text = text & indent(n)
					End If
					text = text & ")" & vbCrLf
					
					getText = text
					
				End Get
			End Property
			
			''' <summary>
			''' The loop bound reads tsShape.lod_controls.count, which draws on the same shared
			''' array as count. The concatenated control bytes are wrapped in token 31 with the
			''' count.
			''' </summary>
			Public ReadOnly Property getBytes() As Byte()
				Get
					Dim i As Integer
					Dim lodBytes() As Byte
					
					i = 0
					For i = 0 To tsShape.lod_controls.count - 1
						appendBytes(lodBytes, lod_control(i).getBytes)
					Next 
					
					getBytes = writeByteToken(31, lodBytes, count)
				End Get
			End Property
			
			
			Partial Public Structure tsLodControl
				
				
				''' <summary>
				''' The header carries the distance level bias, and distance_levels holds the
				''' per-distance geometry that getBounds walks.
				''' </summary>
				Public distance_levels_header As tsDistanceLevelsHeader
				Public distance_levels As tsDistanceLevels
				
				' getBounds.  sort of   if anything is bigger than the defined bounds, this will increase the bounds to the necessary size
				Public Function getBounds() As volume
					' Works by side effect on tsShape.volumes.volume(0). For each sub-object it
					' takes that sub-object's bounds centre and finds the farthest vertex from it,
					' counting each vertex's point plus its matrix translation. When 1.05 times
					' that distance exceeds the current radius, the centre and radius are
					' replaced. For example, centre (0,0,0) and a point (1,2,2) with zero
					' translation give a distance of 3, so a radius of 2 becomes 3.15.
					Dim dl As Integer
					Dim so As Integer
					Dim vertex_set_idx As Integer
					Dim distance As single
					Dim vertex_idx As Integer
					Dim bounds As volume
					Dim dvx As single
					Dim dvy As single
					Dim dvz As single
					Dim dv As single
					Dim vx As tsPoint
					For dl = 0 To distance_levels.count - 1    ' for each distance level
						
						' We'll keeping increasing the size of the box until all the subobjects are included
						
						'For me each sub object is an independent ordered and classed object i.e parts of a bike, the fuel tank, seat etc
						For so = 0 To distance_levels.distance_level(dl).sub_objects.count - 1
							'get the bounds of this subobject
							
							bounds = distance_levels.distance_level(dl).sub_objects.sub_object(so).getBounds
							
							' Reset for each sub-object, so each sub-object is judged on its own
							' farthest vertex and not on an earlier one.
							distance = 0
							
							' I think here if anything is bigger than the nominal bounds (bound box) then
							' we would increase the box to accomodate it
							
							'So in the below for i we are getting the position (point) of each vertex in the sub object
							' Then we can calculate a bound, as we know the bounds of the sub object
							distance = 0
							For vertex_set_idx = 0 To distance_levels.distance_level(dl).sub_objects.sub_object(so).vertices.vertexSets.count - 1 'vertex sets for each subobject - vertex sets are combined or split with their parents.
								For vertex_idx = 0 To distance_levels.distance_level(dl).sub_objects.sub_object(so).vertices.vertexSets.vertexSet(vertex_set_idx).vertices.count - 1
									' we have the vertex_idx, so can get the point Idx from there

									vx = tsShape.points.getPoint(distance_levels.distance_level(dl).sub_objects.sub_object(so).vertices.vertexSets.vertexSet(vertex_set_idx).vertices.vertex( _
									vertex_idx).pointIdx)
									
									' modded 1/7/04 to add in matrix XYZ so that bounds and balls stay inline.
									dvx = vx.x - bounds.x + tsShape.matrices.matrix(distance_levels.distance_level(dl).sub_objects.sub_object(so).vertices.vertexSets.vertexSet(vertex_set_idx).vertices.vertex(vertex_idx).matrixIdx).m41
									dvy = vx.y - bounds.y + tsShape.matrices.matrix(distance_levels.distance_level(dl).sub_objects.sub_object(so).vertices.vertexSets.vertexSet(vertex_set_idx).vertices.vertex(vertex_idx).matrixIdx).m42
									dvz = vx.z - bounds.z + tsShape.matrices.matrix(distance_levels.distance_level(dl).sub_objects.sub_object(so).vertices.vertexSets.vertexSet(vertex_set_idx).vertices.vertex(vertex_idx).matrixIdx).m43
									' The straight-line distance from the sub-object's centre to
									' the translated vertex, narrowed to Single.
									dv = CSng(Sqrt(dvx * dvx + dvy * dvy + dvz * dvz))
									If dv > distance Then
										distance = dv
									End If
								Next vertex_idx
							Next vertex_set_idx
							
							
							' This sets the bounds of the largest subobject (that was largest)  maybe needs more checking first though
							If (distance * 1.05) > tsShape.volumes.volume(0).radius Then
								' Only the first volume is ever updated, and later sub-objects
								' overwrite it only if their padded radius is larger still.
								tsShape.volumes.volume(0).x = CSng(Math.Round(bounds.x, 4))
								' The reason we are increasing the bounds is to account for root offset being carried out in
								' the tile viewer, prior to that it was done some were else and actually moves the actual bounds and negatives
								' So now the bounds are sort of calculated from the axis that everything is offset from also
								tsShape.volumes.volume(0).y = CSng(Math.Round(bounds.y, 4))
								tsShape.volumes.volume(0).z = CSng(Math.Round(bounds.z, 4))
								' The 5% margin is applied before the result is rounded to four
								' decimal places.
								tsShape.volumes.volume(0).radius = CSng(Math.Round(distance * 1.05, 4))
							End If
							
						Next so
					Next dl
					
				End Function
				
				Default Public ReadOnly Property [getText](ByVal n As Integer) As Object
					Get
						getText = indent(n) & "lod_control ( " & vbCrLf
						getText = getText & distance_levels_header.getText(n + 1)
						getText = getText & distance_levels.getText(n + 1)
						getText = getText & indent(n) & ")" & vbCrLf
					End Get
				End Property
				
				''' <summary>
				''' The header bytes come first, then the distance levels. The whole is wrapped in
				''' token 32 with no count.
				''' </summary>
				Public ReadOnly Property getBytes() As Byte()
					Get
						
						getBytes = distance_levels_header.getBytes
						appendBytes(getBytes, distance_levels.getBytes)
						
						getBytes = writeByteToken(32, getBytes)
					End Get
				End Property
				
				
				Public Structure tsDistanceLevelsHeader
					Public dlevbias As Long
					
					
					Default Public ReadOnly Property [getText](ByVal n As Integer) As Object
						Get
							' Prints the bias on one line, for example "distance_levels_header ( 0
							' )".
							Return indent(n) & "distance_levels_header ( " & CStr(dlevbias) & " )" & vbCrLf
						End Get
					End Property
					
					Public ReadOnly Property getBytes() As Byte()
						Get
							' The bias is written as an unsigned 32-bit value inside token 33.
							Return writeByteToken(33, uint32ToBytes(dlevbias))
						End Get
					End Property
				End Structure
				
				
				Partial Public Structure tsDistanceLevels
					
					
					Public distance_level() As tsDistanceLevel
					
					
					
					Public ReadOnly Property count() As Integer
						Get
							Try 
								count = UBound(distance_level) + 1
							Catch 
								count = 0
							End Try
						End Get
					End Property
					
					''' <summary>
					''' Deduplicates on exact Single equality of distance. A new level sets only its
					''' header's distance and leaves every other field at its default. For example,
					''' with levels at 100 and 200, add(200) returns 1 and add(300) returns 2.
					''' </summary>
					Public Function add(ByVal distance As Single) As Integer
						Dim n As Integer
						Dim i As Integer
						
						n = count
						
						For i = 0 To n - 1
							If distance_level(i).distance = distance Then
								Return i
							End If
						Next 
						
						ReDim Preserve distance_level(n)
						distance_level(n).distance_level_header.dlevel_selection.distance = distance
						add = n
						
					End Function
					
					Public Sub delete(ByVal lodIdx As Object)
						Dim n As Integer
						Dim i As Integer
						
						n = count
						
						' Moves each later level down one slot, overwriting the deleted one. For
						' example, with count 3, deleting index 1 copies level 2 into slot 1 and
						' then shrinks to two entries.
						For i = CInt(lodIdx) To n - 2
							distance_level(i) = distance_level(i + 1)
						Next 
						
						' Keeps n - 1 elements. Deleting the only level gives ReDim to -1, which
						' leaves an empty array that count reports as 0.
						ReDim Preserve distance_level(n - 2)
						
					End Sub
					
					Default Public ReadOnly Property [getText](ByVal n As Integer) As Object
						Get
							Dim i As Integer
							Dim text As String
							
							text = indent(n) & "distance_levels ( " & CStr(count)
							If count > 0 Then
								text = text & vbCrLf
							Else
								text = text & " "
							End If
							For i = 0 To count - 1
								text = text & distance_level(i).getText(n + 1)
							Next 
							If count > 0 Then
								text = text & indent(n)
							End If
							text = text & ")" & vbCrLf
							
							getText = text
							
						End Get
					End Property
					
					''' <summary>
					''' The levels are concatenated in index order and wrapped in token 36 together
					''' with the level count.
					''' </summary>
					Public ReadOnly Property getBytes() As Byte()
						Get
							Dim k As Integer
							
							getBytes = Nothing
							For k = 0 To count - 1
								appendBytes(getBytes, distance_level(k).getbytes)
							Next 
							
							getBytes = writeByteToken(36, getBytes, count)
						End Get
					End Property
					
					
					Partial Public Structure tsDistanceLevel
						
						
						Public distance_level_header As tsDistanceLevelHeader
						Public sub_objects As tsSubObjects
						
						''' <summary>
						''' The sum of the faces reported by each sub-object in this level, and 0
						''' when there are none.
						''' </summary>
						Public ReadOnly Property faces() As Object
							Get
								Dim sum As Integer
								Dim so As Integer
								
								sum = 0
								For so = 0 To sub_objects.count - 1
									sum = sum + sub_objects.sub_object(so).faces
								Next 
								
								faces = sum
								
							End Get
						End Property
						
						''' <summary>
						''' Replaces both parts with new default values, which also resets the
						''' level's distance to 0 because the distance is stored in the header.
						''' </summary>
						Public Function clear()
							sub_objects = New tsSubObjects
							distance_level_header = New tsDistanceLevelHeader
						End Function
						
						Default Public ReadOnly Property [getText](ByVal n As Integer) As Object
							Get
								Dim text As String
								
								text = indent(n) & "distance_level (" & vbCrLf
								text = text & distance_level_header.getText(n + 1)
								text = text & sub_objects.getText(n + 1)
								text = text & indent(n) & ")" & vbCrLf
								
								getText = text
								
							End Get
						End Property
						
						''' <summary>
						''' The header is written first and the sub-objects after it, all wrapped in
						''' token 37.
						''' </summary>
						Public ReadOnly Property getbytes() As Byte()
							Get
								
								getbytes = distance_level_header.getBytes
								
								appendBytes(getbytes, sub_objects.getBytes)
								
								getbytes = writeByteToken(37, getbytes)
							End Get
						End Property
						
						''' <summary>
						''' Reads through to the header's dlevel_selection, the same field that
						''' tsDistanceLevels.add sets and compares.
						''' </summary>
						Public ReadOnly Property distance() As Single
							Get
								
								distance = distance_level_header.dlevel_selection.distance
								
							End Get
						End Property
						
						
						Partial Public Structure tsDistanceLevelHeader
							
							
							Public dlevel_selection As tsDlevelSel
							Public hierarchy As tsHierarchy
							
							Default Public ReadOnly Property [getText](ByVal n As Integer) As String
								Get
									Dim text As String
									
									text = indent(n) & "distance_level_header ( " & vbCrLf
									text = text & dlevel_selection.getText(n + 1)
									text = text & hierarchy.getText(n + 1)
									text = text & indent(n) & ")" & vbCrLf
									
									getText = text
									
								End Get
							End Property
							
							''' <summary>
							''' The selection distance is written before the hierarchy, inside token
							''' 34.
							''' </summary>
							Public ReadOnly Property getBytes() As Byte()
								Get
									getBytes = dlevel_selection.getBytes
									
									appendBytes(getBytes, hierarchy.getBytes)
									
									getBytes = writeByteToken(34, getBytes)
								End Get
							End Property
							
							
							Public Structure tsDlevelSel
								
								
								Public distance As Single
								
								Default Public ReadOnly Property [getText](ByVal n As Integer) As String
									Get
										Dim text As String
										
										text = indent(n) & "dlevel_selection ( " & CStr(distance) & " )" & vbCrLf
										
										getText = text
									End Get
								End Property
								
								Public ReadOnly Property getBytes() As Byte()
									Get
										' The distance is written as a Single inside token 35.
										getBytes = writeByteToken(35, singleToBytes(distance))
									End Get
								End Property
							End Structure
							
							
							Partial Public Structure tsHierarchy
								
							
							Private count As Integer
							
							Default Public ReadOnly Property [getText](ByVal n As Integer) As String
								Get
									Dim i As Integer
									Dim text As String
									
									' Lists the parent of every matrix in the shape's matrices
									' collection, with their number first, so every distance level
									' prints the same hierarchy. For example, three matrices with
									' parents 0, 0 and 1 give "hierarchy ( 3 0 0 1 )".
									text = indent(n) & "hierarchy ( " & CStr(matrices.count)
									For i = 0 To matrices.count - 1
										text = text & " " & CStr(matrices.matrix(i).parent)
									Next 
									text = text & " )" & vbCrLf
									
									getText = text
									
								End Get
							End Property
							
							End Structure
						End Structure
					End Structure
				End Structure
			End Structure
		End Structure
	End Structure
End Class
