Imports System.IO

''' <summary>
''' Shows every loaded profile package as a tree and lets the user hide, import, lock, unlock,
''' update, reload and save packages. All of it works through the shared dtxProf, userData, settings
''' and lightMats objects rather than state of its own. listPackages rebuilds the whole tree from
''' dtxProf.packages, and each handler that changes a package flags it modified, enables fileSave
''' and calls listPackages again. Every tree node carries a dot-separated Tag that
''' packageTree_AfterSelect splits to set currentPackNum, currentProfNum and currentMode, and a
''' right click then opens the menu matching currentMode. The package and profile menu handlers
''' therefore act on whichever node was selected last, so a node must be selected before those menus
''' are used.
''' </summary>
Public Class profMan

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Index into dtxProf.packages of the package whose node was selected last. It is -1 until
    ''' packageTree_AfterSelect runs, and every package and profile menu handler reads it.
    ''' </summary>
    Private currentPackNum As Integer = -1
    ''' <summary>
    ''' Index of the selected profile within its package. It is set only when the selected tag's
    ''' second segment is "profile", and profileMenuHide_Click uses it.
    ''' </summary>
    Private currentProfNum As Integer = -1
    ''' <summary>
    ''' Context-menu selector: "P" for package details, "p" for profile details, "s" for materials
    ''' and Chr(0) for anything else. packageTree_MouseDown opens a menu only for "P" and "p".
    ''' </summary>
    Private currentMode As Char = Chr(0)

    ''' <summary>
    ''' The tree is filled once on load; after that only the handlers that call listPackages rebuild
    ''' it.
    ''' </summary>
    Private Sub profMan_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Load the treeview
        listPackages()
    End Sub

    ''' <summary>
    ''' Rebuilds the full tree from dtxProf.packages in package index order, so root node n always
    ''' stands for package n, which packageMenuHide_Click relies on when it reselects. Each level is
    ''' built with Nodes.Add followed by property writes on LastNode, so a node must be added before
    ''' its icon, colour and tag are set, and it receives children only while it is still the last
    ''' child. Icon indices are a base value plus 1 for hidden or dropped and plus 2 for inherited;
    ''' a hidden, inheriting profile gets 4+1+2=7.
    ''' </summary>
    Public Sub listPackages()
        Dim strDetailNodeName As String
        Dim i As Integer
        Dim pNode As TreeNode
        Dim tNode As TreeNode
        Dim pkey As String = ""
        Dim isPackOwner As Boolean = False
        Dim dtxPackage As dtxProfileClass.dtxPrfPackage

        ' Clearing first means a rebuild never duplicates nodes. The tree stays disabled while it
        ' fills, so nothing can be selected until the end of the method.
        packageTree.Nodes.Clear()

        packageTree.Enabled = False

        'load all packages
        For i = 0 To dtxProf.packages.count - 1

            ' create a new node
            pNode = New TreeNode

            ' get the package
            dtxPackage = dtxProf.packages.package(i)

            ' set package details
            pNode.Text = dtxPackage.name
            ' Package-level tag: a package with id "rail" gives "rail.details", which
            ' packageTree_AfterSelect splits into "rail" and "details" and turns into mode "P".
            ' Ids must not contain a dot, or the split shifts every segment.
            pkey = dtxPackage.id & ".details"

            ' if I own this package
            isPackOwner = False
            ' Ownership means the registration key matches the package owner key, compared with
            ' compareBytes. In this method it affects only the Materials icon.
            If compareBytes(userData.regKey, dtxPackage.owner_key) Then
                isPackOwner = True
            End If

            ' set node tag
            pNode.Tag = pkey

            ' add package sub-items
            Dim pType As Byte = 0
            ' sType is the icon index for leaf rows: 29 for normal rows and 34 for greyed ones. It
            ' is chosen again at each level that can be hidden.
            Dim sType As Byte = 29
            ' if the package is hidden
            If (dtxPackage.hidden Or Not dtxPackage.unlocked) Then
                pType += 1
                pNode.ForeColor = Color.Gray
                sType = 34
            End If
            pNode.ImageIndex = pType
            pNode.SelectedImageIndex = pType

            ' package details
            pNode.Nodes.Add("Details")
            pNode.LastNode.ImageIndex = pType
            pNode.LastNode.SelectedImageIndex = pType
            pNode.LastNode.ForeColor = pNode.ForeColor
            pNode.LastNode.Tag = pkey

            ' package id
            pNode.LastNode.Nodes.Add("ID ( " & dtxPackage.id.ToString & " )")
            pNode.LastNode.LastNode.ImageIndex = sType
            pNode.LastNode.LastNode.SelectedImageIndex = sType
            pNode.LastNode.LastNode.ForeColor = pNode.ForeColor
            pNode.LastNode.LastNode.Tag = pkey & ".id"

            ' package type
            pNode.LastNode.Nodes.Add("Type ( " & dtxPackage.type.ToString & " )")
            pNode.LastNode.LastNode.ImageIndex = sType
            pNode.LastNode.LastNode.SelectedImageIndex = sType
            pNode.LastNode.LastNode.ForeColor = pNode.ForeColor
            pNode.LastNode.LastNode.Tag = pkey & ".type"

            ' package format
            strDetailNodeName = "Text"
            ' Format depends only on the compiled flag: False shows "Text", True shows "Compiled".
            If (dtxPackage.compiled) Then
                strDetailNodeName = "Compiled"
            End If
            pNode.LastNode.Nodes.Add("Format ( " & strDetailNodeName & " )")
            pNode.LastNode.LastNode.ImageIndex = sType
            pNode.LastNode.LastNode.SelectedImageIndex = sType
            pNode.LastNode.LastNode.ForeColor = pNode.ForeColor
            pNode.LastNode.LastNode.Tag = pkey & ".format"

            ' owner
            pNode.LastNode.Nodes.Add("Author ( """ & dtxPackage.owner_name & """ """ & dtxPackage.owner_email & """ )")
            pNode.LastNode.LastNode.ImageIndex = sType
            pNode.LastNode.LastNode.SelectedImageIndex = sType
            pNode.LastNode.LastNode.ForeColor = pNode.ForeColor
            pNode.LastNode.LastNode.Tag = pkey & ".author"

            ' support url
            pNode.LastNode.Nodes.Add("Support Url ( """ & dtxPackage.support_url & """ )")
            pNode.LastNode.LastNode.ImageIndex = sType
            pNode.LastNode.LastNode.SelectedImageIndex = sType
            pNode.LastNode.LastNode.ForeColor = pNode.ForeColor
            pNode.LastNode.LastNode.Tag = pkey & ".supporturl"

            ' package gauge
            pNode.LastNode.Nodes.Add("Gauge ( " & dtxPackage.gauge & "m )")
            pNode.LastNode.LastNode.ImageIndex = sType
            pNode.LastNode.LastNode.SelectedImageIndex = sType
            pNode.LastNode.LastNode.ForeColor = pNode.ForeColor
            pNode.LastNode.LastNode.Tag = pkey & ".gauge"

            Dim profIdx As Integer
            Dim dtxProfile As dtxProfileClass.dtxPrfProfile
            Dim profId As String

            Dim profColor As Color

            ' for each profile:
            For profIdx = 0 To dtxPackage.profiles.count - 1
                ' Reads the same package as dtxPackage again through the collection, so both refer
                ' to index i.
                dtxProfile = dtxProf.packages.package(i).profiles.profile(profIdx)
                profId = dtxProfile.id
                profColor = Color.Black

                pNode.Nodes.Add(dtxProfile.name & " [ " & dtxProfile.id & " ]")
                ' pkey is reused for the profile, so package "rail" and profile "std" give
                ' "rail.profile.std". With ".details.*" appended, the tag splits into
                ' levels(1)="profile", levels(2)="std" and levels(3)="details", which sets mode
                ' "p" and currentProfNum.
                pkey = dtxPackage.id & ".profile." & profId
                pNode.LastNode.Tag = pkey & ".details.*"

                ' set the node icon, add the "Details" node:
                Dim profType As Byte = 4
                sType = 29
                If (dtxPackage.hidden Or dtxProfile.hidden) Then
                    profType += 1
                    sType = 34
                    profColor = Color.Gray
                    pNode.LastNode.Collapse()
                End If

                ' This Details node takes the package's pType and the package node colour, so it
                ' follows the package's state, while its leaves use the profile-level sType.
                pNode.LastNode.Nodes.Add("Details")
                pNode.LastNode.LastNode.ImageIndex = pType
                pNode.LastNode.LastNode.SelectedImageIndex = pType
                pNode.LastNode.LastNode.ForeColor = pNode.ForeColor
                pNode.LastNode.LastNode.Tag = pkey & ".details.*"

                ' add the "ID" node
                pNode.LastNode.LastNode.Nodes.Add("ID ( " & dtxProfile.id.ToString & " )")
                pNode.LastNode.LastNode.LastNode.ImageIndex = sType
                pNode.LastNode.LastNode.LastNode.SelectedImageIndex = sType
                pNode.LastNode.LastNode.LastNode.ForeColor = pNode.ForeColor
                pNode.LastNode.LastNode.LastNode.Tag = pkey & ".details.id"

                ' add the "Inherits" node
                If Not dtxProfile.inherit.value = "" Then
                    pNode.LastNode.LastNode.Nodes.Add("Inherits ( " & dtxProfile.inherit.value & " )")
                    pNode.LastNode.LastNode.LastNode.ImageIndex = sType
                    pNode.LastNode.LastNode.LastNode.SelectedImageIndex = sType
                    pNode.LastNode.LastNode.LastNode.Tag = pkey & ".details.inherit"
                    pNode.LastNode.LastNode.LastNode.ForeColor = pNode.ForeColor
                    profType += 2
                End If

                ' set the profile icon
                pNode.LastNode.ImageIndex = profType
                pNode.LastNode.SelectedImageIndex = profType
                pNode.LastNode.ForeColor = profColor

                ' add the "Materials" node
                pNode.LastNode.Nodes.Add("Materials")
                pNode.LastNode.LastNode.ForeColor = profColor
                pNode.LastNode.LastNode.Tag = pkey & ".materials"
                Dim mType As Byte = 0

                ' mType uses the same offset scheme from base 0: +2 when inherited, +1 when hidden
                ' or protected-and-owned. An owner's protected, inheriting materials list gets 3.
                If Not dtxProfile.materials.inherit.value = "" Then
                    mType += 2
                    pNode.LastNode.LastNode.Nodes.Add("Inherits ( " & dtxProfile.materials.inherit.value & " )")
                    pNode.LastNode.LastNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".materials.*"
                    pNode.LastNode.LastNode.LastNode.ForeColor = profColor
                    pNode.LastNode.LastNode.LastNode.ImageIndex = sType
                    pNode.LastNode.LastNode.LastNode.SelectedImageIndex = sType
                End If

                If dtxProfile.hidden Or dtxPackage.hidden Or (dtxProfile.materials.protect.value And isPackOwner) Then
                    mType += 1
                End If
                pNode.LastNode.LastNode.ImageIndex = mType
                pNode.LastNode.LastNode.SelectedImageIndex = mType

                ' A protected list shows only a "Protected" leaf. Its individual materials are
                ' listed only when protection is off, for owners and non-owners alike.
                If dtxProfile.materials.protect.value Then
                    pNode.LastNode.LastNode.Nodes.Add("Protected")
                    pNode.LastNode.LastNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".materials.*"
                    pNode.LastNode.LastNode.LastNode.ForeColor = profColor
                    pNode.LastNode.LastNode.LastNode.ImageIndex = sType
                    pNode.LastNode.LastNode.LastNode.SelectedImageIndex = sType
                End If

                If Not dtxProfile.materials.protect.value Then
                    Dim matIdx As Integer
                    Dim dtxMaterial As dtxProfileClass.dtxPrfMaterial

                    ' for each profile material
                    For matIdx = 0 To dtxProfile.materials.count - 1
                        dtxMaterial = dtxProfile.materials.material(matIdx)

                        ' add the material title node
                        tNode = New TreeNode
                        tNode.Text = dtxMaterial.name
                        tNode.Tag = dtxPackage.id & ".profile." & profId & ".materials." & dtxMaterial.name
                        tNode.ForeColor = profColor

                        ' determine the normal material icon
                        Dim matType As Byte = 16
                        sType = 29
                        Dim tShader As String = dtxMaterial.shader.value
                        If LCase(tShader) = "blendatexdiff" Or LCase(tShader) = "blendatex" Then
                            matType += 4
                            If dtxMaterial.atm.value = 1 Then
                                matType += 4
                            End If
                        End If

                        ' add material sub-items
                        If dtxProfile.hidden Or dtxPackage.hidden Then
                            matType += 1
                            sType = 34
                        End If

                        ' inherits
                        If Not dtxMaterial.inherit.value = "" Then
                            tNode.Nodes.Add("Inherits ( " & dtxMaterial.inherit.value & " )")
                            ' Every material row carries the material's own tag, so selecting a
                            ' row resolves like the material itself: levels(3) is "materials" and
                            ' the mode becomes "s".
                            tNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".materials." & dtxMaterial.name
                            tNode.LastNode.ForeColor = profColor
                            tNode.LastNode.ImageIndex = sType
                            tNode.LastNode.SelectedImageIndex = sType
                            matType += 2
                        End If

                        tNode.ImageIndex = matType
                        tNode.SelectedImageIndex = matType

                        ' add image
                        tNode.Nodes.Add("Image ( " & dtxMaterial.image.value & " )")
                        tNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".materials." & dtxMaterial.name
                        tNode.LastNode.ForeColor = profColor
                        tNode.LastNode.ImageIndex = sType
                        tNode.LastNode.SelectedImageIndex = sType
                        ' A LightCyan background marks a value that comes from an inherited
                        ' definition rather than being set locally. The same marking is used for
                        ' every property row below.
                        If (dtxMaterial.image.isInherited) Then tNode.LastNode.BackColor = Color.LightCyan

                        ' add shader
                        tNode.Nodes.Add("Shader ( " & dtxMaterial.shader.value & " )")
                        tNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".materials." & dtxMaterial.name
                        tNode.LastNode.ForeColor = profColor
                        tNode.LastNode.ImageIndex = sType
                        tNode.LastNode.SelectedImageIndex = sType
                        If (dtxMaterial.shader.isInherited) Then tNode.LastNode.BackColor = Color.LightCyan

                        ' add filter
                        tNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".materials." & dtxMaterial.name
                        tNode.Nodes.Add("Filter ( " & dtxMaterial.filter.value & " )")
                        tNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".materials." & dtxMaterial.name
                        tNode.LastNode.ForeColor = profColor
                        tNode.LastNode.ImageIndex = sType
                        tNode.LastNode.SelectedImageIndex = sType
                        If (dtxMaterial.filter.isInherited) Then tNode.LastNode.BackColor = Color.LightCyan

                        ' add lighting
                        If Not (dtxMaterial.lightMatIdx.value = 0) Then
                            ' A non-zero lightMatIdx becomes a lightMats index through 0 - value -
                            ' 1, so -1 maps to entry 0 and -3 to entry 2; only negative values
                            ' give a non-negative index. Zero means no Lighting row is added.
                            tNode.Nodes.Add("Lighting ( " & lightMats.lightMat(0 - dtxMaterial.lightMatIdx.value - 1).name & " )")
                            tNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".materials." & dtxMaterial.name
                            tNode.LastNode.ForeColor = profColor
                            tNode.LastNode.ImageIndex = sType
                            tNode.LastNode.SelectedImageIndex = sType
                            If (dtxMaterial.lightMatIdx.isInherited) Then tNode.LastNode.BackColor = Color.LightCyan
                        End If

                        ' alpha test mode
                        Dim tAtm As String = "None"
                        If (dtxMaterial.atm.value = 1) Then tAtm = "Trans"

                        ' zbuffer mode
                        Dim tZbm As String = ""
                        ' zbm values 0 to 3 map to names. Any other value leaves the text empty,
                        ' giving ZBufferMode (  ).
                        Select Case dtxMaterial.zbm.value
                            Case 0
                                tZbm = "None"
                            Case 1
                                tZbm = "Normal"
                            Case 2
                                tZbm = "Write Only"
                            Case 3
                                tZbm = "Test Only"
                        End Select

                        ' add alphaTest
                        tNode.Nodes.Add("AlphaTestMode ( " & tAtm & " )")
                        tNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".materials." & dtxMaterial.name
                        tNode.LastNode.ForeColor = profColor
                        tNode.LastNode.ImageIndex = sType
                        tNode.LastNode.SelectedImageIndex = sType
                        If (dtxMaterial.atm.isInherited) Then tNode.LastNode.BackColor = Color.LightCyan

                        ' add zBuffer
                        tNode.Nodes.Add("ZBufferMode ( " & tZbm & " )")
                        tNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".materials." & dtxMaterial.name
                        tNode.LastNode.ForeColor = profColor
                        tNode.LastNode.ImageIndex = sType
                        tNode.LastNode.SelectedImageIndex = sType
                        If (dtxMaterial.zbm.isInherited) Then tNode.LastNode.BackColor = Color.LightCyan

                        ' add mipMapLodBias
                        tNode.Nodes.Add("MipMapLodBias ( " & dtxMaterial.bias.value & " )")
                        tNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".materials." & dtxMaterial.name
                        tNode.LastNode.ForeColor = profColor
                        tNode.LastNode.ImageIndex = sType
                        tNode.LastNode.SelectedImageIndex = sType
                        If (dtxMaterial.bias.isInherited) Then tNode.LastNode.BackColor = Color.LightCyan

                        ' add the material title node to the tree
                        pNode.LastNode.LastNode.Nodes.Add(tNode)
                    Next

                End If

                ' Parts icon starts at 0: +1 when hidden, +2 when inherited. Its ".parts.*" tag
                ' gives levels(3)="parts", which falls to Case Else in packageTree_AfterSelect.
                pNode.LastNode.Nodes.Add("Parts")
                Dim ptType As Byte = 0

                If dtxProfile.hidden Or dtxPackage.hidden Then
                    ptType += 1
                End If

                If Not dtxProfile.parts.inherit.value = "" Then
                    ptType += 2
                End If


                pNode.LastNode.LastNode.ImageIndex = ptType
                pNode.LastNode.LastNode.SelectedImageIndex = ptType
                pNode.LastNode.LastNode.Tag = dtxPackage.id & ".profile." & profId & ".parts.*"
                pNode.LastNode.LastNode.ForeColor = profColor

                Dim partIdx As Integer
                Dim dtxPart As dtxProfileClass.dtxPrfPart
                Dim pNode2 As TreeNode

                ' for each profile part:
                For partIdx = 0 To dtxProfile.parts.count - 1
                    dtxPart = dtxProfile.parts.part(partIdx)

                    ' create the part node
                    pNode2 = New TreeNode
                    ' Part icon starts at 35: +1 when hidden or dropped, +2 when inheriting, so
                    ' values run from 35 to 38. A dropped part is greyed along with its leaves.
                    Dim partType As Byte = 35
                    pNode2.ForeColor = Color.Black
                    sType = 29
                    pNode2.Text = dtxPart.name
                    pNode2.Tag = dtxPackage.id & ".profile." & profId & ".parts." & dtxPart.name

                    ' add the part node icons
                    If (dtxProfile.hidden Or dtxPackage.hidden Or dtxPart.drop.value) Then
                        partType += 1
                        pNode2.ForeColor = Color.Gray
                        sType = 34
                    End If
                    If Not dtxPart.inherit.value = "" Then
                        pNode2.Nodes.Add("Inherits " & dtxPart.inherit.value)
                        pNode2.LastNode.ImageIndex = sType
                        pNode2.LastNode.ForeColor = pNode2.ForeColor
                        pNode2.LastNode.SelectedImageIndex = sType
                        ' Part and tool tags omit the ".profile." segment, so levels(1) is the
                        ' profile id. For profile ids other than "details" or "profile",
                        ' packageTree_AfterSelect therefore leaves currentMode at Chr(0).
                        pNode2.LastNode.Tag = dtxPackage.id & "." & profId & ".parts." & dtxPart.name
                        partType += 2
                    End If

                    If dtxPart.drop.value Then
                        pNode2.Nodes.Add("Dropped")
                        pNode2.LastNode.ImageIndex = sType
                        pNode2.LastNode.ForeColor = Color.Gray
                        pNode2.LastNode.SelectedImageIndex = sType
                        pNode2.LastNode.Tag = dtxPackage.id & "." & profId & ".parts." & dtxPart.name
                    End If

                    pNode2.ImageIndex = partType
                    pNode2.SelectedImageIndex = partType

                    ' for each profile tool:
                    Dim toolIdx As Integer = 0
                    Dim dtxTool As dtxProfileClass.dtxPrfTool
                    Dim tType As Byte
                    Dim strToolType As String

                    For toolIdx = 0 To (dtxPart.tools.count - 1)
                        ' profColor starts each tool at the part's colour. It turns grey only for
                        ' this tool's Type, Inherits and Material rows when something above it is
                        ' hidden or dropped.
                        profColor = pNode2.ForeColor

                        dtxTool = dtxPart.tools.tool(toolIdx)
                        strToolType = ""
                        tType = 0
                        pNode2.Nodes.Add(dtxTool.name)
                        ' Tool types 0, 1 and 2 pick icon bases 8, 12 and 30; any other type keeps
                        ' 0 and an empty type name. An Extrusion that is dropped and inherits gets
                        ' 8+1+2=11.
                        Select Case dtxTool.type.value
                            Case 0 '' extrusion
                                tType = 8
                                strToolType = "Extrusion"
                            Case 1 '' end shape
                                strToolType = "EndShape"
                                tType = 12
                            Case 2 '' Shape Array
                                strToolType = "ShapeArray"
                                tType = 30
                        End Select

                        If dtxProfile.hidden Or dtxPackage.hidden Or dtxPart.drop.value Or dtxTool.drop.value Then
                            tType += 1
                            profColor = Color.Gray
                        End If

                        pNode2.LastNode.Nodes.Add("Type ( " & strToolType & " )")
                        pNode2.LastNode.LastNode.ForeColor = profColor
                        pNode2.LastNode.LastNode.ImageIndex = sType
                        pNode2.LastNode.LastNode.SelectedImageIndex = sType

                        If Not dtxTool.inherit.value = "" Then
                            pNode2.LastNode.Nodes.Add("Inherits ( " & dtxTool.inherit.value & " )")
                            pNode2.LastNode.LastNode.ForeColor = profColor
                            pNode2.LastNode.LastNode.ImageIndex = sType
                            pNode2.LastNode.LastNode.SelectedImageIndex = sType
                            pNode2.LastNode.LastNode.Tag = dtxPackage.id & "." & profId & ".parts." & dtxPart.name & "." & dtxTool.name
                            tType += 2
                        End If

                        pNode2.LastNode.ImageIndex = tType
                        pNode2.LastNode.SelectedImageIndex = tType
                        pNode2.LastNode.Tag = dtxPackage.id & "." & profId & ".parts." & dtxPart.name & "." & dtxTool.name

                        ' The Material row appears only for a non-empty value, and it is marked
                        ' LightCyan when the value is inherited.
                        If Not dtxTool.material.value = "" Then
                            pNode2.LastNode.Nodes.Add("Material ( " & dtxTool.material.value & " )")
                            If dtxTool.material.isInherited Then pNode2.LastNode.LastNode.BackColor = Color.LightCyan
                            pNode2.LastNode.LastNode.ForeColor = profColor
                            pNode2.LastNode.LastNode.ImageIndex = sType
                            pNode2.LastNode.LastNode.SelectedImageIndex = sType
                            pNode2.LastNode.LastNode.Tag = dtxPackage.id & "." & profId & ".parts." & dtxPart.name & "." & dtxTool.name
                            tType += 2
                        End If

                        ' Resetting to the part colour makes the numeric rows below follow the
                        ' part's state, not the tool's own drop flag.
                        profColor = pNode2.ForeColor

                        ' A row appears when the value was either loaded for this tool or
                        ' inherited. It is rounded to three decimals, so 2.34567 shows as 2.346.
                        If dtxTool.minSegLen.isLoaded Or (dtxTool.minSegLen.isInherited) Then
                            pNode2.LastNode.Nodes.Add("minSegLength ( " & Math.Round(CDbl(dtxTool.minSegLen.value), 3) & " )")
                            If (dtxTool.minSegLen.isInherited) Then pNode2.LastNode.LastNode.BackColor = Color.LightCyan
                            pNode2.LastNode.LastNode.ImageIndex = sType
                            pNode2.LastNode.LastNode.ForeColor = profColor
                            pNode2.LastNode.LastNode.SelectedImageIndex = sType
                            pNode2.LastNode.LastNode.Tag = dtxPackage.id & "." & profId & ".parts." & dtxPart.name & "." & dtxTool.name
                        End If

                        If dtxTool.maxSegLen.isLoaded Or (dtxTool.maxSegLen.isInherited) Then
                            pNode2.LastNode.Nodes.Add("maxSegLength ( " & Math.Round(CDbl(dtxTool.maxSegLen.value), 3) & " )")
                            If (dtxTool.maxSegLen.isInherited) Then pNode2.LastNode.LastNode.BackColor = Color.LightCyan
                            pNode2.LastNode.LastNode.ImageIndex = sType
                            pNode2.LastNode.LastNode.ForeColor = profColor
                            pNode2.LastNode.LastNode.SelectedImageIndex = sType
                            pNode2.LastNode.LastNode.Tag = dtxPackage.id & "." & profId & ".parts." & dtxPart.name & "." & dtxTool.name
                        End If

                        If dtxTool.minSegAng.isLoaded Or (dtxTool.minSegAng.isInherited) Then
                            pNode2.LastNode.Nodes.Add("minSegAngle ( " & Math.Round(CDbl(dtxTool.minSegAng.value), 3) & " )")
                            If (dtxTool.minSegAng.isInherited) Then pNode2.LastNode.LastNode.BackColor = Color.LightCyan
                            pNode2.LastNode.LastNode.ImageIndex = sType
                            pNode2.LastNode.LastNode.ForeColor = profColor
                            pNode2.LastNode.LastNode.SelectedImageIndex = sType
                            pNode2.LastNode.LastNode.Tag = dtxPackage.id & "." & profId & ".parts." & dtxPart.name & "." & dtxTool.name
                        End If

                        If dtxTool.uScale.isLoaded Or (dtxTool.uScale.isInherited) Then
                            ' The scale and smoothing values are shown as stored, without
                            ' rounding.
                            pNode2.LastNode.Nodes.Add("uScale ( " & dtxTool.uScale.value & " )")
                            If (dtxTool.uScale.isInherited) Then pNode2.LastNode.LastNode.BackColor = Color.LightCyan
                            pNode2.LastNode.LastNode.ImageIndex = sType
                            pNode2.LastNode.LastNode.ForeColor = profColor
                            pNode2.LastNode.LastNode.SelectedImageIndex = sType
                            pNode2.LastNode.LastNode.Tag = dtxPackage.id & "." & profId & ".parts." & dtxPart.name & "." & dtxTool.name
                        End If

                        If dtxTool.vScale.isLoaded Or (dtxTool.vScale.isInherited) Then
                            pNode2.LastNode.Nodes.Add("vScale ( " & dtxTool.vScale.value & " )")
                            If (dtxTool.vScale.isInherited) Then pNode2.LastNode.LastNode.BackColor = Color.LightCyan
                            pNode2.LastNode.LastNode.ImageIndex = sType
                            pNode2.LastNode.LastNode.ForeColor = profColor
                            pNode2.LastNode.LastNode.SelectedImageIndex = sType
                            pNode2.LastNode.LastNode.Tag = dtxPackage.id & "." & profId & ".parts." & dtxPart.name & "." & dtxTool.name
                        End If

                        If dtxTool.smoothing_group.isLoaded Or (dtxTool.smoothing_group.isInherited) Then
                            pNode2.LastNode.Nodes.Add("Smoothing Group ( " & dtxTool.smoothing_group.value & " )")
                            If (dtxTool.smoothing_group.isInherited) Then pNode2.LastNode.LastNode.BackColor = Color.LightCyan
                            pNode2.LastNode.LastNode.ForeColor = profColor
                            pNode2.LastNode.LastNode.ImageIndex = sType
                            pNode2.LastNode.LastNode.SelectedImageIndex = sType
                            pNode2.LastNode.LastNode.Tag = dtxPackage.id & "." & profId & ".parts." & dtxPart.name & "." & dtxTool.name
                        End If

                    Next

                    ' The finished part node goes under Parts, which is still the profile's last
                    ' child.
                    pNode.LastNode.LastNode.Nodes.Add(pNode2)
                Next

                ' add the "Lods" node
                pNode.LastNode.Nodes.Add("Lods")
                Dim loType As Byte = 0

                If Not dtxProfile.lods.inherit.value = "" Then
                    loType += 2
                End If

                ' profColor is recomputed here because the part loop left it at the last part's
                ' colour. Every lod node of this profile takes this colour.
                If dtxProfile.hidden Or dtxPackage.hidden Then
                    loType += 1
                    profColor = Color.Gray
                Else
                    profColor = Color.Black
                End If

                pNode.LastNode.LastNode.ImageIndex = loType
                pNode.LastNode.LastNode.SelectedImageIndex = loType
                pNode.LastNode.LastNode.Tag = dtxPackage.id & "." & profId & ".lods.*"
                pNode.LastNode.LastNode.ForeColor = profColor


                Dim loIdx As Integer
                Dim dtxLod As dtxProfileClass.dtxPrfLod
                ' maxMin carries the previous lod's distance, so each label shows a range:
                ' distances 100 then 300 give "0-100m" and "100-300m". It restarts at 0 for each
                ' profile.
                Dim maxMin As Single = 0
                Dim maxMax As Single
                Dim quality As Byte
                Dim pObjRoot As TreeNode

                ' for each lod
                For loIdx = 0 To dtxProfile.lods.count - 1

                    ' create the lod node
                    dtxLod = dtxProfile.lods.lod(loIdx)
                    pObjRoot = New TreeNode
                    quality = dtxLod.quality.value
                    sType = 29
                    ' Label example: name "1", distance 100 and quality 80 give Lod 1 ( 0-100m )
                    ' 80%.
                    maxMax = dtxLod.distance.value

                    ' add the lod min/max
                    pObjRoot.Text = "Lod " & dtxLod.name & " ( " & maxMin.ToString & "-" & maxMax.ToString & "m ) " & quality & "%"
                    pObjRoot.Tag = dtxPackage.id & "." & profId & ".structure.lods." & dtxLod.name

                    ' set the lod icon
                    Dim lType As Byte = 0
                    ' If it is inherited
                    If Not dtxLod.inherit.value = "" Then
                        lType += 2
                    End If

                    ' lType gets +2 when inherited and +1 when hidden or dropped. A dropped lod's
                    ' text becomes "Lod name [dropped]", but it still advances maxMin, so the next
                    ' lod's range starts at the dropped lod's distance.
                    If dtxProfile.hidden Or dtxPackage.hidden Or dtxLod.drop.value Then
                        lType += 1
                        pObjRoot.ForeColor = Color.Gray
                    Else
                        pObjRoot.ForeColor = Color.Black
                        sType = 34
                    End If
                    If dtxLod.drop.value Then
                        pObjRoot.Text = "Lod " & dtxLod.name & " [dropped]"
                    End If

                    pObjRoot.ImageIndex = lType
                    ' The final colour is the profile-level profColor, which replaces the grey or
                    ' black chosen just above.
                    pObjRoot.ForeColor = profColor
                    pObjRoot.SelectedImageIndex = lType
                    maxMin = maxMax

                    pNode.LastNode.LastNode.Nodes.Add(pObjRoot)
                    Dim nodeIdx As Integer
                    Dim oNode As New TreeNode()
                    Dim oNodeRoot As New TreeNode()

                    ' add the object nodes
                    oNodeRoot = dtxLod.objects.getTreeNodes(dtxProfile.hidden Or dtxPackage.hidden, dtxLod.drop.value, -1)

                    For nodeIdx = 0 To oNodeRoot.GetNodeCount(False) - 1
                        pNode.LastNode.LastNode.LastNode.Nodes.Add(oNodeRoot.Nodes(nodeIdx))
                    Next


                Next

            Next

            ' The package root joins the tree only after its whole subtree is built.
            packageTree.Nodes.Add(pNode)

        Next

        packageTree.Enabled = True

    End Sub

    ''' <summary>
    ''' Right-click picks a menu from currentMode, which reflects the node last selected through
    ''' AfterSelect, not the node under the pointer; other modes show nothing.
    ''' </summary>
    Private Sub packageTree_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles packageTree.MouseDown
        Dim p As Point

        p.X = e.X
        p.Y = e.Y

        ' show context menu if right mouse button is clicked
        If e.Button = MouseButtons.Right Then
            Select Case currentMode
                Case "P"c
                    packageMenu.Show(Me, p)
                Case "p"c
                    profileMenu.Show(Me, p)
                Case Else

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Toggles the selected package's hidden flag, marks it modified so saving writes it, and
    ''' rebuilds the tree. It then reselects the package by root index, which matches because
    ''' listPackages adds roots in package index order.
    ''' </summary>
    Private Sub packageMenuHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles packageMenuHide.Click
        dtxProf.packages.package(currentPackNum).hidden = Not dtxProf.packages.package(currentPackNum).hidden
        dtxProf.packages.package(currentPackNum).modified = True

        ' Reload the treeview
        listPackages()

        ' An enabled fileSave marks unsaved changes; fileSave_Click disables it again after
        ' saving.
        fileSave.Enabled = True
        packageTree.SelectedNode = packageTree.Nodes(currentPackNum)
    End Sub

    ''' <summary>
    ''' Imports a text package whose id is the lower-cased file name up to ".txt", so Rail.txt
    ''' becomes "rail". A package with that id that is already loaded is replaced only when the
    ''' user's registration key matches its owner key and the user confirms. On success the package
    ''' at packages.currentIdx gets the user's name and key, is flagged compiled and modified, and
    ''' is saved; dtxProf.setup then runs before the tree is rebuilt.
    ''' </summary>
    Private Sub fileImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles fileImport.Click
        openFileDlg.FileName = dtxPath & "profiles\*.txt"
        openFileDlg.Filter = "DynaTrax Text Package (*.txt)|*.txt"
        openFileDlg.Title = "Import DynaTrax Package"
        Dim openFileResult As DialogResult
        Dim filepath As String
        Dim filename As String
        Dim packId As String

        openFileResult = openFileDlg.ShowDialog()
        ' Cancel or Abort ends the import before any package is touched.
        If (openFileResult = DialogResult.Cancel Or openFileResult = DialogResult.Abort) Then Exit Sub
        filepath = openFileDlg.FileName
        filename = Path.GetFileName(filepath)
        packId = Split(LCase(filename), ".txt")(0)

        ' check if a package with the same id is already loaded
        If dtxProf.packages.exists(packId) Then
            Dim tKeyHash As Byte()
            tKeyHash = dtxProf.packages.getById(packId).owner_key

            If compareBytes(userData.regKey, tKeyHash) Then
                openFileResult = MsgBox("Package '" & packId & "' is already loaded, do you want to replace this package?", MsgBoxStyle.YesNo, Nothing)
                If (openFileResult = DialogResult.No) Then Exit Sub
                ' The old package is deleted before loading, so the new one can take its id.
                dtxProf.packages.deleteById(packId)
            Else
                ' For a package owned by someone else, the message is shown and the file is never
                ' read.
                openFileResult = MsgBox("Package '" & packId & "' does not belong to you, you cannot replace this package.", MsgBoxStyle.Exclamation, Nothing)
                Exit Sub
            End If
        End If

        Cursor.Current = Cursors.WaitCursor

        ' The code treats packages.currentIdx as the package just loaded. Taking the owner fields
        ' from userData makes the importer its owner.
        If dtxProf.loadTextPackage(filepath, filename) = dtxProfileClass.dtxPrf_ok Then
            dtxProf.packages.package(dtxProf.packages.currentIdx).owner_name = userData.name
            dtxProf.packages.package(dtxProf.packages.currentIdx).owner_key = userData.regKey
            dtxProf.packages.package(dtxProf.packages.currentIdx).compiled = True
            dtxProf.packages.package(dtxProf.packages.currentIdx).modified = True
            dtxProf.packages.package(dtxProf.packages.currentIdx).save()

            dtxProf.setup()

            packageTree.Visible = False
            listPackages()
            packageTree.Visible = True
        Else
            ' Only a package that the failed import added is dropped.
            If dtxProf.packages.exists(packId) Then dtxProf.packages.delete(dtxProf.packages.currentIdx)

            packageTree.Visible = False
            listPackages()
            packageTree.Visible = True
        End If

        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Writes all packages and then the settings through the packages collection. Disabling the
    ''' button records that nothing is pending.
    ''' </summary>
    Private Sub fileSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles fileSave.Click
        dtxProf.packages.save()
        dtxProf.packages.saveSettings()
        fileSave.Enabled = False
    End Sub

    Private Sub packageTree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles packageTree.AfterSelect
        ' A node without a tag yields Nothing, which VB's string comparison treats as equal to "",
        ' so selecting such a node changes nothing.
        Dim nodeData As String = packageTree.SelectedNode.Tag
        If nodeData = "" Then Exit Sub
        Dim strPackId As String = nodeData
        Dim strProfId As String = ""

        ' levels(0) is always the package id, and levels(1) chooses between package details and a
        ' profile. For profiles, levels(2) is the profile id and levels(3) the section, so
        ' "rail.profile.std.materials.x" selects profile "std" and mode "s".
        Dim levels() As String = Split(nodeData, ".")
        strPackId = levels(0)
        currentMode = Chr(0)
        currentPackNum = dtxProf.packages.getIndexById(strPackId)

        ' The menu items are reset on every selection: Hide and Access start hidden, and Unlock
        ' shows only for a locked package.
        packageMenuHide.Visible = False
        packageMenuAccess.Visible = False
        packageMenuUnlock.Visible = (Not dtxProf.packages.package(currentPackNum).unlocked)

        Select Case levels(1)
            Case "details"
                currentMode = "P"
                packageMenuUpdate.Visible = True
                packageMenuHide.Visible = True
                ' toggle hide/unhide
                If compareBytes(userData.regKey, dtxProf.packages.package(currentPackNum).owner_key) Then
                    packageMenuHide.Checked = dtxProf.packages.package(currentPackNum).hidden
                    packageMenuAccess.Visible = dtxProf.packages.package(currentPackNum).type.getByte = 1
                End If
            Case "profile"
                currentProfNum = dtxProf.packages.getById(strPackId).profiles.getIndexById(levels(2))

                Select Case levels(3)

                    Case "details"
                        currentMode = "p"

                    Case "materials"
                        currentMode = "s"

                    Case Else


                End Select
            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' Sets a new access code for the selected package; the dialog leaves the code empty on cancel.
    ''' The code is joined to the fixed prefix and the package id, so id "rail" and code "42" give
    ''' the prefix followed by "rail.42". MD5hash of that string's bytes becomes both the stored
    ''' access hash and this copy's access_key, and the package is marked modified.
    ''' </summary>
    Private Sub packageMenuAccess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles packageMenuAccess.Click
        ' get the access code from the user
        Dim tAccessForm As New packAccessForm()
        tAccessForm.accessCode = ""
        tAccessForm.ShowDialog()
        If (tAccessForm.accessCode = "") Then Exit Sub
        Dim strAccess As String = tAccessForm.accessCode
        Dim accessKeyBase As Byte()
        accessKeyBase = asciiToBytes("tsf.app.dtx." & dtxProf.packages.package(currentPackNum).id & "." & strAccess)
        dtxProf.packages.package(currentPackNum).access = MD5hash(accessKeyBase)
        dtxProf.packages.package(currentPackNum).access_key = MD5hash(accessKeyBase)
        dtxProf.packages.package(currentPackNum).modified = True
        fileSave.Enabled = True
        listPackages()
    End Sub

    ''' <summary>
    ''' Unlocking repeats the derivation from packageMenuAccess_Click. Only when the hash equals the
    ''' package's stored access bytes is it kept as access_key and the package marked modified.
    ''' </summary>
    Private Sub packageMenuUnlock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles packageMenuUnlock.Click
        ' get the access code from the user
        Dim tAccessForm As New packAccessForm()
        tAccessForm.accessCode = ""
        tAccessForm.ShowDialog()
        If (tAccessForm.accessCode = "") Then Exit Sub
        Dim strAccess As String = tAccessForm.accessCode
        Dim accessKeyBase As Byte() = asciiToBytes("tsf.app.dtx." & dtxProf.packages.package(currentPackNum).id & "." & strAccess)

        ' test the access code
        Dim tWorkHash As Byte() = MD5hash(accessKeyBase)
        If Not compareBytes(tWorkHash, dtxProf.packages.package(currentPackNum).access) Then
            MsgBox("Invalid Access Code", MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        MsgBox("Valid Access Code - Package is unlocked", MsgBoxStyle.Information, Nothing)
        dtxProf.packages.package(currentPackNum).access_key = tWorkHash
        dtxProf.packages.package(currentPackNum).modified = True
        fileSave.Enabled = True
        listPackages()
    End Sub

    ''' <summary>
    ''' Closing saves packages and settings without asking, so changes are written even if the user
    ''' never pressed Save.
    ''' </summary>
    Private Sub profMan_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        dtxProf.packages.save()
        settings.save()
        fileSave.Enabled = False
    End Sub

    ''' <summary>
    ''' Tries each update URL in order by fetching url &amp; id &amp; ".dpp.md5", turning it into 16
    ''' bytes and comparing them with the hash of the local package file. A mismatch downloads url
    ''' &amp; id &amp; ".dpp" to a .tmp file. Only a download whose hash matches replaces the local
    ''' file and reloads the package, which also ends the loop.
    ''' </summary>
    Private Sub packageMenuUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles packageMenuUpdate.Click
        Dim updateFetched As Boolean = False
        Dim Url As String
        Dim asciiHash As String
        Dim urlHash As Byte()
        Dim fileHash As Byte()
        Dim Cnt As Integer
        Dim currentIsOk As Boolean = False
        Dim FILE_NAME As String = dtxProf.packages.package(currentPackNum).id & ".dpp"

        For Cnt = 0 To (dtxProf.packages.package(currentPackNum).update_urls.count - 1)
            Url = dtxProf.packages.package(currentPackNum).update_urls.url(Cnt)
            asciiHash = httpFetchLine(Url & FILE_NAME & ".md5")

            ' Any other length skips this URL without setting updateFetched.
            If asciiHash.Length = 32 Then
                Dim hexIdx As Byte

                ReDim urlHash(15)
                For hexIdx = 0 To 15
                    ' Mid is 1-based, so byte k reads characters 2k+1 and 2k+2: byte 0 comes from
                    ' characters 1-2 and byte 15 from 31-32. The "&h" prefix makes Val parse hex,
                    ' so "0a" gives 10.
                    urlHash(hexIdx) = Val("&h" & Mid(asciiHash, hexIdx * 2 + 1, 2))
                Next

                frm.progress.Refresh()

                ' build local filehash
                fileHash = getFileMd5Hash(dtxPath & "profiles\" & dtxProf.packages.package(currentPackNum).filename)
                ' currentIsOk is overwritten for each URL that returns a hash. After the loop it
                ' reflects the last such URL, unless a successful download ended the loop.
                currentIsOk = compareBytes(fileHash, urlHash)

                updateFetched = True

                If Not currentIsOk Then
                    Dim filename As String = dtxPath & "profiles\" & FILE_NAME

                    ' Any leftover .tmp file is removed before downloading.
                    If File.Exists(filename & ".tmp") Then File.Delete(filename & ".tmp")
                    frm.progress.Visible = True
                    Cursor.Current = Cursors.WaitCursor
                    httpFetchBinary(Url & FILE_NAME, filename & ".tmp")
                    Me.Refresh()
                    Cursor.Current = Cursors.Default
                    frm.status.Text = ""
                    frm.progress.Visible = False
                    frm.progress.Value = 0

                    fileHash = getFileMd5Hash(filename & ".tmp")

                    ' The download is kept only when its hash matches the published one. A
                    ' mismatch reports an error, leaves the .tmp file and moves on to the next
                    ' URL.
                    If compareBytes(fileHash, urlHash) Then
                        ' move the file
                        If File.Exists(filename & ".tmp") Then
                            File.Copy(filename & ".tmp", filename, True)
                            File.Delete(filename & ".tmp")
                        End If
                        ' The old package leaves the collection before the new file is loaded, so
                        ' its id is not present twice.
                        dtxProf.packages.delete(currentPackNum)
                        dtxProf.loadProfilePackage(filename, FILE_NAME)
                        MsgBox("Package downloaded Ok", MsgBoxStyle.Information, Nothing)
                        Exit For
                    Else
                        MsgBox("Error: Package MD5 Mismatch", MsgBoxStyle.Exclamation, Nothing)
                    End If

                End If

            End If

        Next

        ' No URL returned a 32-character hash.
        If Not updateFetched Then
            MsgBox("Unable to update this package", MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If

        ' The local file already matched, so the tree is left as it is.
        If currentIsOk Then
            MsgBox("You have the current package file", MsgBoxStyle.Information, Nothing)
            Exit Sub
        End If

        ' Reached after a successful download or after mismatches; the tree is rebuilt in either
        ' case.
        listPackages()

    End Sub

    ''' <summary>
    ''' Removes the selected package from the collection and loads id &amp; ".dpp" from the profiles
    ''' folder again, so in-memory changes not yet saved to that file are lost; the tree is then
    ''' rebuilt.
    ''' </summary>
    Private Sub packageMenuReload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles packageMenuReload.Click
        Dim FILE_NAME As String = dtxProf.packages.package(currentPackNum).id & ".dpp"

        dtxProf.packages.delete(currentPackNum)
        dtxProf.loadProfilePackage(dtxPath & "profiles\" & FILE_NAME, FILE_NAME)

        listPackages()
    End Sub

    ''' <summary>
    ''' Toggles the selected profile's hidden flag and marks the whole package modified. Unlike the
    ''' package toggle, the selection is not restored after the rebuild.
    ''' </summary>
    Private Sub profileMenuHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles profileMenuHide.Click
        dtxProf.packages.package(currentPackNum).profiles.profile(currentProfNum).hidden = Not dtxProf.packages.package(currentPackNum).profiles.profile(currentProfNum).hidden
        dtxProf.packages.package(currentPackNum).modified = True

        ' Reload the treeview
        listPackages()

        fileSave.Enabled = True
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem4.Click

    End Sub

End Class
