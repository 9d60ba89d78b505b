' Holds a profile's objects, draw parts and vertices, and turns them into binary tokens, indented
' script text and WinForms tree nodes. Objects live in dtxPrfObjects, and each one owns a
' dtxPrfDrawParts list. merge runs from the object list down to each object and then to that
' object's draw parts, filling values the profile did not load from the same-named entry of the
' inherited profile. Entries that exist only in the inherited profile are appended and flagged
' with setNew, so getBytes and the text writers skip them while the completeness checks still
' count them. Parent links are names, which getHierarchy resolves to indices before the tree and
' text walks.
Imports System.Text
Imports System.Math

Partial Public Class dtxProfileClass

#Region "Structures"
#Region "class variables"
    Partial Public Structure dtxPrfPart

        ''' <summary>
        ''' Builds the Part block with tab indentation. Only a loaded inherit and drop are written,
        ''' so values that came through inheritance never show, and the body text comes from tools.
        ''' </summary>
        Public ReadOnly Property getText()
            Get
                Dim usetext As String = "			Part " & name & " {" & vbCrLf

                If inherit.loadedValue <> "" Then
                    usetext &= "				inherits " & inherit.loadedValue & ";" & vbCrLf
                End If

                If drop.loadedValue = True Then
                    usetext &= "				drop;" & vbCrLf
                End If
                usetext &= tools.getText
                usetext &= "			}" & vbCrLf

                Return usetext

            End Get
        End Property

    End Structure
#End Region

    'This structure version
    Public Structure dtxPrfObjects
#Region "class variables"
        ''' <summary>
        ''' Grown one slot at a time with ReDim Preserve, and Nothing until the first object is
        ''' added, which count reports as 0.
        ''' </summary>
        Public obj() As dtxPrfObject
        ''' <summary>
        ''' Set by merge; false means at least one object touched by the last merge was left
        ''' incomplete.
        ''' </summary>
        Dim complete As Boolean
        ''' <summary>
        ''' Names the profile this list inherits from; merge fills it from its argument only when
        ''' the profile loaded none.
        ''' </summary>
        Public inherit As dtxPrfString
#End Region

