' Models four kinds of world-file item (platform, signal, collision object and track object) as
' nested WorldItem subclasses. Each class holds one typed field per child element it accepts.
' Reading loops over the child tokens up to the item's own closing token and sends each one, by
' its name, to the matching field's ReadFromStream. An unrecognised name is handed to
' ParserUnexpectedChild and ends the loop. Writing emits UiD first, then each other field only
' when it does not report IsNull, in a fixed order.
Option Explicit On

Imports TsfDynLib

Partial Public Class MstsWorldFile
    Inherits MstsParameter

    Partial Public Class MstsPlatform
        Inherits WorldItem

        ''' <summary>
        ''' Each single-valued child of a platform is read into its field in place, so these must
        ''' refer to instances before readcontentfromstream meets the matching tag.
        ''' </summary>
        Public PlatformName As MstsPlatformName
        Public PlatformData As MstsPlatformData
        ''' <summary>
        ''' Unlike the other fields, TrItemId may occur several times. Each occurrence becomes its
        ''' own list entry, kept in input order.
        ''' </summary>
        Public TrItemId As List(Of MstsTrItemId)
        Public StaticFlags As MstsStaticFlags
        Public Position As MstsPosition
        Public QDirection As MstsQDirection
        Public MaxVisDistance As MstsMaxVisDistance
        Public VDbId As MstsVDbId
        Public StaticDetailLevel As MstsStaticDetailLevel

        ''' <summary>
        ''' Consumes children until the stream reports the end of this item's token. Each child is
        ''' recognised by the name of its start token.
        ''' </summary>
        Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)

            Do While Not stream.IsAtEnd(Me.Token)
                ' The child's start token is obtained first so its name can pick the target field.
                ' The same token is then passed into that field's ReadFromStream.
                Dim bt As MstsToken = stream.PeekStart
                Select Case bt.Name
                    Case "UiD" : UiD.ReadFromStream(bt, stream)
                    Case "PlatformName" : PlatformName.ReadFromStream(bt, stream)
                    Case "PlatformData" : PlatformData.ReadFromStream(bt, stream)
                    ' A new MstsTrItemId is built for every TrItemId tag. For example, two tags in
                    ' a row leave a two-entry list, while a repeated single-valued tag is read
                    ' again into the same field object.
                    Case "TrItemId" : Dim newItem As New MstsTrItemId : newItem.ReadFromStream(bt, stream) : TrItemId.Add(newItem)

                    Case "StaticFlags" : StaticFlags.ReadFromStream(bt, stream)
                    Case "Position" : Position.ReadFromStream(bt, stream)
                    Case "QDirection" : QDirection.ReadFromStream(bt, stream)

                    Case "MaxVisDistance" : MaxVisDistance.ReadFromStream(bt, stream)
                    Case "VDbId" : VDbId.ReadFromStream(bt, stream)
                    Case "StaticDetailLevel" : StaticDetailLevel.ReadFromStream(bt, stream)

                    ' An unknown child is reported through ParserUnexpectedChild and parsing of
                    ' this item stops there. Later children are not dispatched by this loop.
                    Case Else
                        Me.ParserUnexpectedChild(bt, stream)
                        Exit Sub
                End Select
                ' Skipping whitespace after every child lets the next IsAtEnd check and PeekStart
                ' start at the next significant character.
                stream.SkipWhiteSpace()
            Loop

        End Sub

        ''' <summary>
        ''' Output order is fixed by this method, not by the order in the input. Only fields whose
        ''' IsNull is false are emitted.
        ''' </summary>
        Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, indent As Byte)
            ' UiD is written with no IsNull check, so it must refer to an instance whenever this
            ' runs.
            UiD.WriteToStream(stream, indent)
            If Not PlatformName.IsNull Then PlatformName.WriteToStream(stream, indent)
            If Not PlatformData.IsNull Then PlatformData.WriteToStream(stream, indent)
            ' The loop variable reuses the name PlatformName, but inside the loop it is each
            ' MstsTrItemId entry. Entries are written in list order with no IsNull filter.
            For Each PlatformName As MstsTrItemId In TrItemId : PlatformName.WriteToStream(stream, indent) : Next
            If Not StaticFlags.IsNull Then StaticFlags.WriteToStream(stream, indent)
            If Not Position.IsNull Then Position.WriteToStream(stream, indent)
            If Not QDirection.IsNull Then QDirection.WriteToStream(stream, indent)
            If Not MaxVisDistance.IsNull Then MaxVisDistance.WriteToStream(stream, indent)
            If Not VDbId.IsNull Then VDbId.WriteToStream(stream, indent)
            If Not StaticDetailLevel.IsNull Then StaticDetailLevel.WriteToStream(stream, indent)

        End Sub

    End Class

    '    Signal
    '    UiD ( 743 )
    '    FileName ( 42 SBF_108_Sp120_16m.w )
    '    Position ( 64 -1042.864 5.349 1280.235 )
    '    QDirection ( 71 0 0.483453 0 0.875346 )
    '    MaxVisDistance ( 2000 )
    '    VDbId ( 1 )
    '    StaticDetailLevel ( 1 )
    '    StaticFlags ( 68 )
    '    SignalSubObj ( 1 )
    '    SignalUnits ( 1 )
    '  )

    Public Class MstsSignal
        Inherits WorldItem

        ''' <summary>
        ''' Every field is created eagerly, so reading fills existing objects and writing can call
        ''' IsNull on each without a Nothing check.
        ''' </summary>
        Public FileName As New MstsFileName
        Public Position As New MstsPosition
        Public QDirection As New MstsQDirection
        Public MaxVisDistance As New MstsMaxVisDistance
        Public VDbId As New MstsVDbId
        Public StaticDetailLevel As New MstsStaticDetailLevel
        Public StaticFlags As New MstsStaticFlags
        Public SignalSubObj As New MstsSignalSubObj
        Public SignalUnits As New MstsSignalUnits

        ''' <summary>
        ''' The string given to the base constructor is the element name this item is identified by.
        ''' </summary>
        Public Sub New()
            MyBase.New("Signal")
            ' UiD is created here because both readcontentfromstream and WriteContentToStream call
            ' into it unconditionally.
            UiD = New MstsUiD
        End Sub

        ''' <summary>
        ''' Returns True whatever the field values are, including when every optional field reports
        ''' IsNull.
        ''' </summary>
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Uses the same dispatch pattern as the platform reader. Each of the ten recognised names
        ''' maps to exactly one field.
        ''' </summary>
        Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            Do While Not stream.IsAtEnd(Me.Token)
                Dim bt As MstsToken = stream.PeekStart
                Select Case bt.Name
                    Case "UiD" : UiD.ReadFromStream(bt, stream)
                    Case "FileName" : FileName.ReadFromStream(bt, stream)
                    Case "Position" : Position.ReadFromStream(bt, stream)
                    Case "QDirection" : QDirection.ReadFromStream(bt, stream)
                    Case "MaxVisDistance" : MaxVisDistance.ReadFromStream(bt, stream)
                    Case "VDbId" : VDbId.ReadFromStream(bt, stream)
                    Case "StaticDetailLevel" : StaticDetailLevel.ReadFromStream(bt, stream)
                    Case "StaticFlags" : StaticFlags.ReadFromStream(bt, stream) '(68 )
                    Case "SignalSubObj" : SignalSubObj.ReadFromStream(bt, stream) ' (1)
                    Case "SignalUnits" : SignalUnits.ReadFromStream(bt, stream) '    SignalUnits ( 1 )
                    ' Stops at the first unrecognised child, leaving the rest of this signal's
                    ' children undispatched here.
                    Case Else
                        Me.ParserUnexpectedChild(bt, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            Loop

        End Sub

        ''' <summary>
        ''' The write order here matches the order in the sample above. For example, a signal whose
        ''' only non-null fields are FileName and Position writes UiD, FileName, Position.
        ''' </summary>
        Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, indent As Byte)
            UiD.WriteToStream(stream, indent)
            If Not FileName.IsNull Then FileName.WriteToStream(stream, indent)
            If Not Position.IsNull Then Position.WriteToStream(stream, indent)
            If Not QDirection.IsNull Then QDirection.WriteToStream(stream, indent)
            If Not MaxVisDistance.IsNull Then MaxVisDistance.WriteToStream(stream, indent)
            If Not VDbId.IsNull Then VDbId.WriteToStream(stream, indent)
            If Not StaticDetailLevel.IsNull Then StaticDetailLevel.WriteToStream(stream, indent)
            If Not StaticFlags.IsNull Then StaticFlags.WriteToStream(stream, indent) '(68 )
            If Not SignalSubObj.IsNull Then SignalSubObj.WriteToStream(stream, indent) ' (1)
            If Not SignalUnits.IsNull Then SignalUnits.WriteToStream(stream, indent) '    SignalUnits ( 1 )

        End Sub

    End Class

    '  CollideObject (
    '    UiD ( 2115 )
    '    CollideFlags ( 107 17 ( 1 0 1 0 0 0 0 ) )
    '    CollideFunction ( 648 )
    '    FileName ( 45 CSX_Traffic_Light_tall.w )
    '    StaticFlags ( 543 16 ( 1 1 1 0 0 0 0 0 0 0 1 ) )
    '    Position ( 59 -1047.328 5.4 1252.04 )
    '    QDirection ( 70 0 0 0 1 )
    '    MaxVisDistance ( 2000 )
    '    VDbId ( 1 )
    '    StaticDetailLevel ( 1 )
    '    NoDirLight ( 1 )
    '  )

    Public Class MstsCollideObject
        Inherits WorldItem

        ''' <summary>
        ''' One field per child tag shown in the sample above. All are created eagerly so every one
        ''' can be read into or null-checked.
        ''' </summary>
        Public CollideFlags As New MstsCollideFlags
        Public CollideFunction As New MstsCollideFunction
        Public FileName As New MstsFileName
        Public StaticFlags As New MstsStaticFlags
        Public Position As New MstsPosition
        Public QDirection As New MstsQDirection
        Public MaxVisDistance As New MstsMaxVisDistance
        Public VDbId As New MstsVDbId
        Public StaticDetailLevel As New MstsStaticDetailLevel
        Public NoDirLight As New MstsNoDirLight

        ''' <summary>
        ''' Passes "CollideObject" as the element name and creates the UiD that both the reader and
        ''' the writer dereference.
        ''' </summary>
        Public Sub New()
            MyBase.New("CollideObject")
            UiD = New MstsUiD
        End Sub

        ''' <summary>
        ''' Content is reported unconditionally, as for signals.
        ''' </summary>
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Eleven names are accepted: UiD plus the ten fields declared above. Any other name ends
        ''' parsing through ParserUnexpectedChild.
        ''' </summary>
        Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            Do While Not stream.IsAtEnd(Me.Token)
                Dim bt As MstsToken = stream.PeekStart
                Select Case bt.Name
                    Case "UiD" : UiD.ReadFromStream(bt, stream)
                    Case "CollideFlags" : CollideFlags.ReadFromStream(bt, stream)
                    Case "CollideFunction" : CollideFunction.ReadFromStream(bt, stream)
                    Case "FileName" : FileName.ReadFromStream(bt, stream)
                    Case "StaticFlags" : StaticFlags.ReadFromStream(bt, stream)
                    Case "Position" : Position.ReadFromStream(bt, stream)
                    Case "QDirection" : QDirection.ReadFromStream(bt, stream)
                    Case "MaxVisDistance" : MaxVisDistance.ReadFromStream(bt, stream)
                    Case "VDbId" : VDbId.ReadFromStream(bt, stream)
                    Case "StaticDetailLevel" : StaticDetailLevel.ReadFromStream(bt, stream)
                    Case "NoDirLight" : NoDirLight.ReadFromStream(bt, stream)
                    Case Else
                        Me.ParserUnexpectedChild(bt, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            Loop

        End Sub

        ''' <summary>
        ''' Emits UiD, then CollideFlags through NoDirLight in the sample's order. Each field is
        ''' skipped when IsNull is true.
        ''' </summary>
        Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, indent As Byte)
            UiD.WriteToStream(stream, indent)
            If Not CollideFlags.IsNull Then CollideFlags.WriteToStream(stream, indent)
            If Not CollideFunction.IsNull Then CollideFunction.WriteToStream(stream, indent)
            If Not FileName.IsNull Then FileName.WriteToStream(stream, indent)
            If Not StaticFlags.IsNull Then StaticFlags.WriteToStream(stream, indent)
            If Not Position.IsNull Then Position.WriteToStream(stream, indent)
            If Not QDirection.IsNull Then QDirection.WriteToStream(stream, indent)
            If Not MaxVisDistance.IsNull Then MaxVisDistance.WriteToStream(stream, indent)
            If Not VDbId.IsNull Then VDbId.WriteToStream(stream, indent)
            If Not StaticDetailLevel.IsNull Then StaticDetailLevel.WriteToStream(stream, indent)
            If Not NoDirLight.IsNull Then NoDirLight.WriteToStream(stream, indent)

        End Sub

    End Class

    Partial Public Class MstsTrackObj
        Inherits WorldItem

        '   TrackObject ( 5738 
        '    UiD ( 5119 )
        '    SectionIdx ( 688 730804 685995538 681058394 )
        '    Elevation ( 676 )
        '    JNodePosn ( 19 85.463 2.337 85.217 )
        '    StaticFlags ( 17 )
        '    Quality ( 654 )
        '    FileName ( 45 SBB_Crossing.w )
        '    Position ( 65 -1051.086 4.913 1636.771 )
        '    Direction ( 55 0.000002 3.679813 0.000002 )
        '    QDirection ( 71 0 -0.964584 0 -0.263681 )
        '    MaxVisDistance ( 540 2000 )
        '    VDbId ( 4 0 )
        '    StaticDetailLevel ( 6 0 )
        '  )

        Public SectionIdx As New MstsSectionIdx
        ''' <summary>
        ''' Together with SectionIdx on the line above, these fields are created eagerly and read in
        ''' place by name.
        ''' </summary>
        Public Elevation As New MstsElevation
        Public JNodePosn As New MstsJNodePosn
        Public StaticFlags As New MstsStaticFlags
        Public Quality As New MstsQuality
        Public FileName As New MstsFileName
        Public Position As New MstsPosition
        Public Direction As New MstsDirection
        Public QDirection As New MstsQDirection
        ''' <summary>
        ''' Matrix3x3, CollideFlags and CollideFunction are accepted by the reader although the
        ''' sample above does not contain them.
        ''' </summary>
        Public Matrix3x3 As New MstsMatrix3x3
        Public MaxVisDistance As New MstsMaxVisDistance
        Public VDbId As New MstsVDbId
        Public StaticDetailLevel As New MstsStaticDetailLevel
        Public CollideFlags As New MstsCollideFlags
        Public CollideFunction As New MstsCollideFunction

        ''' <summary>
        ''' The base receives "TrackObj" as the element name. That string is what this item passes
        ''' as its identity, independent of the heading text in the sample comment.
        ''' </summary>
        Public Sub New()
            MyBase.New("TrackObj")
            UiD = New MstsUiD
        End Sub

        ''' <summary>
        ''' Always reports content, matching the other item classes here.
        ''' </summary>
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Accepts sixteen child names, from UiD through CollideFunction. A repeated name is read
        ''' again into the same field.
        ''' </summary>
        Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)

            Do While Not stream.IsAtEnd(Me.Token)
                Dim bt As MstsToken = stream.PeekStart
                Select Case bt.Name
                    Case "UiD" : UiD.ReadFromStream(bt, stream)
                    Case "SectionIdx" : SectionIdx.ReadFromStream(bt, stream)
                    Case "Elevation" : Elevation.ReadFromStream(bt, stream)
                    Case "JNodePosn" : JNodePosn.ReadFromStream(bt, stream)
                    Case "StaticFlags" : StaticFlags.ReadFromStream(bt, stream)
                    Case "Quality" : Quality.ReadFromStream(bt, stream)
                    Case "FileName" : FileName.ReadFromStream(bt, stream)
                    Case "Position" : Position.ReadFromStream(bt, stream) '(65 -1051.086 4.913 1636.771 )
                    Case "Direction" : Direction.ReadFromStream(bt, stream) '55 0.000002 3.679813 0.000002 )
                    Case "QDirection" : QDirection.ReadFromStream(bt, stream) '    QDirection ( 71 0 -0.964584 0 -0.263681 )
                    ' Matrix3x3 sits between QDirection and MaxVisDistance in the case list. The
                    ' position of a case has no effect on parsing, since dispatch is by name only.
                    Case "Matrix3x3" : Matrix3x3.ReadFromStream(bt, stream)

                    Case "MaxVisDistance" : MaxVisDistance.ReadFromStream(bt, stream)
                    Case "VDbId" : VDbId.ReadFromStream(bt, stream)
                    Case "StaticDetailLevel" : StaticDetailLevel.ReadFromStream(bt, stream)
                    Case "CollideFlags" : CollideFlags.ReadFromStream(bt, stream)
                    Case "CollideFunction" : CollideFunction.ReadFromStream(bt, stream)

                    ' As in the other readers, the first unknown child ends this loop after
                    ' ParserUnexpectedChild has dealt with it.
                    Case Else
                        Me.ParserUnexpectedChild(bt, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub

    End Class


End Class
