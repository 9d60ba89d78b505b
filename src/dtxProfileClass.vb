' Builds and queries an in-memory library of profile packages read from the "profiles" folder.
' loadSets empties the packages and profileIndex collections, lists every *.dpp file, and hands
' each one to loadProfilePackage while a progress bar on the main form advances. Afterwards,
' getProfileById searches the loaded packages for a profile, and locateById searches the profile
' index for its set and profile numbers. The Byte status codes and Integer token numbers are
' declared here as shared constants with fixed values.
Option Strict Off
Option Explicit On 
Partial Public Class dtxProfileClass

    '======================================================================
    ' Constants
    '======================================================================

    ' Status codes

    Public Const dtxPrf_ok As Byte = 0

    ''' <summary>
    ''' Load status codes are Byte values, with zero meaning success. Each code is a distinct, fixed
    ''' number, so any stored or compared value keeps its meaning only while these numbers stay
    ''' unchanged.
    ''' </summary>
    Public Const dtxPrfLoadErr_packageFileErr As Byte = 1   ' Cannot load specified package

    Public Const dtxPrfLoadErr_unexpectedEOF As Byte = 3    ' Unexpected EOF encountered
    Public Const dtxPrfLoadErr_formatError As Byte = 4      ' Syntax error
    Public Const dtxPrfLoadErr_unknownBlock As Byte = 5     ' Unknown block
    Public Const dtxPrfLoadErr_invalidId As Byte = 6        ' Invalid ID
    Public Const dtxPrfLoadErr_unknownParameter As Byte = 7 ' Unknown parameter
    Public Const dtxPrfLoadErr_packageNotRoot As Byte = 8   ' Object 'package' is not root object
    Public Const dtxPrfLoadErr_invalidBlockParent As Byte = 9 ' Invalid parent block
    Public Const dtxPrfLoadErr_idMismatch As Byte = 10      ' ID does not match
    Public Const dtxPrfLoadErr_idExists As Byte = 11        ' ID already taken
    Public Const dtxPrfLoadErr_idMissing As Byte = 12       ' ID was not initialized
    Public Const dtxPrfLoadErr_idInvalid As Byte = 13       ' Attempt to initialise wrong ID type
    Public Const dtxPrfLoadErr_lodObjectInconsistent As Byte = 14 ' Inconsistent LoD object encountered
    Public Const dtxPrfLoadErr_lodObjectRootExists As Byte = 15 ' Root object already exist in same LoD
    Public Const dtxPrfLoadErr_lodObjectParentMismatch As Byte = 16 ' Invalid subobject parent
    Public Const dtxPrfLoadErr_verticesBreakNoVerts As Byte = 17 ' Attempt to use 'break' statement
    '                                                       when no vertices are defined
    Public Const dtxPrfLoadErr_unquotedParameterValue As Byte = 18 ' Paramater value not quoted
    Public Const dtxPrfLoadErr_invalidAlphaTestMode As Byte = 19 ' Invalid Alphatest mode specified
    Public Const dtxPrfLoadErr_invalidZBufferMode As Byte = 20 ' Invalid Z-buffer mode specified
    Public Const dtxPrfLoadErr_quotedParameterValue As Byte = 21 ' Value is not required as string
    Public Const dtxPrfLoadErr_verticesFormatError As Byte = 22 ' Error in 'vertices' element(s)
    Public Const dtxPrfLoadErr_LodDistanceExists As Byte = 23 ' Distance already specified in same LoD
    Public Const dtxPrfLoadErr_LodDistanceInvalid As Byte = 24 ' Invalid LoD distance value
    ''' <summary>
    ''' The highest Byte value is set apart as the catch-all code, well above the numbered load
    ''' errors.
    ''' </summary>
    Public Const dtxPrfLoadErr_undefinedError As Byte = &HFF ' Implausible error


    '======================================================================
    ' Attributes
    '======================================================================

    Public profileIndex As dtxPrfProfileIndex
    ''' <summary>
    ''' Holds the loaded packages, which getProfileById walks. loadSets clears this collection
    ''' together with profileIndex, so both describe the same load.
    ''' </summary>
    Public packages As dtxPrfPackages

    '======================================================================
    ' Tokens
    '======================================================================

    Public Const DTXPRF_TOKEN_PACKAGE As Integer = 1

    ''' <summary>
    ''' Token numbers are plain Integer constants grouped by block kind. The numbering has gaps, for
    ''' example 32 to 34, so any code that relies on a token's number needs these exact values.
    ''' </summary>
    Public Const DTXPRF_TOKEN_DETAILS As Integer = 2

    Public Const DTXPRF_TOKEN_ID As Integer = 3
    Public Const DTXPRF_TOKEN_NAME As Integer = 4
    Public Const DTXPRF_TOKEN_EMAIL As Integer = 5
    Public Const DTXPRF_TOKEN_KEY As Integer = 6
    Public Const DTXPRF_TOKEN_URL As Integer = 7
    Public Const DTXPRF_TOKEN_GAUGE As Integer = 8
    Public Const DTXPRF_TOKEN_TYPE As Integer = 9
    Public Const DTXPRF_TOKEN_OWNER As Integer = 10
    Public Const DTXPRF_TOKEN_URLS As Integer = 11
    Public Const DTXPRF_TOKEN_PROFILES As Integer = 12
    Public Const DTXPRF_TOKEN_PROFILE As Integer = 13
    Public Const DTXPRF_TOKEN_INHERIT As Integer = 14
    Public Const DTXPRF_TOKEN_MATERIALS As Integer = 15
    Public Const DTXPRF_TOKEN_PARTS As Integer = 16
    Public Const DTXPRF_TOKEN_LODS As Integer = 17

    Public Const DTXPRF_TOKEN_MATERIAL As Integer = 18
    Public Const DTXPRF_TOKEN_SHADER As Integer = 19
    Public Const DTXPRF_TOKEN_FILTER As Integer = 20
    Public Const DTXPRF_TOKEN_IMAGE As Integer = 21
    Public Const DTXPRF_TOKEN_LIGHTMATIDX As Integer = 22
    Public Const DTXPRF_TOKEN_ZBUFFERMODE As Integer = 23
    Public Const DTXPRF_TOKEN_ALPHATESTMODE As Integer = 24
    Public Const DTXPRF_TOKEN_MIPMAPLODBIAS As Integer = 25

    Public Const DTXPRF_TOKEN_PART As Integer = 26
    Public Const DTXPRF_TOKEN_LIGHTMATCFG As Integer = 27
    Public Const DTXPRF_TOKEN_LIGHTMODELCFG As Integer = 28
    Public Const DTXPRF_TOKEN_TOOLS As Integer = 29
    Public Const DTXPRF_TOKEN_TOOL As Integer = 30
    Public Const DTXPRF_TOKEN_BREAK As Integer = 31

    Public Const DTXPRF_TOKEN_MINSEGLEN As Integer = 35
    Public Const DTXPRF_TOKEN_MAXSEGLEN As Integer = 36
    Public Const DTXPRF_TOKEN_MINSEGANG As Integer = 37
    Public Const DTXPRF_TOKEN_USCALE As Integer = 38
    Public Const DTXPRF_TOKEN_VSCALE As Integer = 39
    Public Const DTXPRF_TOKEN_CLEAR As Integer = 40
    Public Const DTXPRF_TOKEN_SMOOTHGROUP As Integer = 41

    Public Const DTXPRF_TOKEN_VERTICES As Integer = 42
    Public Const DTXPRF_TOKEN_VERTEX As Integer = 43
    Public Const DTXPRF_TOKEN_UVS As Integer = 44
    Public Const DTXPRF_TOKEN_UV As Integer = 45

    Public Const DTXPRF_TOKEN_MIRRORX As Integer = 46
    Public Const DTXPRF_TOKEN_MIRRORZ As Integer = 47
    Public Const DTXPRF_TOKEN_DROP As Integer = 48
    Public Const DTXPRF_TOKEN_OFFSET As Integer = 49
    Public Const DTXPRF_TOKEN_INTERVAL As Integer = 50

    Public Const DTXPRF_TOKEN_OBJECTS As Integer = 51
    Public Const DTXPRF_TOKEN_OBJECT As Integer = 52
    Public Const DTXPRF_TOKEN_PARENT As Integer = 53
    Public Const DTXPRF_TOKEN_SUBOBJECTID As Integer = 54
    Public Const DTXPRF_TOKEN_ORIGIN As Integer = 55

    Public Const DTXPRF_TOKEN_DRAWPARTS As Integer = 56
    Public Const DTXPRF_TOKEN_DRAWPART As Integer = 57

    Public Const DTXPRF_TOKEN_LOD As Integer = 58
    Public Const DTXPRF_TOKEN_DISTANCE As Integer = 59
    Public Const DTXPRF_TOKEN_QUALITY As Integer = 60

    Public Const DTXPRF_TOKEN_PROTECT As Integer = 61
    Public Const DTXPRF_TOKEN_UOFFSET As Integer = 62
    Public Const DTXPRF_TOKEN_VOFFSET As Integer = 63
    Public Const DTXPRF_TOKEN_PLACEMENT As Integer = 64
    Public Const DTXPRF_TOKEN_ACCESS As Integer = 65

    '======================================================================
    ' Methods
    '======================================================================

    Private currentPackageNum As Integer = -1
    ''' <summary>
    ''' All three selection fields start at -1 or an empty string, which lie outside the zero-based
    ''' indexes and real IDs used by the loops in this class.
    ''' </summary>
    Private currentProfileNum As Integer = -1
    Private currentProfileId As String = ""

    '--------------------
    ' Get a reference to
    ' a profile set by
    ' its ID
    '--------------------

    Public Function getProfileById(ByVal profileId As String) As dtxPrfProfile

        ' This blank profile is returned only when no match is found, so callers always receive an
        ' object and need to check its id rather than test for Nothing.
        Dim profileSet As New dtxPrfProfile
        Dim pkgCnt As Integer = 0
        Dim prfCnt As Integer = 0
        ' Packages are searched in collection order and their profiles in order after that. The
        ' first profile with an exactly equal id wins, so a duplicate id in a later package is
        ' never returned.
        For pkgCnt = 0 To packages.count - 1
            For prfCnt = 0 To packages.package(pkgCnt).profiles.count - 1
                If packages.package(pkgCnt).profiles.profile(prfCnt).id = profileId Then
                    Return (packages.package(pkgCnt).profiles.profile(prfCnt))
                End If
            Next
        Next

        Return (profileSet)

    End Function

    ''' <summary>
    ''' These fields also start at -1, outside the zero-based range of every loop in this class, and
    ''' can mark that no item of that kind is current.
    ''' </summary>
    Private currentMaterialNum As Integer = -1
    Private currentPartNum As Integer = -1
    Private currentLodNum As Integer = -1
    Private currentObjectNum As Integer = -1
    Private currentDrawPartNum As Integer = -1
    Private currentToolNum As Integer = -1
    Private currentVertexNum As Integer = -1
    Private currentParameter As String = ""


    '--------------------
    ' Locate the
    ' specified profile
    ' in the profile
    ' index, or return a
    ' cleared item if not
    ' found
    '--------------------

    Public Function locateById( _
        ByVal profileId As String) As dtxPrfProfileIndexItem

        ' The result is a new item that copies Id, setNum and prfNum from the first matching index
        ' entry. The caller therefore does not share the stored entry.
        Dim retval As New dtxPrfProfileIndexItem
        Dim numProfiles As Integer = profileIndex.count
        Dim cnt As Integer = 0
        For cnt = 0 To numProfiles - 1
            If profileIndex.item(cnt).Id = profileId Then
                retval.Id = profileId
                retval.setNum = profileIndex.item(cnt).setNum
                retval.prfNum = profileIndex.item(cnt).prfNum
                Return (retval)
            End If
        Next
        ' If no entry matches, including when the index is empty, the new item is cleared before
        ' it is returned.
        retval.clear()
        Return (retval)

    End Function

    '--------------------
    ' Generate the
    ' complete profile
    ' set library
    '--------------------

    Public Sub loadSets()

        ' Both collections are emptied first, so calling loadSets again rebuilds the library
        ' instead of adding duplicates to it.
        packages.clear()
        profileIndex.clear()

        ' Refresh repaints the status label straight away, so the message appears before the long
        ' loading loop starts.
        common.frm.status.Text = "Loading profile packages..."
        common.frm.status.Refresh()

        ' The folder is created if it is missing, so the GetFiles call below finds an empty folder
        ' instead of failing on a missing path.
        If Not System.IO.Directory.Exists(dtxPath & "profiles") Then
            MkDir(dtxPath & "profiles")
        End If

        ' Because the path ends with a backslash, the FileInfo has an empty file name, and its
        ' Directory is the profiles folder itself rather than its parent.
        Dim profileDir As New System.IO.FileInfo(dtxPath & "profiles\")
        Dim pkgDir As System.IO.DirectoryInfo = profileDir.Directory
        ' This search pattern looks only in the top level of the folder and does not include
        ' subfolders.
        Dim packageFiles As System.IO.FileInfo() = pkgDir.GetFiles("*.dpp")
        Dim packageFilename As System.IO.FileInfo

        ' Every file found is added to the list, so its count sets the progress range, including
        ' any entry that later fails the isPackage test.
        Dim listOfPackages As New dtxprofileFiles
        For Each packageFilename In packageFiles
            Dim fileName As String = packageFilename.Name
            Dim Filepath As String = dtxPath & "profiles\" & fileName
            listOfPackages.addPackage(Filepath, fileName)
        Next

        ' A package that fails to load with an exception is reported, and the later packages
        ' still load.
        Try
            Dim cnt As Integer = 0
            frm.progress.Minimum = 0
            ' The range is zero-based to match cnt. For example, 4 package files give Maximum 3
            ' and values 0 to 3; no package file gives Maximum 0.
            frm.progress.Maximum = Math.Max(listOfPackages.count - 1, 0)
            frm.progress.Value = 0
            frm.progress.Visible = True
            For cnt = 0 To listOfPackages.count - 1
                ' Entries whose isPackage is false are skipped without loading, but the progress
                ' bar still advances for them.
                If listOfPackages.file(cnt).isPackage Then
                    Try
                        loadProfilePackage( _
                            listOfPackages.file(cnt).filename, _
                            listOfPackages.file(cnt).file)
                    Catch ex As Exception
                        ' The message names the file and gives the exception text, then the loop
                        ' continues with the next file.
                        MsgBox("Error loading profile package " & listOfPackages.file(cnt).file & " - " & ex.Message)
                    End Try
                End If
                ' The bar is set after each file is handled. With 4 files it shows 0, 1, 2 and 3,
                ' which reaches the Maximum of 3 on the last file.
                frm.progress.Value = cnt
                frm.progress.Refresh()
                frm.Refresh()
            Next
            ' The bar is reset and hidden and the status text is cleared, so the form returns to
            ' its idle look.
            frm.progress.Value = 0
            frm.progress.Visible = False
            frm.status.Text = ""
            frm.progress.Refresh()
            frm.Refresh()
        Catch
        End Try


    End Sub

    ''' <summary>
    ''' These four String fields start as Nothing rather than an empty string, unlike the selection
    ''' fields above.
    ''' </summary>
    Private currentblock As String
    Private currenttag As String
    Private currentblockParent As String
    Private currentblockParentTag As String

End Class