#Region "class methods"
        ''' <summary>
        ''' Appends an object with an empty parent and the given drop flag and returns its new
        ''' index. A name already present returns -1 and changes nothing.
        ''' </summary>
        Public Function add(ByVal name As String, Optional ByVal dropFlag As Boolean = False) As Integer
            Dim count As Short = Me.count
            For i As Integer = 0 To count - 1
                If obj(i).name = name Then Return -1
            Next
            ' VB upper bounds are inclusive, so ReDim to the old count adds exactly one element:
            ' with 3 objects, obj(3) becomes the new slot.
            ReDim Preserve obj(count)
            obj(count).name = name
            obj(count).parent.value = ""
            obj(count).drop.value = dropFlag
            Return count
        End Function

        Public Function exists(ByVal name As String) As Boolean
            Dim count As Short = Me.count

            For i As Integer = 0 To count - 1
                If obj(i).name = name Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' The structure is returned by value, so changing the result does not touch the array. An
        ''' unknown name yields a default, empty object.
        ''' </summary>
        Public Function getbyname(ByVal name As String) As dtxPrfObject
            Dim count As Short = Me.count

            For i As Integer = 0 To count - 1
                If obj(i).name = name Then Return obj(i)
            Next

            Return New dtxPrfObject
        End Function

        ''' <summary>
        ''' Returns -1 when no object has this name.
        ''' </summary>
        Public Function getIndexByName(ByVal name As String) As Integer
            Dim count As Short = Me.count

            For i As Integer = 0 To count - 1
                If obj(i).name = name Then Return i
            Next

            Return -1
        End Function


        'adds object
        Public Function addObject(ByVal inobject As dtxPrfObject) As Integer
            ' An existing name is updated in place rather than duplicated. Drop can only be
            ' switched on, subobjectid is copied when the incoming object loaded a non-zero value,
            ' and the existing index is returned.
            Dim n As Integer = count

            Dim iter As Integer
            Dim i As Integer
            Dim j As Integer
            'Check for existing object

            For iter = 0 To count - 1
                If obj(iter).name = inobject.name Then

                    If inobject.drop.value Then obj(iter).drop.value = True
                    If inobject.subobjectid.loadedValue <> 0 Then obj(iter).subobjectid.value = inobject.subobjectid.value
                    Return iter
                End If
            Next

            ' For a new name every scalar field is copied. Draw parts go through addDrawPart,
            ' which keeps only each part's name, so the incoming parts' drop and inherit settings
            ' are not carried over.
            ReDim Preserve obj(n)

            obj(n).name = inobject.name
            obj(n).subobjectid = inobject.subobjectid
            obj(n).drop = inobject.drop
            obj(n).inherit = inobject.inherit
            obj(n).parent = inobject.parent
            obj(n).origin_x = inobject.origin_x
            obj(n).origin_y = inobject.origin_y
            obj(n).origin_z = inobject.origin_z
            obj(n).origin_angle = inobject.origin_angle

            For i = 0 To inobject.drawparts.count - 1
                j = obj(n).drawparts.addDrawPart(inobject.drawparts.drawpart(i))
            Next

            Return n
        End Function


        ''' <summary>
        ''' Reading Length on a Nothing array throws, and the catch turns that into 0, so an empty
        ''' list needs no initialisation.
        ''' </summary>
        Public ReadOnly Property count() As Integer
            Get
                Try
                    Return obj.Length
                Catch e As Exception
                    Return 0
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Merges the object list of the profile named _inherit into this one. The inherit name is
        ''' filled from _inherit only when nothing was loaded. The merge is abandoned when either
        ''' name is empty or a loaded name differs from _inherit, so a profile takes objects only
        ''' from the profile it names.
        ''' </summary>
        Public Sub merge(ByVal objects As dtxPrfObjects, ByVal _inherit As String)
            If inherit.loadedValue = "" Then
                inherit.inheritValue = _inherit
            End If

            'if can't/shouldn't merge, exit
            If _inherit = "" Or inherit.value = "" Then Return
            If inherit.loadedValue <> "" Then
                If inherit.loadedValue <> _inherit Then
                    Return
                End If
            End If

            ' This local shadows the field. Any object left incomplete clears it, and it is copied
            ' to Me.complete at the end.
            Dim complete As Boolean = True

            Dim i, j As Integer

            For i = 0 To objects.count - 1

                Dim merge As Boolean = False
                Dim objectil As String

                ' The qualified inherit name is the profile name, a dot and the object name.
                ' Merging object "wheel" from profile "base" gives "base.wheel".
                objectil = _inherit & "." & objects.obj(i).name

                ' Setting j to Me.count ends the search at the first match, so only the first
                ' object with that name receives the merge.
                For j = 0 To Me.count - 1


                    If obj(j).name = objects.obj(i).name Then
                        ' Inherit is set before the object's own merge because that merge does
                        ' nothing unless inherit.value equals objectil.
                        If obj(j).inherit.isLoaded = False Then obj(j).inherit.inheritValue = objectil
                        If obj(j).parent.isLoaded = False Then obj(j).parent.inheritValue = objects.obj(i).parent.value

                        Me.obj(j).merge(objects.obj(i), objectil)

                        If Me.obj(j).isComplete = False Then complete = False

                        j = Me.count
                        merge = True
                    End If
                Next
                ' Objects that only the inherited profile has are appended with setNew. They then
                ' take part in the hierarchy and completeness checks but are left out of getBytes
                ' and the text output.
                If merge = False Then
                    Dim count As Integer = Me.count
                    ReDim Preserve obj(count)
                    obj(count).setNew()
                    obj(count).inherit.inheritValue = objectil
                    obj(count).parent.inheritValue = objects.obj(i).parent.value
                    obj(count).name = objects.obj(i).name
                    obj(count).merge(objects.obj(i), objectil)
                    If obj(count).isComplete = False Then complete = False
                End If

            Next
            Me.complete = complete
        End Sub

        ''' <summary>
        ''' Returns false when an inherit is named but the last merge did not finish, or when any
        ''' single object is incomplete. With no inherit and no objects it returns true.
        ''' </summary>
        Public ReadOnly Property iscomplete() As Boolean
            Get
                If inherit.value <> "" And complete = False Then Return False

                For i As Integer = 0 To Me.count - 1
                    If obj(i).isComplete = False Then Return False
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Writes an OBJECTS token that holds an optional INHERIT token and one OBJECT token per
        ''' object the profile defines itself. The count passed on is the number written, not
        ''' Me.count: with two loaded objects and one merged-in object it is 2.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim temp() As Byte

                Dim i As Integer

                If inherit.isLoaded Then
                    appendBytes(temp, writeByteToken(DTXPRF_TOKEN_INHERIT, wrapStringToBytes(inherit.loadedValue), -1, ""))
                End If

                Dim count As Integer = 0

                For i = 0 To Me.count - 1
                    If (obj(i).isNew = False) Then
                        appendBytes(temp, writeByteToken(DTXPRF_TOKEN_OBJECT, obj(i).getBytes, -1, ""))
                        count = count + 1
                    End If
                Next

                Return writeByteToken(DTXPRF_TOKEN_OBJECTS, temp, count, "")
            End Get
        End Property

        ''' <summary>
        ''' For each object, returns the index of the first object whose name equals its parent
        ''' value, or -1 when none does, so an unknown parent name makes the object a root. For
        ''' example, names a, b, c with parents "", a, a give {-1, 0, 0}.
        ''' </summary>
        Public ReadOnly Property getHierarchy() As Integer()
            Get
                Dim parent(Me.count - 1) As Integer

                Dim i, j As Integer

                Dim parentFound As Boolean

                For j = 0 To Me.count - 1
                    parentFound = False
                    For i = 0 To Me.count - 1
                        If obj(i).name = obj(j).parent.value Then
                            parent(j) = i
                            parentFound = True
                            i = Me.count
                        End If
                    Next
                    If Not parentFound Then parent(j) = -1

                Next
                Return parent
            End Get
        End Property

        ''' <summary>
        ''' Builds the subtree below index parent, where -1 means the roots. Each matching child
        ''' gets its own node. The recursive result for that child is unpacked so its nodes hang
        ''' directly under the child's node, with no extra wrapper. The hierarchy is recomputed on
        ''' every call, and the recursion relies on the parent names forming no cycle.
        ''' </summary>
        Public Function getTreeNodes(ByVal _drop As Boolean, ByVal _hide As Boolean, ByVal parent As Integer) As System.Windows.Forms.TreeNode
            Dim i As Integer
            Dim hierarchy() As Integer = getHierarchy

            Dim child As Integer
            Dim newNode As New System.Windows.Forms.TreeNode

            ' The root call leaves Text empty. In the recursive call below, only the returned
            ' node's children are used.
            If parent <> -1 Then
                newNode.Text = obj(parent).name
            End If

            Dim flag As Boolean = False

            For child = 0 To Me.count - 1
                If hierarchy(child) = parent Then

                    Dim thisNode As New System.Windows.Forms.TreeNode
                    Dim thisSubNode As System.Windows.Forms.TreeNode

                    ' getTreeNode takes (_hide, _drop) in that order. It only ORs the two, so
                    ' passing them swapped gives the same node, whose icon already counts them.
                    thisNode = obj(child).getTreeNode(_drop, _hide)

                    If _drop = True Or _hide = True Then
                        thisNode.ForeColor = Drawing.Color.Gray
                    End If

                    newNode.Nodes.Add(thisNode)

                    thisSubNode = getTreeNodes(_drop, _hide, child)

                    For i = 0 To thisSubNode.GetNodeCount(False) - 1
                        newNode.LastNode.Nodes.Add(thisSubNode.Nodes(i))
                    Next

                    flag = True
                End If
            Next
            ' A node with no children is returned with empty text.
            If flag = False Then newNode.Text = ""
            Return newNode

        End Function

        ''' <summary>
        ''' Writes each child of parent as an Object block indented by level+4: first its own
        ''' settings, then its child objects one level deeper inside the same braces, so the nesting
        ''' follows the parent links. Returns empty text when parent has no children.
        ''' </summary>
        Public Function getText(ByVal level As Integer, ByVal _drop As Boolean, ByVal _hide As Boolean, ByVal parent As Integer) As String
            Dim i As Integer
            Dim hierarchy() As Integer = getHierarchy

            Dim child As Integer
            Dim itemName As String = ""
            Dim newNode As New System.Windows.Forms.TreeNode

            Dim flag As Boolean = False

            For child = 0 To Me.count - 1
                If hierarchy(child) = parent Then

                    Dim thisNode As New System.Windows.Forms.TreeNode

                    If _drop = True Or _hide = True Then
                        thisNode.ImageIndex += 1
                        thisNode.ForeColor = Drawing.Color.Gray
                    End If
                    itemName &= indent(level + 4) & "Object " & obj(child).name & "{" & vbCrLf
                    itemName &= obj(child).getText(level)
                    Dim thisSubName As String

                    thisSubName = getText(level + 1, _drop, _hide, child)

                    itemName &= thisSubName
                    itemName &= indent(level + 4) & "}" & vbCrLf

                    flag = True
                End If
            Next
            If flag = False Then itemName = ""
            Return itemName
        End Function
#End Region

    End Structure

    'This structure version
    Public Structure dtxPrfDrawPart
#Region "class variables"
        Public name As String
        Public drop As dtxPrfBoolean
        Public inherit As dtxPrfString
        ''' <summary>
        ''' Set by merge once the part has taken its values from the inherited part.
        ''' </summary>
        Dim complete As Boolean
        ''' <summary>
        ''' Set by setNew on parts that exist only because of a merge; such parts are never written.
        ''' </summary>
        Dim added As Boolean
#End Region

#Region "class methods"
        Public Sub setNew()
            added = True
        End Sub

        Public ReadOnly Property isNew()
            Get
                Return added
            End Get
        End Property
        
        ''' <summary>
        ''' Acts at most once. It stops if this part is already complete, if the source part is not,
        ''' or if this part's inherit value is not exactly _inherit. A part whose own drop is set
        ''' counts as complete without taking anything; otherwise only the drop flag is inherited.
        ''' </summary>
        Public Sub merge(ByVal drawpart As dtxPrfDrawPart, ByVal _inherit As String)
            If isComplete = True Or drawpart.isComplete = False Then Exit Sub
            If inherit.value <> _inherit Then
                Exit Sub
            End If
            complete = True
            If drop.value = True Then Return
            drop.inheritValue = drawpart.drop.value
        End Sub

        ''' <summary>
        ''' Emits a NAME token, plus a DROP token only when drop was loaded, so an inherited drop is
        ''' not saved. The caller wraps the result in a DRAWPART token.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim usebytes() As Byte
                appendBytes(usebytes, writeByteToken(DTXPRF_TOKEN_NAME, wrapStringToBytes(name), -1, ""))

                If drop.isLoaded Then
                    appendBytes(usebytes, writeByteToken(DTXPRF_TOKEN_DROP, booleanToByte(drop.loadedValue), -1, ""))
                End If

                Return usebytes

            End Get
        End Property

        ''' <summary>
        ''' Writes Draw(name); or DropPart name; at indent level+5. The choice uses only the loaded
        ''' drop, so a part dropped through inheritance is still written as Draw.
        ''' </summary>
        Default Public ReadOnly Property getText(ByVal level As Integer) As Object
            Get
                If drop.loadedValue = False Then
                    Return indent(level + 5) & "Draw(" + name & ");" & vbCrLf
                Else
                    Return indent(level + 5) & "DropPart " & name & ";" & vbCrLf
                End If
            End Get
        End Property

        ''' <summary>
        ''' Complete unless the part names an inherit and merge has not yet finished it.
        ''' </summary>
        Public ReadOnly Property isComplete() As Boolean
            Get
                If inherit.value <> "" And complete = False Then Return False

                Return True
            End Get
        End Property
