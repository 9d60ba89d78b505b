' Defines how several world-file items are parsed from and written to the token stream. Each item
' class names its token through the base constructor and pre-creates every child object, so the
' reader and writer can call children directly. Reading peeks each child token's name and hands
' the stream to the matching child object; an unknown name ends reading of that item. Writing
' emits UiD first without a check, then each child that is not IsNull, in a fixed order per class,
' with TrItemId kept as a list so repeated elements survive a round trip.
Imports TsfDynLib

Partial Public Class MstsWorldFile
    Inherits MstsParameter

    Partial Public Class MstsTrackObj
        Inherits WorldItem

        ''' <summary>
        ''' Writes the track object's children in this fixed order, whatever order they were read
        ''' in. UiD is emitted unconditionally; every other child appears only when its IsNull is
        ''' false. Reordering these lines changes the layout of the written file.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            UiD.WriteToStream(stream, indent)

            If Not SectionIdx.IsNull Then SectionIdx.WriteToStream(stream, indent)
            If Not Elevation.IsNull Then Elevation.WriteToStream(stream, indent)
            If Not JNodePosn.IsNull Then JNodePosn.WriteToStream(stream, indent)
            If Not StaticFlags.IsNull Then StaticFlags.WriteToStream(stream, indent)
            If Not Quality.IsNull Then Quality.WriteToStream(stream, indent)
            If Not FileName.IsNull Then FileName.WriteToStream(stream, indent)
            If Not Position.IsNull Then Position.WriteToStream(stream, indent)
            If Not Direction.IsNull Then Direction.WriteToStream(stream, indent)
            If Not QDirection.IsNull Then QDirection.WriteToStream(stream, indent)
            If Not Matrix3x3.IsNull Then Matrix3x3.WriteToStream(stream, indent)
            If Not MaxVisDistance.IsNull Then MaxVisDistance.WriteToStream(stream, indent)
            If Not VDbId.IsNull Then VDbId.WriteToStream(stream, indent)
            If Not StaticDetailLevel.IsNull Then StaticDetailLevel.WriteToStream(stream, indent)
            If Not CollideFlags.IsNull Then CollideFlags.WriteToStream(stream, indent)
            If Not CollideFunction.IsNull Then CollideFunction.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' Level crossing item: the same read/dispatch pattern as the other items, plus its own
    ''' parameter, data and timing children, a list of TrItemId entries and a crash probability.
    ''' </summary>
    Public Class MstsLevelCr ' Level crossing
        Inherits WorldItem

        ''' <summary>
        ''' The string passed to the base constructor is this item's token name. Every child is
        ''' created here, so the reader and writer can call it without testing for Nothing. An
        ''' element missing from the input keeps this fresh object, and the writer skips it whenever
        ''' IsNull reports true.
        ''' </summary>
        Public Sub New()
            MyBase.New("LevelCr")
            UiD = New MstsUiD
            LevelCrParameters = New MstsLevelCrParameters
            LevelCrData = New MstsLevelCrData
            LevelCrTiming = New MstsLevelCrTiming
            TrItemId = New List(Of MstsTrItemId)()
            FileName = New MstsFileName
            StaticFlags = New MstsStaticFlags
            Position = New MstsPosition
            QDirection = New MstsQDirection
            MaxVisDistance = New MstsMaxVisDistance
            VDbId = New MstsVDbId
            StaticDetailLevel = New MstsStaticDetailLevel
            CrashProbability = New MstsCrashProbability
        End Sub

        Public LevelCrParameters As MstsLevelCrParameters ' Level crossing parameters
        Public LevelCrData As MstsLevelCrData ' Level crossing data
        Public LevelCrTiming As MstsLevelCrTiming ' Level crossing timing
        ''' <summary>
        ''' The only child that may repeat. Each TrItemId element read becomes its own entry, and
        ''' the entries keep the input order.
        ''' </summary>
        Public TrItemId As List(Of MstsTrItemId)
        Public FileName As MstsFileName
        Public StaticFlags As MstsStaticFlags
        Public Position As MstsPosition
        Public QDirection As MstsQDirection
        Public MaxVisDistance As MstsMaxVisDistance
        Public VDbId As MstsVDbId
        Public StaticDetailLevel As MstsStaticDetailLevel
        Public CrashProbability As MstsCrashProbability

        ''' <summary>
        ''' Always True, so a level crossing is always treated as having content, even when every
        ''' optional child is null.
        ''' </summary>
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Loops until the stream reports the end of this item's token. Each pass peeks the next
        ''' child's start token and lets the matching child object consume it. A single-valued
        ''' element that occurs twice is read into the same object again. Example: children UiD,
        ''' TrItemId, TrItemId, FileName give two list entries, and the other fields stay as the
        ''' constructor made them.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            Dim token As MstsToken
            Do Until stream.IsAtEnd(Me.Token)
                token = stream.PeekStart()
                Select Case token.Name
                    Case "UiD"
                        Me.UiD.ReadFromStream(token, stream)
                    Case "LevelCrParameters"
                        Me.LevelCrParameters.ReadFromStream(token, stream)
                    Case "LevelCrData"
                        Me.LevelCrData.ReadFromStream(token, stream)
                    Case "LevelCrTiming"
                        Me.LevelCrTiming.ReadFromStream(token, stream)
                    Case "TrItemId"
                        ' A new object per occurrence keeps list entries from sharing state.
                        Dim newItem As New MstsTrItemId
                        newItem.ReadFromStream(token, stream)
                        Me.TrItemId.Add(newItem)
                    Case "FileName"
                        Me.FileName.ReadFromStream(token, stream)
                    Case "StaticFlags"
                        Me.StaticFlags.ReadFromStream(token, stream)
                    Case "Position"
                        Me.Position.ReadFromStream(token, stream)
                    Case "QDirection"
                        Me.QDirection.ReadFromStream(token, stream)
                    Case "MaxVisDistance"
                        Me.MaxVisDistance.ReadFromStream(token, stream)
                    Case "VDbId"
                        Me.VDbId.ReadFromStream(token, stream)
                    Case "StaticDetailLevel"
                        Me.StaticDetailLevel.ReadFromStream(token, stream)
                    Case "CrashProbability"
                        Me.CrashProbability.ReadFromStream(token, stream)
                    ' Returns straight after ParserUnexpectedChild. SkipWhiteSpace and the loop's
                    ' end test are not run again for this item, and no later child is dispatched
                    ' by this method.
                    Case Else
                        ParserUnexpectedChild(token, stream)
                        Return
                End Select
                ' Advances past whitespace after each child, before the loop tests for the end of
                ' the item again.
                stream.SkipWhiteSpace()
            Loop
        End Sub

        ''' <summary>
        ''' Output order is UiD, the three level-crossing blocks, all TrItemId entries, then
        ''' FileName through CrashProbability. The reader accepts children in any order, so a
        ''' read-then-write round trip normalises their order to this one.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            UiD.WriteToStream(stream, indent)

            If Not LevelCrParameters.IsNull Then LevelCrParameters.WriteToStream(stream, indent)
            If Not LevelCrData.IsNull Then LevelCrData.WriteToStream(stream, indent)
            If Not LevelCrTiming.IsNull Then LevelCrTiming.WriteToStream(stream, indent)
            ' List entries are written without an IsNull test. An empty list writes nothing, and
            ' duplicates are written as often as they were read.
            For Each trItemIdItem In TrItemId
                trItemIdItem.WriteToStream(stream, indent)
            Next
            If Not FileName.IsNull Then FileName.WriteToStream(stream, indent)
            If Not StaticFlags.IsNull Then StaticFlags.WriteToStream(stream, indent)
            If Not Position.IsNull Then Position.WriteToStream(stream, indent)
            If Not QDirection.IsNull Then QDirection.WriteToStream(stream, indent)
            If Not MaxVisDistance.IsNull Then MaxVisDistance.WriteToStream(stream, indent)
            If Not VDbId.IsNull Then VDbId.WriteToStream(stream, indent)
            If Not StaticDetailLevel.IsNull Then StaticDetailLevel.WriteToStream(stream, indent)
            If Not CrashProbability.IsNull Then CrashProbability.WriteToStream(stream, indent)
        End Sub
    End Class

    ''' <summary>
    ''' Pickup item: the same read/dispatch pattern, carrying speed range, pickup type, animation
    ''' data and capacity, and a list of TrItemId entries.
    ''' </summary>
    Public Class MstsPickup
        Inherits WorldItem

        ''' <summary>
        ''' Passes "Pickup" as the token name and pre-creates every child so later calls need no
        ''' Nothing checks. The list starts empty.
        ''' </summary>
        Public Sub New()
            MyBase.New("Pickup")
            UiD = New MstsUiD
            SpeedRange = New MstsSpeedRange
            PickupType = New MstsPickupType
            PickupAnimData = New MstsPickupAnimData
            PickupCapacity = New MstsPickupCapacity
            TrItemId = New List(Of MstsTrItemId)()
            CollideFlags = New MstsCollideFlags
            FileName = New MstsFileName
            StaticFlags = New MstsStaticFlags
            Position = New MstsPosition
            QDirection = New MstsQDirection
            MaxVisDistance = New MstsMaxVisDistance
            VDbId = New MstsVDbId
            StaticDetailLevel = New MstsStaticDetailLevel
        End Sub

        Public SpeedRange As MstsSpeedRange
        Public PickupType As MstsPickupType
        Public PickupAnimData As MstsPickupAnimData
        Public PickupCapacity As MstsPickupCapacity
        Public TrItemId As List(Of MstsTrItemId)
        Public CollideFlags As MstsCollideFlags
        Public FileName As MstsFileName
        Public StaticFlags As MstsStaticFlags
        Public Position As MstsPosition
        Public QDirection As MstsQDirection
        Public MaxVisDistance As MstsMaxVisDistance
        Public VDbId As MstsVDbId
        Public StaticDetailLevel As MstsStaticDetailLevel

        ''' <summary>
        ''' Always True, as for the level crossing.
        ''' </summary>
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Same loop as the level crossing, with the pickup's own child names. Repeated TrItemId
        ''' elements accumulate in the list, and any other repeated element overwrites its single
        ''' object. An unrecognised name stops the read after ParserUnexpectedChild.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            Dim token As MstsToken
            Do Until stream.IsAtEnd(Me.Token)
                token = stream.PeekStart()
                Select Case token.Name
                    Case "UiD"
                        Me.UiD.ReadFromStream(token, stream)
                    Case "SpeedRange"
                        Me.SpeedRange.ReadFromStream(token, stream)
                    Case "PickupType"
                        Me.PickupType.ReadFromStream(token, stream)
                    Case "PickupAnimData"
                        Me.PickupAnimData.ReadFromStream(token, stream)
                    Case "PickupCapacity"
                        Me.PickupCapacity.ReadFromStream(token, stream)
                    Case "TrItemId"
                        ' A fresh MstsTrItemId per element so entries stay independent.
                        Dim newItem As New MstsTrItemId
                        newItem.ReadFromStream(token, stream)
                        Me.TrItemId.Add(newItem)
                    Case "CollideFlags"
                        Me.CollideFlags.ReadFromStream(token, stream)
                    Case "FileName"
                        Me.FileName.ReadFromStream(token, stream)
                    Case "StaticFlags"
                        Me.StaticFlags.ReadFromStream(token, stream)
                    Case "Position"
                        Me.Position.ReadFromStream(token, stream)
                    Case "QDirection"
                        Me.QDirection.ReadFromStream(token, stream)
                    Case "MaxVisDistance"
                        Me.MaxVisDistance.ReadFromStream(token, stream)
                    Case "VDbId"
                        Me.VDbId.ReadFromStream(token, stream)
                    Case "StaticDetailLevel"
                        Me.StaticDetailLevel.ReadFromStream(token, stream)
                    ' Leaves this method at the first unknown child, so the pickup's remaining
                    ' children are not dispatched here.
                    Case Else
                        ParserUnexpectedChild(token, stream)
                        Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub

        ''' <summary>
        ''' Fixed output order, matching the constructor's order: UiD, pickup-specific blocks,
        ''' TrItemId entries, then CollideFlags and the shape/placement children. Changing the
        ''' sequence changes the file layout.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            UiD.WriteToStream(stream, indent)

            If Not SpeedRange.IsNull Then SpeedRange.WriteToStream(stream, indent)
            If Not PickupType.IsNull Then PickupType.WriteToStream(stream, indent)
            If Not PickupAnimData.IsNull Then PickupAnimData.WriteToStream(stream, indent)
            If Not PickupCapacity.IsNull Then PickupCapacity.WriteToStream(stream, indent)
            ' Every list entry is written in list order with no IsNull check.
            For Each trItemIdItem In TrItemId
                trItemIdItem.WriteToStream(stream, indent)
            Next
            If Not CollideFlags.IsNull Then CollideFlags.WriteToStream(stream, indent)
            If Not FileName.IsNull Then FileName.WriteToStream(stream, indent)
            If Not StaticFlags.IsNull Then StaticFlags.WriteToStream(stream, indent)
            If Not Position.IsNull Then Position.WriteToStream(stream, indent)
            If Not QDirection.IsNull Then QDirection.WriteToStream(stream, indent)
            If Not MaxVisDistance.IsNull Then MaxVisDistance.WriteToStream(stream, indent)
            If Not VDbId.IsNull Then VDbId.WriteToStream(stream, indent)
            If Not StaticDetailLevel.IsNull Then StaticDetailLevel.WriteToStream(stream, indent)
        End Sub
    End Class

    Partial Public Class MstsStatic
        Inherits WorldItem

        ''' <summary>
        ''' Passes "Static" as the token name and pre-creates all children. Direction, QDirection
        ''' and Matrix3x3 are separate objects, and each is filled only if its own element appears
        ''' in the input.
        ''' </summary>
        Public Sub New()
            MyBase.New("Static")
            UiD = New MstsUiD
            FileName = New MstsFileName
            StaticFlags = New MstsStaticFlags
            Position = New MstsPosition
            QDirection = New MstsQDirection
            Direction = New MstsDirection
            MaxVisDistance = New MstsMaxVisDistance
            VDbId = New MstsVDbId
            NoDirLight = New MstsNoDirLight
            StaticDetailLevel = New MstsStaticDetailLevel
            CollideFunction = New MstsCollideFunction
            Matrix3x3 = New MstsMatrix3x3
        End Sub

        Public FileName As MstsFileName
        Public StaticFlags As MstsStaticFlags
        Public Position As MstsPosition
        Public QDirection As MstsQDirection
        Public Direction As MstsDirection
        Public MaxVisDistance As MstsMaxVisDistance
        Public VDbId As MstsVDbId
        Public NoDirLight As MstsNoDirLight
        Public StaticDetailLevel As MstsStaticDetailLevel
        Public CollideFunction As MstsCollideFunction
        Public Matrix3x3 As MstsMatrix3x3

        ''' <summary>
        ''' Always True, so a static item counts as having content regardless of its children.
        ''' </summary>
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Same peek-and-dispatch loop as the other items, restricted to the static item's
        ''' children. A repeated element is read again into the same object. The first unrecognised
        ''' name ends the read after ParserUnexpectedChild, skipping the whitespace step and the end
        ''' test for this item.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            Dim token As MstsToken
            Do Until stream.IsAtEnd(Me.Token)
                token = stream.PeekStart()
                Select Case token.Name
                    Case "UiD"
                        Me.UiD.ReadFromStream(token, stream)
                    Case "FileName"
                        Me.FileName.ReadFromStream(token, stream)
                    Case "StaticFlags"
                        Me.StaticFlags.ReadFromStream(token, stream)
                    Case "Position"
                        Me.Position.ReadFromStream(token, stream)
                    Case "QDirection"
                        Me.QDirection.ReadFromStream(token, stream)
                    Case "Direction"
                        Me.Direction.ReadFromStream(token, stream)
                    Case "MaxVisDistance"
                        Me.MaxVisDistance.ReadFromStream(token, stream)
                    Case "VDbId"
                        Me.VDbId.ReadFromStream(token, stream)
                    Case "NoDirLight"
                        Me.NoDirLight.ReadFromStream(token, stream)
                    Case "StaticDetailLevel"
                        Me.StaticDetailLevel.ReadFromStream(token, stream)
                    Case "CollideFunction"
                        Me.CollideFunction.ReadFromStream(token, stream)
                    Case "Matrix3x3"
                        Me.Matrix3x3.ReadFromStream(token, stream)
                    Case Else
                        ParserUnexpectedChild(token, stream)
                        Return
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub
    End Class
End Class