#End Region

    End Structure


    Public Structure dtxPrfDrawParts
        ' This struct will contain an array of dtxPrfDrawPart

        Public drawpart() As dtxPrfDrawPart
        Public inherit As dtxPrfString
        Dim complete As Boolean
        ''' <summary>
        ''' Unlike the object list's add, a duplicate name returns the existing index instead of -1,
        ''' so the caller cannot tell a new part from an existing one.
        ''' </summary>
        Public Function add(ByVal name As String, Optional ByVal dropFlag As Boolean = False) As Integer
            Dim count As Integer = Me.count

            For i As Integer = 0 To count - 1
                If drawpart(i).name = name Then
                    Return i
                End If
            Next

            ReDim Preserve drawpart(count)
            drawpart(count).name = name
            drawpart(count).drop.value = dropFlag
            Return count
        End Function

        Public Function getIndexByName(ByVal name As String) As Integer
            Dim count As Integer = Me.count

            For i As Integer = 0 To count - 1
                If drawpart(i).name = name Then
                    Return i
                End If
            Next

            Return -1
        End Function

        Public Function getByName(ByVal name As String) As dtxPrfDrawPart
            For i As Integer = 0 To count - 1
                If drawpart(i).name = name Then
                    Return drawpart(i)
                End If
            Next

            Return New dtxPrfDrawPart
        End Function


        ''' <summary>
        ''' Copies only the name of indrawpart; the new slot's drop and inherit stay at their
        ''' defaults.
        ''' </summary>
        Public Function addDrawPart(ByVal indrawpart As dtxPrfDrawPart) As Integer

            Dim count As Integer = Me.count

            Dim i As Integer

            For i = 0 To count - 1
                If drawpart(i).name = indrawpart.name Then
                    Return i
                End If
            Next

            ReDim Preserve drawpart(count)
            drawpart(count).name = indrawpart.name
            Return count
        End Function

        Public ReadOnly Property count() As Integer
            Get
                Try
                    Return drawpart.Length
                Catch e As Exception
                    Return 0
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Follows the same guard and match-or-append pattern as the object list's merge, but one
        ''' level down, at the part level.
        ''' </summary>
        Public Sub merge(ByVal drawparts As dtxPrfDrawParts, ByVal _inherit As String)
            'if inherit isn't loaded, set it to merging object which is _inherit
            If inherit.loadedValue = "" Then
                inherit.inheritValue = _inherit
            End If
            'if can't/shouldn't merge, exit
            If _inherit = "" Or inherit.value = "" Then Return
            If inherit.loadedValue <> "" Then
                If inherit.loadedValue <> _inherit Then
                    Return
                End If
            End If

            'We are about to merge
            Dim complete As Boolean = True
            Dim i, j As Integer


            For i = 0 To drawparts.count - 1
                Dim merge As Boolean = False
                Dim parentil As String

                ' For example, _inherit base.wheel and part rim give base.wheel.rim, which the
                ' part's merge then compares against its own inherit value.
                parentil = _inherit & "." & drawparts.drawpart(i).name


                For j = 0 To Me.count - 1
                    If drawpart(j).name = drawparts.drawpart(i).name Then

                        ' A part that loaded its own inherit keeps it. If that differs from
                        ' parentil, the part's merge does nothing and the part stays incomplete.
                        If drawpart(j).inherit.loadedValue = "" Then drawpart(j).inherit.inheritValue = parentil

                        Me.drawpart(j).merge(drawparts.drawpart(i), parentil)

                        If Me.drawpart(j).isComplete = False Then complete = False

                        j = Me.count
                        merge = True
                    End If
                Next
                ' Parts found only in the inherited list are appended with setNew and merged
                ' straight away, so they count toward completeness but are not written.
                If merge = False Then
                    Dim count As Integer = Me.count

                    ReDim Preserve drawpart(count)

                    'if object is referenced from another profile, keep flag so it can be added there

                    drawpart(count).setNew()

                    drawpart(count).inherit.inheritValue = parentil


                    drawpart(count).name = drawparts.drawpart(i).name

                    drawpart(count).merge(drawparts.drawpart(i), parentil)

                    If drawpart(count).isComplete = False Then complete = False

                End If
            Next
            Me.complete = complete
        End Sub

        ''' <summary>
        ''' Returns false when an inherit is named but the last merge did not finish, or when any
        ''' single part is incomplete.
        ''' </summary>
        Public ReadOnly Property iscomplete() As Boolean
            Get
                If inherit.value <> "" And complete = False Then Return False

                For i As Integer = 0 To Me.count - 1
                    If drawpart(i).isComplete = False Then Return False
                Next

                Return True


            End Get

        End Property

        ''' <summary>
        ''' Wraps one DRAWPART token per part the profile defines in a DRAWPARTS token that carries
        ''' that count; merged-in parts are skipped.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim count As Integer = 0

                Dim i As Integer

                Dim temp() As Byte

                For i = 0 To Me.count - 1
                    If (drawpart(i).isNew = False) Then
                        appendBytes(temp, writeByteToken(DTXPRF_TOKEN_DRAWPART, drawpart(i).getBytes, -1, ""))
                        count = count + 1
                    End If
                Next

                Return writeByteToken(DTXPRF_TOKEN_DRAWPARTS, temp, count, "")
            End Get
        End Property

        ''' <summary>
        ''' Joins the text of the parts the profile defines. With none it returns Nothing, which
        ''' &amp; treats as empty text when an object appends it.
        ''' </summary>
        Default Public ReadOnly Property getText(ByVal level As Integer) As String
            Get
                Dim i As Integer
                Dim newString As String
                For i = 0 To Me.count - 1
                    If drawpart(i).isNew = False Then newString &= drawpart(i).getText(level)
                Next
                Return newString
            End Get
        End Property
    End Structure

    'This structure version
    Public Structure dtxPrfObject
#Region "class variables"
        Public name As String
        Public inherit As dtxPrfString
        Public drop As dtxPrfBoolean
        Public parent As dtxPrfString
        ''' <summary>
        ''' Written as a 32-bit unsigned value in the binary form.
        ''' </summary>
        Public subobjectid As dtxPrfLong
        Public origin_x As dtxPrfSingle
        Public origin_y As dtxPrfSingle
        Public origin_z As dtxPrfSingle
        Public origin_angle As dtxPrfSingle

        ''' <summary>
        ''' Owned by this object; its merge receives this object's qualified inherit name.
        ''' </summary>
        Public drawparts As dtxPrfDrawParts
        ''' <summary>
        ''' Set by merge when the object has taken, or chosen not to take, values from the inherited
        ''' object.
        ''' </summary>
        Dim complete As Boolean
        ''' <summary>
        ''' Set by setNew when the object exists only because of a merge.
        ''' </summary>
        Dim added As Boolean

#End Region

#Region "class methods"

        Public Sub setNew()
            added = True
        End Sub

        Public ReadOnly Property isNew()
            Get
                Return added
            End Get
        End Property

        ''' <summary>
        ''' Takes values at most once from obj, the same-named object of the inherited profile. It
        ''' aborts without marking complete when this object is already complete, obj is incomplete,
        ''' inherit.value is not _inherit, or the parent values differ; the parent case also shows a
        ''' message box. A dropped object is marked complete before any copying, so it inherits
        ''' nothing.
        ''' </summary>
        Public Function merge(ByVal obj As dtxPrfObject, ByVal _inherit As String) As Boolean
            'If target object is complete, or if the merging profile is
            'unsuitable to merge, abort    
            If isComplete = True Or obj.isComplete = False Then Exit Function

            If inherit.value <> _inherit Then
                Exit Function
            End If

            If parent.value <> obj.parent.value Then
                MsgBox("Parent mismatch " & name & "->" & parent.value & " " & obj.name & "->" & obj.parent.value)
                Exit Function
            End If

            complete = True

            If drop.value Then Exit Function

            subobjectid.inheritValue = obj.subobjectid.value
            drop.inheritValue = obj.drop.value
            parent.inheritValue = obj.parent.value

            origin_x.inheritValue = obj.origin_x.value
            origin_y.inheritValue = obj.origin_y.value
            origin_z.inheritValue = obj.origin_z.value
            origin_angle.inheritValue = obj.origin_angle.value

            ' The draw-part list receives this object's qualified name, so its parts' inherit
            ' names extend it: base.wheel becomes base.wheel.rim.
            drawparts.merge(obj.drawparts, _inherit)
            complete = True
        End Function

        ''' <summary>
        ''' The image index starts at 0, adds 1 when the object is hidden, dropped from above or
        ''' dropped itself, and adds 2 when it inherits, so a dropped, inheriting object gets 3. The
        ''' info children use image 29, or 34 once the node is greyed.
        ''' </summary>
        Public Function getTreeNode(ByVal _hide As Boolean, ByVal _drop As Boolean) As System.Windows.Forms.TreeNode
            Dim thisNode As New System.Windows.Forms.TreeNode
            Dim color As Byte = 0
            Dim infoImage As Byte = 29

            thisNode.Text = name

            If _hide Or _drop Or drop.value Then
                color += 1
                infoImage = 34
                thisNode.ForeColor = Drawing.Color.Gray
            End If

            If inherit.value <> "" Then
                color += 2
                thisNode.Nodes.Add("Inherit ( " & inherit.value & " )")
                thisNode.LastNode.ImageIndex = infoImage
                thisNode.LastNode.ForeColor = thisNode.ForeColor

            End If

            thisNode.ImageIndex = color
            thisNode.SelectedImageIndex = color
            ' A dropped object shows only a Dropped entry. Otherwise it lists SubObjectId, Origin
            ' and its draw parts, showing 0 for any value that was neither loaded nor inherited.
            If drop.value = True Then
                thisNode.Nodes.Add("Dropped ( )")
                thisNode.LastNode.ImageIndex = 34
                thisNode.LastNode.ForeColor = Drawing.Color.Gray
            Else

                If subobjectid.isLoaded Or subobjectid.isInherited Then
                    thisNode.Nodes.Add("SubObjectId ( " & subobjectid.value & " )")
                    thisNode.LastNode.ImageIndex = infoImage
                    thisNode.LastNode.ForeColor = thisNode.ForeColor
                Else
                    thisNode.Nodes.Add("SubObjectId ( 0 )")
                    thisNode.LastNode.ImageIndex = infoImage
                    thisNode.LastNode.ForeColor = thisNode.ForeColor
                End If

                If origin_x.isLoaded Or origin_x.isInherited Then
                    ' Only x is rounded to four places, and the loaded-or-inherited test looks at
                    ' x alone.
                    thisNode.Nodes.Add("Origin ( " & Round(origin_x.value, 4) & " " & origin_y.value & " " & origin_z.value & " )")
                    thisNode.LastNode.ImageIndex = infoImage
                    thisNode.LastNode.ForeColor = thisNode.ForeColor

                Else
                    thisNode.Nodes.Add("Origin ( 0 0 0 )")
                    thisNode.LastNode.ImageIndex = infoImage
                    thisNode.LastNode.ForeColor = thisNode.ForeColor

                End If

                Dim i As Integer
                Dim subnode As System.Windows.Forms.TreeNode
                Dim subcolor As Byte

                For i = 0 To drawparts.count - 1
                    subnode = New System.Windows.Forms.TreeNode
                    ' Draw parts use image 35, or 36 when greyed by a hide, an inherited drop or
                    ' their own drop.
                    subcolor = 35

                    If _hide Or _drop Or drawparts.drawpart(i).drop.value Then

                        subcolor += 1
                        subnode.ForeColor = Drawing.Color.Gray

                    End If

                    subnode.Text = drawparts.drawpart(i).name
                    subnode.ImageIndex = subcolor
                    subnode.SelectedImageIndex = subcolor

                    thisNode.Nodes.Add(subnode)


                Next
            End If

            Return thisNode

        End Function

        ''' <summary>
        ''' Incomplete while an inherit is named and the merge is unfinished, or while any of its
        ''' draw parts is incomplete.
        ''' </summary>
        Public ReadOnly Property isComplete() As Boolean
            Get
                If inherit.value <> "" And complete = False Then Return False

                If Not drawparts.iscomplete Then Return False

                Return True
            End Get
        End Property

        ''' <summary>
        ''' The PARENT token is always written with the loaded value, even when that is empty.
        ''' INHERIT, DROP and SUBOBJECTID appear only when loaded. The draw-part bytes are appended
        ''' as they are because they already carry their DRAWPARTS wrapper.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get

                Dim usebytes() As Byte
                appendBytes(usebytes, writeByteToken(DTXPRF_TOKEN_NAME, wrapStringToBytes(name), -1, ""))
                appendBytes(usebytes, writeByteToken(DTXPRF_TOKEN_PARENT, wrapStringToBytes(parent.loadedValue), -1, ""))

                If inherit.isLoaded Then
                    appendBytes(usebytes, writeByteToken(DTXPRF_TOKEN_INHERIT, wrapStringToBytes(inherit.loadedValue), -1, ""))
                End If

                If drop.isLoaded Then
                    appendBytes(usebytes, writeByteToken(DTXPRF_TOKEN_DROP, booleanToByte(drop.loadedValue), -1, ""))
                End If

                If subobjectid.isLoaded Then
                    appendBytes(usebytes, writeByteToken(DTXPRF_TOKEN_SUBOBJECTID, uint32ToBytes(subobjectid.loadedValue), -1, ""))
                End If

                ' The four singles x, y, z and angle share one ORIGIN token, and whether it is
                ' written depends on origin_x alone.
                If origin_x.isLoaded Then
                    Dim originBytes() As Byte
                    originBytes = singleToBytes(origin_x.loadedValue)
                    appendBytes(originBytes, singleToBytes(origin_y.loadedValue))
                    appendBytes(originBytes, singleToBytes(origin_z.loadedValue))
                    appendBytes(originBytes, singleToBytes(origin_angle.loadedValue))
                    appendBytes(usebytes, writeByteToken(DTXPRF_TOKEN_ORIGIN, originBytes, -1, ""))
                End If

                'drawparts getbytes
                appendBytes(usebytes, drawparts.getBytes())

                Return usebytes


            End Get
        End Property

        ''' <summary>
        ''' Writes only what this object loaded itself, each line indented at level+5, then its
        ''' defined draw parts; inherited values never appear in the text.
        ''' </summary>
        Default Public ReadOnly Property getText(ByVal level As Integer) As Object

            Get
                Dim usetext As String

                If inherit.loadedValue <> "" Then
                    usetext &= indent(level + 5) & "inherits " & inherit.loadedValue & ";" & vbCrLf
                End If

                If drop.loadedValue = True Then usetext &= indent(level + 5) & "drop;" & vbCrLf

                If subobjectid.isLoaded Then usetext &= indent(level + 5) & "subobjectid=" & subobjectid.loadedValue & ";" & vbCrLf

                ' The text origin carries x, y and z only; origin_angle is not written. Numbers
                ' are converted with the current culture, which the package's getText sets to
                ' en-GB.
                If origin_x.isLoaded Then usetext &= indent(level + 5) & "origin=(" & origin_x.loadedValue & "," & origin_y.loadedValue & "," & origin_z.loadedValue & ");" & vbCrLf

                usetext &= drawparts(level)
                Return usetext
            End Get
        End Property
#End Region

    End Structure

    'This structure version

    Public Structure dtxPrfVertex
#Region "class variables"
        Public x As Single
        Public y As Single
        Public z As Single
        Public u As Single
        Public v As Single
        ''' <summary>
        ''' Marks the last vertex of a run. It is written as a BREAK token in the binary form or as
        ''' a vertices.break line in the text.
        ''' </summary>
        Public isEnd As Boolean
        ''' <summary>
        ''' Set by setnew.
        ''' </summary>
        Dim added As Boolean
#End Region

#Region "class methods"
        ''' <summary>
        ''' Inside the VERTEX token come x, y and z as singles, then a UVS token wrapping one UV
        ''' token of u and v, then a BREAK token only when isEnd is set.
        ''' </summary>
        Public ReadOnly Property getBytes() As Byte()
            Get
                Dim mappingBytes() As Byte
                Dim usebytes() As Byte = singleToBytes(x)
                appendBytes(usebytes, singleToBytes(y))
                appendBytes(usebytes, singleToBytes(z))
                Dim useBytes2() As Byte
                useBytes2 = singleToBytes(u)
                appendBytes(useBytes2, singleToBytes(v))
                appendBytes(mappingBytes, writeByteToken(DTXPRF_TOKEN_UV, useBytes2, -1, ""))

                appendBytes(usebytes, writeByteToken(DTXPRF_TOKEN_UVS, mappingBytes, -1, ""))

                If isEnd = True Then
                    appendBytes(usebytes, writeByteToken(DTXPRF_TOKEN_BREAK, booleanToByte(isEnd), -1, ""))
                End If
                Return writeByteToken(DTXPRF_TOKEN_VERTEX, usebytes, -1, "")
            End Get
        End Property

        ''' <summary>
        ''' Numbers are formatted with the current culture, so the decimal separator in each
        ''' vertices.add line follows that culture.
        ''' </summary>
        Public ReadOnly Property getText()
            Get
                Dim newString As String
                newString = "					vertices.add(" & x & "," & y & "," & z & "," & u & "," & v & ");" & vbCrLf
                If isEnd Then newString &= "					vertices.break;" & vbCrLf

                Return newString
            End Get
        End Property

        Public Sub setnew()
            added = True

        End Sub

        Public ReadOnly Property isnew()
            Get
                Return added
            End Get
        End Property
#End Region
    End Structure

    'This structure is a collection of verticies
    Partial Public Structure dtxPrfVertices
#Region "class variables"
        ''' <summary>
        ''' Array of vertices, stored in list order.
        ''' </summary>
        Public vertex() As dtxPrfVertex
#End Region

    End Structure
#End Region


End Class
