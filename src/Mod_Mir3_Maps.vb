' Reads a binary map file into shared module arrays and finds the image files its cells point at.
' LoadMir3Map fills MAPFILEHEADER, a half-size Tile grid and a full-size CELLINFO grid from one
' byte array, and clears the per-file image cache ImgContainer as it goes. Callers then pass a
' cell's file and image index to GetData or GetDataForWil to get a Bitmap, and each of those
' caches the image after its first load. InitMapHeader must run before LoadMir3Map, because the
' header read writes into szDesc. The remaining functions are small path, tick and string helpers.
Imports System.IO
Imports System.Runtime.InteropServices
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
''' <summary>
''' Every member is shared by the whole process, so only one map and one image cache exist at a
''' time.
''' </summary>
Module Mod_Mir3_Maps
Public StopThread As Boolean
#Region "Direct3D"
Public DirectLoad As Boolean

#End Region

#Region "Monitor Memory"
#End Region

#Region "API"
''' <summary>
''' Sequential layout keeps the fields in the order declared, so the structure can be passed ByRef
''' to the native PeekMessage call below.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure MessageStruct
    Dim HWnd As IntPtr

    Dim Msg As Message

    Dim WParam As IntPtr

    Dim LParam As IntPtr

    Dim Time As Integer

    Dim P As System.Drawing.Point
End Structure

''' <summary>
''' The attribute skips the runtime's security stack walk on each call, and the A alias binds the
''' ANSI entry point; the function returns nonzero when a message is available.
''' </summary>
<System.Security.SuppressUnmanagedCodeSecurity()>
Public Declare Function PeekMessage Lib "User32.dll" Alias "PeekMessageA" (ByRef msg As MessageStruct, ByVal hWnd As IntPtr, ByVal messageFilterMin As Integer, ByVal messageFilterMax As Integer, ByVal flags As Integer) As Integer

#End Region

#Region "Data structure"
''' <summary>
''' Holds one map cell as LoadMir3Map unpacks it from a 14-byte record. TopImage and BotImage tell
''' whether wTopImg and wBotImg hold a real index, because the value 65535 in the file leaves them
''' unset. The loader never fills TickCount.
''' </summary>
Public Structure tagCELLINFO
    Dim bFlag As Byte
    Dim bAnimation As Byte
    Dim bAniLastFrame As Byte
    Dim bTopFile As Byte
    Dim bBotFile As Byte
    Dim TopImage As Boolean
    Dim BotImage As Boolean
    Dim wBotImg As UShort
    Dim wTopImg As UShort
    Dim bAniFrame As Byte
    ''' <summary>
    ''' Declared Long but filled from a single byte, so after loading it holds a value from 0 to
    ''' 255.
    ''' </summary>
    Dim bAniTick As Long
    Dim wAniCurrTick As Integer
    Dim TickCount As Long
    Dim bLight As Byte
End Structure

''' <summary>
''' Holds the header values read from fixed offsets 20 to 27 of the file, plus MapLoaded, which
''' becomes True only when a load runs to the end.
''' </summary>
Public Structure tagMAPFILEHEADER
    Dim MapLoaded As Boolean
    ''' <summary>
    ''' InitMapHeader must size this array before loading; the loader fills only its first 19
    ''' elements from the file.
    ''' </summary>
    Dim szDesc() As Byte ' 21
    Dim wAttr As UInteger
    Dim shWidth As Short
    Dim shHeight As Short
    Dim cEventFileIdx As Byte
    Dim cFogColor As Byte
End Structure

''' <summary>
''' One entry of the half-size tile grid. Exists is True only when the file byte differs from 255
''' and the 16-bit index differs from 65535.
''' </summary>
Public Structure tagTILEINFO
    Dim bFileIdx As Byte
    Dim wTileIdx As UInteger
    Dim Exists As Boolean
End Structure

''' <summary>
''' Image cache for one file, indexed by image number; each slot stays Nothing until GetData loads
''' it.
''' </summary>
Public Structure ImageLib
    Dim Image As System.Drawing.Bitmap()
End Structure

Public Structure AsyncL
    Dim Used As Boolean
    Dim TFile As String
    Dim Loading As Boolean
    Dim FileID As Integer
    Dim ImageID As Integer
    Dim Trans As Boolean
End Structure

#End Region

#Region "General Data Variables"
Public MAPFILEHEADER As tagMAPFILEHEADER

''' <summary>
''' Full-size cell grid, indexed (column, row), with bounds one larger than the map in each
''' direction.
''' </summary>
Public CELLINFO(,) As tagCELLINFO

''' <summary>
''' LoadMir3Map allocates it with width*height+2 elements, but nothing in this module writes its
''' entries.
''' </summary>
Public PCellInfo() As tagCELLINFO

''' <summary>
''' Half-size grid built from the first data block of the file, indexed (column, row).
''' </summary>
Public Tile(,) As tagTILEINFO

''' <summary>
''' Holds the whole map file so that each index equals its byte offset in the file; bytes 0 to 18
''' stay zero because the file's first 19 bytes go to szDesc instead.
''' </summary>
Public ByteArray() As Byte
#End Region

#Region "InitializeStructures"
''' <summary>
''' Gives szDesc 21 elements (indices 0 to 20). LoadMir3Map reads into szDesc without sizing it, so
''' this must run first.
''' </summary>
Sub InitMapHeader()
    ReDim MAPFILEHEADER.szDesc(20)
End Sub
#End Region
#Region "Red harta"
Public AsynLoader(0) As AsyncL
''' <summary>
''' Has 74 slots, one for each FileID from 0 to 73 as mapped in GetData; IDs in the gaps, such as 14
''' or 29, have slots but no folder.
''' </summary>
Public ImgContainer(73) As ImageLib
''' <summary>
''' Parses MapFile into MAPFILEHEADER, Tile and CELLINFO, shows header values in Form1.ListBox1 and
''' shows progress in Form1.Label1. It checks Form1.LoadCanceled once per column and leaves through
''' OutOfFunction with MapLoaded still False, so a cancelled or partial load is never marked as
''' loaded.
''' </summary>
Sub LoadMir3Map(ByVal MapFile As String)
    Dim tPosition As Integer
    Dim c As Integer
    Dim tCell As Long
    Dim pos As Integer
    Dim Column As Long
    Dim Row As Long
    Form1.ListBox1.Enabled = False
    Dim tempPos As Long
    Dim NumCells As Long
    Dim StartPos As Long
    Dim fStream As FileStream
    Dim TilePos As Integer
    ' A missing file returns before the header, grids or cache are touched, so the previous map
    ' and its images stay in place.
    If Not File.Exists(MapFile) Then
        Call MsgBox("Error loading map: " & MapFile & vbCrLf & "Map File not exists.", vbCritical)
        Exit Sub
    End If
    ' Cleared first so that readers see the map as not ready while the arrays below are rebuilt.
    MAPFILEHEADER.MapLoaded = False
    Form1.ListBox1.Items.Clear()
    ' Drops every image cached for the previous map; each file's slot restarts with one empty
    ' element, which GetData grows as needed.
    ReDim ImgContainer(73)
    Dim CacheItem As Integer
    For CacheItem = 0 To 73
        ReDim ImgContainer(CacheItem).Image(0)
    Next
    ' The file is opened read-only and closed as soon as both reads finish, so parsing works only
    ' on the in-memory copy.
    fStream = New FileStream(MapFile, FileMode.Open, FileAccess.Read)
    ' Creates Length+1 elements, leaving one spare byte past the end of the file.
    ReDim ByteArray(CInt(fStream.Length))
    ' The first 19 bytes go to szDesc and leave the stream at offset 19. The next read stores the
    ' rest from ByteArray(19) onward, so later code can index ByteArray by file offset.
    fStream.Read(MAPFILEHEADER.szDesc, 0, 19)
    fStream.Read(ByteArray, 19, CInt(fStream.Length - 19))
    fStream.Close()
    ' The header fields sit at offsets 20 to 27: three 16-bit values that MakeUInt16 builds from
    ' byte pairs, followed by two single bytes.
    MAPFILEHEADER.wAttr = MakeUInt16(ByteArray(20), ByteArray(21))
    MAPFILEHEADER.shWidth = MakeUInt16(ByteArray(22), ByteArray(23))
    MAPFILEHEADER.shHeight = MakeUInt16(ByteArray(24), ByteArray(25))
    MAPFILEHEADER.cEventFileIdx = ByteArray(26)
    MAPFILEHEADER.cFogColor = ByteArray(27)
    Form1.ListBox1.Items.Add("Foldier to Use:" & MAPFILEHEADER.wAttr)
    Form1.ListBox1.Items.Add("Width:" & CStr(MAPFILEHEADER.shWidth))
    Form1.ListBox1.Items.Add("Height:" & CStr(MAPFILEHEADER.shHeight))
    Form1.ListBox1.Items.Add("EventFileId:" & MAPFILEHEADER.cEventFileIdx)
    Form1.ListBox1.Items.Add("FogColor:" & MAPFILEHEADER.cFogColor)
    Dim Description As String = ""
    ' Every element of szDesc becomes a character, including elements 19 and 20, which the read
    ' never fills, and any zero padding.
    For CharIndex = 0 To MAPFILEHEADER.szDesc.Length - 1
        Description = Description & Chr(MAPFILEHEADER.szDesc(CharIndex))
    Next
    Form1.ListBox1.Items.Add("Map Descr:" & Description)
    ' Tile records begin right after the header, at offset 28, and take three bytes each.
    TilePos = 28
    'Load File to ByteArray
    tCell = 0
    ' The tile grid has half as many entries as the map in each direction. For example, a 100 by
    ' 80 map uses indices 0 to 49 and 0 to 39, and the ReDim bounds add one spare row and one
    ' spare column.
    ReDim Tile(CInt(MAPFILEHEADER.shWidth / 2), CInt(MAPFILEHEADER.shHeight / 2))
    Form1.Label1.Text = "Loading Map"
    Dim l As Integer
    l = CInt(MAPFILEHEADER.shHeight) * MAPFILEHEADER.shWidth
    For Column = 0 To CInt(MAPFILEHEADER.shWidth / 2) - 1
        ' Checked before each column. Application.DoEvents below lets the form handle the cancel
        ' request while this loop holds the UI thread.
        If Form1.LoadCanceled Then
            Form1.ListBox1.Items.Add("# LOAD CANCELED BY USER #")
            GoTo OutOfFunction
        End If
        c = Column * Row
        Form1.Label1.Text = "Adding to list: " & VB6.Format((c / l) * 100, "0,0") & "%"
        Application.DoEvents()
        ' Rows change fastest, so tiles are stored column by column: entry (Column, Row) starts at
        ' 28 + 3*(Column*(height/2) + Row), with the file byte first and the two index bytes after
        ' it.
        For Row = 0 To CInt(MAPFILEHEADER.shHeight / 2) - 1
            tempPos = ByteArray(TilePos + tCell)
            tPosition = MakeUInt16(ByteArray(TilePos + tCell + 1), ByteArray(TilePos + tCell + 2))
            ' Both markers must be absent for the tile to count. Otherwise the entry keeps Exists
            ' False and zero fields; for example, file byte 255 with index 10 is skipped.
            If Not tempPos = 255 And Not tPosition = 65535 Then
                Tile(Column, Row).bFileIdx = tempPos
                Tile(Column, Row).wTileIdx = tPosition
                Tile(Column, Row).Exists = True
            End If
            ' The offset moves on even for skipped entries, so every record keeps its fixed 3-byte
            ' slot.
            tCell += 3
        Next
    Next
    ' The bounds are one larger than the map in each direction, but the loop fills only 0 to
    ' width-1 and 0 to height-1.
    ReDim CELLINFO(MAPFILEHEADER.shWidth, MAPFILEHEADER.shHeight)
    tCell = 0
    ' Cell records follow the tile block, which takes 3 bytes times (width/2)*(height/2). For a
    ' 100 by 80 map that is 3*2000 = 6000 bytes, so the cells start at offset 6028.
    StartPos = TilePos + 3 * (CInt(MAPFILEHEADER.shWidth) * MAPFILEHEADER.shHeight / 4)
    pos = 0
    NumCells = (CLng(MAPFILEHEADER.shWidth) * CLng(MAPFILEHEADER.shHeight) + 1)
    ' Sized here but not filled by the loop that follows.
    ReDim PCellInfo(NumCells)
    c = 0
    For Column = 0 To MAPFILEHEADER.shWidth - 1
        If Form1.LoadCanceled Then
            Form1.ListBox1.Items.Add("# LOAD CANCELED BY USER #")
            GoTo OutOfFunction
        End If
        c = Column * Row
        Form1.Label1.Text = "Adding to list: " & VB6.Format((c / l) * 100, "0,0") & "%"
        Application.DoEvents()
        ' Uses the same column-major order as the tiles: cell (Column, Row) is the 14-byte record
        ' at StartPos + 14*(Column*height + Row).
        For Row = 0 To MAPFILEHEADER.shHeight - 1
            pos = StartPos + tCell
            ' Record layout: bytes 0 to 2 are flag, animation and last frame; 3 is the top file; 4
            ' is the bottom file; 5 and 6 the bottom image; 7 and 8 the top image; 9 the frame; 10
            ' the tick; 11 and 12 the current tick; 13 the light.
            tempPos = ByteArray(pos)
            CELLINFO(Column, Row).bFlag = tempPos
            tempPos = ByteArray(pos + 1)
            CELLINFO(Column, Row).bAnimation = tempPos
            tempPos = ByteArray(pos + 2)
            CELLINFO(Column, Row).bAniLastFrame = tempPos
            tempPos = ByteArray(pos + 3)
            ' A byte of 255 leaves the file index at its default of 0 from the ReDim instead of
            ' storing the marker.
            If Not tempPos = -1 And Not tempPos = 255 Then CELLINFO(Column, Row).bTopFile = tempPos
            tempPos = ByteArray(pos + 4)
            If Not tempPos = -1 And Not tempPos = 255 Then CELLINFO(Column, Row).bBotFile = tempPos
            tempPos = MakeUInt16(ByteArray(pos + 5), ByteArray(pos + 6))
            ' The value 65535 leaves wBotImg at 0 and BotImage False, so the BotImage flag, not
            ' the index, tells whether the cell has a bottom image.
            If Not tempPos = 65535 Then
                CELLINFO(Column, Row).wBotImg = tempPos
                CELLINFO(Column, Row).BotImage = True
            End If
            ' Handled the same way as the bottom image: 65535 leaves wTopImg at 0 and TopImage
            ' False.
            tempPos = MakeUInt16(ByteArray(pos + 7), ByteArray(pos + 8))
            If Not tempPos = 65535 Then
                CELLINFO(Column, Row).wTopImg = tempPos
                CELLINFO(Column, Row).TopImage = True
            End If
            tempPos = ByteArray(pos + 9)
            CELLINFO(Column, Row).bAniFrame = tempPos
            tempPos = ByteArray(pos + 10)
            CELLINFO(Column, Row).bAniTick = tempPos
            ' The current tick is a 16-bit value built from record bytes 11 and 12.
            tempPos = MakeUInt16(ByteArray(pos + 11), ByteArray(pos + 12))
            CELLINFO(Column, Row).wAniCurrTick = tempPos
            tempPos = ByteArray(pos + 13)
            CELLINFO(Column, Row).bLight = tempPos
            ' Cells whose file sets no animation (0 or 255) get one by lookup: the listed bottom
            ' images from file 12 get animation 5, and the listed ones from file 13 get animation
            ' 6. Each check pairs a different image with its file, so at most one applies; for
            ' example, bBotFile 12 with wBotImg 13496 ends with bAnimation 5. A bottom file of 255
            ' was stored as 0 above, so it never matches.
            If (CELLINFO(Column, Row).bAnimation = 0) Or (CELLINFO(Column, Row).bAnimation = 255) Then
                If (CELLINFO(Column, Row).wBotImg = 13496) And (CELLINFO(Column, Row).bBotFile = 12) Then CELLINFO(Column, Row).bAnimation = 5
                If (CELLINFO(Column, Row).wBotImg = 13523) And (CELLINFO(Column, Row).bBotFile = 12) Then CELLINFO(Column, Row).bAnimation = 5
                If (CELLINFO(Column, Row).wBotImg = 13514) And (CELLINFO(Column, Row).bBotFile = 12) Then CELLINFO(Column, Row).bAnimation = 5
                If (CELLINFO(Column, Row).wBotImg = 13505) And (CELLINFO(Column, Row).bBotFile = 12) Then CELLINFO(Column, Row).bAnimation = 5
                If (CELLINFO(Column, Row).wBotImg = 13478) And (CELLINFO(Column, Row).bBotFile = 12) Then CELLINFO(Column, Row).bAnimation = 5
                If (CELLINFO(Column, Row).wBotImg = 13487) And (CELLINFO(Column, Row).bBotFile = 12) Then CELLINFO(Column, Row).bAnimation = 5
                If (CELLINFO(Column, Row).wBotImg = 24315) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24331) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24339) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24347) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24355) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24371) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24379) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24387) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24395) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24411) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24419) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24451) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24459) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
                If (CELLINFO(Column, Row).wBotImg = 24467) And (CELLINFO(Column, Row).bBotFile = 13) Then CELLINFO(Column, Row).bAnimation = 6
            End If
            ' Always 14, whatever was skipped, so the records stay aligned.
            tCell += 14
        Next
    Next
    ' Resets the view offsets to zero for the new map. Any exception from Viewer is ignored, so
    ' loading still finishes and MapLoaded is set.
    Try
        Viewer.ViewOffsetX = 0
        Viewer.ViewOffsetY = 0
        Viewer.CellOffsetX = 0
        Viewer.CellOffsetY = 0
    Catch ex As Exception
    End Try
    MAPFILEHEADER.MapLoaded = True
' Reached both on normal completion and on cancellation; either way the list is re-enabled and the
' header size is shown, even if the grids were only partly filled.
OutOfFunction:
    Form1.ListBox1.Enabled = True
    Form1.Label1.Text = "Map Size (Width: " & CStr(MAPFILEHEADER.shWidth) & " - Height: " & CStr(MAPFILEHEADER.shHeight) & ")"
End Sub
#End Region

    ''' <summary>
    ''' Builds a relative PNG path from a file index and an image number. FileID picks a base folder
    ''' in blocks of 15 (0 to 13 Data, 15 to 28 Wood, 30 to 43 Sand, 45 to 58 Snow, 60 to 73
    ''' Forest), and its position inside the block picks the subfolder. IDs with no case, such as 14
    ''' or 74, leave both parts empty, so the result is just the padded number followed by .png.
    ''' </summary>
    Function GetDataPath(ByVal FileID As Integer, ByVal ImageID As Integer) As String
        Dim Pathz As String = ""
        Dim FileName As String = ""
        Select Case FileID
            'Data folder mm
            Case 0 : Pathz = "Data\" : FileName = "tilesc\"
            Case 1 : Pathz = "Data\" : FileName = "tiles30c\"
            Case 2 : Pathz = "Data\" : FileName = "Tiles5c\"
            Case 3 : Pathz = "Data\" : FileName = "smtilesc\"
            Case 4 : Pathz = "Data\" : FileName = "housesc\"
            Case 5 : Pathz = "Data\" : FileName = "cliffsc\"
            Case 6 : Pathz = "Data\" : FileName = "dungeonsc\"
            Case 7 : Pathz = "Data\" : FileName = "innersc\"
            Case 8 : Pathz = "Data\" : FileName = "furnituresc\"
            Case 9 : Pathz = "Data\" : FileName = "wallsc\"
            Case 10 : Pathz = "Data\" : FileName = "smobjectsc\"
            Case 11 : Pathz = "Data\" : FileName = "animationsc\"
            Case 12 : Pathz = "Data\" : FileName = "object1c\"
            Case 13 : Pathz = "Data\" : FileName = "object2c\"
                '<Wood folder> 
            Case 15 : Pathz = "Data\Wood\" : FileName = "tilesc\"
            Case 16 : Pathz = "Data\Wood\" : FileName = "tiles30c\"
            Case 17 : Pathz = "Data\Wood\" : FileName = "Tiles5c\"
            Case 18 : Pathz = "Data\Wood\" : FileName = "smtilesc\"
            Case 19 : Pathz = "Data\Wood\" : FileName = "housesc\"
            Case 20 : Pathz = "Data\Wood\" : FileName = "cliffsc\"
            Case 21 : Pathz = "Data\Wood\" : FileName = "dungeonsc\"
            Case 22 : Pathz = "Data\Wood\" : FileName = "innersc\"
            Case 23 : Pathz = "Data\Wood\" : FileName = "furnituresc\"
            Case 24 : Pathz = "Data\Wood\" : FileName = "wallsc\"
            Case 25 : Pathz = "Data\Wood\" : FileName = "smobjectsc\"
            Case 26 : Pathz = "Data\Wood\" : FileName = "animationsc\"
            Case 27 : Pathz = "Data\Wood\" : FileName = "object1c\"
            Case 28 : Pathz = "Data\Wood\" : FileName = "object2c\"
                '</Wood folder>
                '<Sand folder>
            Case 30 : Pathz = "Data\Sand\" : FileName = "tilesc\"
            Case 31 : Pathz = "Data\Sand\" : FileName = "tiles30c\"
            Case 32 : Pathz = "Data\Sand\" : FileName = "Tiles5c\"
            Case 33 : Pathz = "Data\Sand\" : FileName = "smtilesc\"
            Case 34 : Pathz = "Data\Sand\" : FileName = "housesc\"
            Case 35 : Pathz = "Data\Sand\" : FileName = "cliffsc\"
            Case 36 : Pathz = "Data\Sand\" : FileName = "dungeonsc\"
            Case 37 : Pathz = "Data\Sand\" : FileName = "innersc\"
            Case 38 : Pathz = "Data\Sand\" : FileName = "furnituresc\"
            Case 39 : Pathz = "Data\Sand\" : FileName = "wallsc\"
            Case 40 : Pathz = "Data\Sand\" : FileName = "smobjectsc\"
            Case 41 : Pathz = "Data\Sand\" : FileName = "animationsc\"
            Case 42 : Pathz = "Data\Sand\" : FileName = "object1c\"
            Case 43 : Pathz = "Data\Sand\" : FileName = "object2c\"
                '</Sand folder>
            Case 45 : Pathz = "Data\Snow\" : FileName = "tilesc\"
            Case 46 : Pathz = "Data\Snow\" : FileName = "tiles30c\"
            Case 47 : Pathz = "Data\Snow\" : FileName = "Tiles5c\"
            Case 48 : Pathz = "Data\Snow\" : FileName = "smtilesc\"
            Case 49 : Pathz = "Data\Snow\" : FileName = "housesc\"
            Case 50 : Pathz = "Data\Snow\" : FileName = "cliffsc\"
            Case 51 : Pathz = "Data\Snow\" : FileName = "dungeonsc\"
            Case 52 : Pathz = "Data\Snow\" : FileName = "innersc\"
            Case 53 : Pathz = "Data\Snow\" : FileName = "furnituresc\"
            Case 54 : Pathz = "Data\Snow\" : FileName = "wallsc\"
            Case 55 : Pathz = "Data\Snow\" : FileName = "smobjectsc\"
            Case 56 : Pathz = "Data\Snow\" : FileName = "animationsc\"
            Case 57 : Pathz = "Data\Snow\" : FileName = "object1c\"
            Case 58 : Pathz = "Data\Snow\" : FileName = "object2c\"
                '<Forest>4
            Case 60 : Pathz = "Data\Forest\" : FileName = "tilesc\"
            Case 61 : Pathz = "Data\Forest\" : FileName = "tiles30c\"
            Case 62 : Pathz = "Data\Forest\" : FileName = "Tiles5c\"
            Case 63 : Pathz = "Data\Forest\" : FileName = "smtilesc\"
            Case 64 : Pathz = "Data\Forest\" : FileName = "housesc\"
            Case 65 : Pathz = "Data\Forest\" : FileName = "cliffsc\"
            Case 66 : Pathz = "Data\Forest\" : FileName = "dungeonsc\"
            Case 67 : Pathz = "Data\Forest\" : FileName = "innersc\"
            Case 68 : Pathz = "Data\Forest\" : FileName = "furnituresc\"
            Case 69 : Pathz = "Data\Forest\" : FileName = "wallsc\"
            Case 70 : Pathz = "Data\Forest\" : FileName = "smobjectsc\"
            Case 71 : Pathz = "Data\Forest\" : FileName = "animationsc\"
            Case 72 : Pathz = "Data\Forest\" : FileName = "object1c\"
            Case 73 : Pathz = "Data\Forest\" : FileName = "object2c\"
        End Select
        Dim ImageIDTXT As String
        ' Pads the number to five digits. For example, ImageID 42 gives 00042, so FileID 16 with
        ' ImageID 42 gives Data\Wood\tiles30c\00042.png.
        ImageIDTXT = VB6.Format(ImageID.ToString, "00000")
        Dim FullPath As String = Pathz & FileName & ImageIDTXT & ".png"
        Return FullPath
    End Function
    ''' <summary>
    ''' Returns the folder of the running executable. The .wil helpers put it in front of their
    ''' paths, while the .png helpers use paths relative to the current directory.
    ''' </summary>
    Function AppPath() As String
        Return My.Application.Info.DirectoryPath
    End Function
#Region "Red harta2"
    ''' <summary>
    ''' Returns the PNG for (FileID, ImageID) from ImgContainer, using the same folder table as
    ''' GetDataPath, and loads and caches it on the first request. A missing file returns Nothing
    ''' and is not cached, so it is looked up again on every call. FileID must be within 0 to 73,
    ''' the bounds of ImgContainer.
    ''' </summary>
    Function GetData(ByVal FileID As Integer, ByVal ImageID As Integer, Optional ByVal Trans As Boolean = False) As System.Drawing.Image
        Dim Pathz As String = ""
        Dim FileName As String = ""
        Select Case FileID
            'Data folder mm
            Case 0 : Pathz = "Data\" : FileName = "tilesc\"
            Case 1 : Pathz = "Data\" : FileName = "tiles30c\"
            Case 2 : Pathz = "Data\" : FileName = "Tiles5c\"
            Case 3 : Pathz = "Data\" : FileName = "smtilesc\"
            Case 4 : Pathz = "Data\" : FileName = "housesc\"
            Case 5 : Pathz = "Data\" : FileName = "cliffsc\"
            Case 6 : Pathz = "Data\" : FileName = "dungeonsc\"
            Case 7 : Pathz = "Data\" : FileName = "innersc\"
            Case 8 : Pathz = "Data\" : FileName = "furnituresc\"
            Case 9 : Pathz = "Data\" : FileName = "wallsc\"
            Case 10 : Pathz = "Data\" : FileName = "smobjectsc\"
            Case 11 : Pathz = "Data\" : FileName = "animationsc\"
            Case 12 : Pathz = "Data\" : FileName = "object1c\"
            Case 13 : Pathz = "Data\" : FileName = "object2c\"
                '<Wood folder> 
            Case 15 : Pathz = "Data\Wood\" : FileName = "tilesc\"
            Case 16 : Pathz = "Data\Wood\" : FileName = "tiles30c\"
            Case 17 : Pathz = "Data\Wood\" : FileName = "Tiles5c\"
            Case 18 : Pathz = "Data\Wood\" : FileName = "smtilesc\"
            Case 19 : Pathz = "Data\Wood\" : FileName = "housesc\"
            Case 20 : Pathz = "Data\Wood\" : FileName = "cliffsc\"
            Case 21 : Pathz = "Data\Wood\" : FileName = "dungeonsc\"
            Case 22 : Pathz = "Data\Wood\" : FileName = "innersc\"
            Case 23 : Pathz = "Data\Wood\" : FileName = "furnituresc\"
            Case 24 : Pathz = "Data\Wood\" : FileName = "wallsc\"
            Case 25 : Pathz = "Data\Wood\" : FileName = "smobjectsc\"
            Case 26 : Pathz = "Data\Wood\" : FileName = "animationsc\"
            Case 27 : Pathz = "Data\Wood\" : FileName = "object1c\"
            Case 28 : Pathz = "Data\Wood\" : FileName = "object2c\"
                '</Wood folder>
                '<Sand folder>
            Case 30 : Pathz = "Data\Sand\" : FileName = "tilesc\"
            Case 31 : Pathz = "Data\Sand\" : FileName = "tiles30c\"
            Case 32 : Pathz = "Data\Sand\" : FileName = "Tiles5c\"
            Case 33 : Pathz = "Data\Sand\" : FileName = "smtilesc\"
            Case 34 : Pathz = "Data\Sand\" : FileName = "housesc\"
            Case 35 : Pathz = "Data\Sand\" : FileName = "cliffsc\"
            Case 36 : Pathz = "Data\Sand\" : FileName = "dungeonsc\"
            Case 37 : Pathz = "Data\Sand\" : FileName = "innersc\"
            Case 38 : Pathz = "Data\Sand\" : FileName = "furnituresc\"
            Case 39 : Pathz = "Data\Sand\" : FileName = "wallsc\"
            Case 40 : Pathz = "Data\Sand\" : FileName = "smobjectsc\"
            Case 41 : Pathz = "Data\Sand\" : FileName = "animationsc\"
            Case 42 : Pathz = "Data\Sand\" : FileName = "object1c\"
            Case 43 : Pathz = "Data\Sand\" : FileName = "object2c\"
                '</Sand folder>
            Case 45 : Pathz = "Data\Snow\" : FileName = "tilesc\"
            Case 46 : Pathz = "Data\Snow\" : FileName = "tiles30c\"
            Case 47 : Pathz = "Data\Snow\" : FileName = "Tiles5c\"
            Case 48 : Pathz = "Data\Snow\" : FileName = "smtilesc\"
            Case 49 : Pathz = "Data\Snow\" : FileName = "housesc\"
            Case 50 : Pathz = "Data\Snow\" : FileName = "cliffsc\"
            Case 51 : Pathz = "Data\Snow\" : FileName = "dungeonsc\"
            Case 52 : Pathz = "Data\Snow\" : FileName = "innersc\"
            Case 53 : Pathz = "Data\Snow\" : FileName = "furnituresc\"
            Case 54 : Pathz = "Data\Snow\" : FileName = "wallsc\"
            Case 55 : Pathz = "Data\Snow\" : FileName = "smobjectsc\"
            Case 56 : Pathz = "Data\Snow\" : FileName = "animationsc\"
            Case 57 : Pathz = "Data\Snow\" : FileName = "object1c\"
            Case 58 : Pathz = "Data\Snow\" : FileName = "object2c\"
                '<Forest>4
            Case 60 : Pathz = "Data\Forest\" : FileName = "tilesc\"
            Case 61 : Pathz = "Data\Forest\" : FileName = "tiles30c\"
            Case 62 : Pathz = "Data\Forest\" : FileName = "Tiles5c\"
            Case 63 : Pathz = "Data\Forest\" : FileName = "smtilesc\"
            Case 64 : Pathz = "Data\Forest\" : FileName = "housesc\"
            Case 65 : Pathz = "Data\Forest\" : FileName = "cliffsc\"
            Case 66 : Pathz = "Data\Forest\" : FileName = "dungeonsc\"
            Case 67 : Pathz = "Data\Forest\" : FileName = "innersc\"
            Case 68 : Pathz = "Data\Forest\" : FileName = "furnituresc\"
            Case 69 : Pathz = "Data\Forest\" : FileName = "wallsc\"
            Case 70 : Pathz = "Data\Forest\" : FileName = "smobjectsc\"
            Case 71 : Pathz = "Data\Forest\" : FileName = "animationsc\"
            Case 72 : Pathz = "Data\Forest\" : FileName = "object1c\"
            Case 73 : Pathz = "Data\Forest\" : FileName = "object2c\"
        End Select
        ' Grows this file's cache far enough to hold ImageID and keeps the earlier entries; for
        ' example, a one-slot array becomes 501 slots for ImageID 500.
        If ImgContainer(FileID).Image.Length - 1 < ImageID Then ReDim Preserve ImgContainer(FileID).Image(ImageID)
        If ImgContainer(FileID).Image(ImageID) Is Nothing Then
            Dim ImageIDTXT As String
            ImageIDTXT = VB6.Format(ImageID.ToString, "00000")
            Dim FullPath As String = Pathz & FileName & ImageIDTXT & ".png"
            If File.Exists(FullPath) Then
                ' A Bitmap built from a path keeps that file open for as long as the bitmap lives,
                ' and the cache keeps it alive until the next map load.
                Dim ImgLoad As New Bitmap(FullPath)
                ' Pixels equal to fully transparent black become transparent. Because the result
                ' is cached, Trans matters only on the first call for a given image.
                If Trans Then
                    Dim xColour As Color
                    xColour = Color.FromArgb(0, 0, 0, 0)
                    ImgLoad.MakeTransparent(xColour)
                End If
                ImgContainer(FileID).Image(ImageID) = ImgLoad
                Return ImgLoad
            Else
                Return Nothing
            End If
        Else
            Return ImgContainer(FileID).Image(ImageID)
        End If
    End Function
#End Region
#Region "De pe wil"
    ''' <summary>
    ''' Does the same lookup as GetData but reads packed .wil files through WilLoader, whose
    ''' per-file header and image entries hold all the state. On first use the header is loaded from
    ''' the matching .wix index file; images are then fetched with LoadWilImage and stored back in
    ''' the header entry. It returns Nothing when the index or data file is missing, when ImageID is
    ''' past the end of the index, or when the entry has no image.
    ''' </summary>
    Function GetDataForWil(ByVal FileID As Integer, ByVal ImageID As Integer, Optional ByVal Trans As Boolean = False) As System.Drawing.Image
        Dim Pathz As String = ""
        Dim FileName As String = ""
        Select Case FileID
            'Data folder mm
            Case 0 : Pathz = "Data\" : FileName = "tilesc.wil"
            Case 1 : Pathz = "Data\" : FileName = "tiles30c.wil"
            Case 2 : Pathz = "Data\" : FileName = "Tiles5c.wil"
            Case 3 : Pathz = "Data\" : FileName = "smtilesc.wil"
            Case 4 : Pathz = "Data\" : FileName = "housesc.wil"
            Case 5 : Pathz = "Data\" : FileName = "cliffsc.wil"
            Case 6 : Pathz = "Data\" : FileName = "dungeonsc.wil"
            Case 7 : Pathz = "Data\" : FileName = "innersc.wil"
            Case 8 : Pathz = "Data\" : FileName = "furnituresc.wil"
            Case 9 : Pathz = "Data\" : FileName = "wallsc.wil"
            Case 10 : Pathz = "Data\" : FileName = "smobjectsc.wil"
            Case 11 : Pathz = "Data\" : FileName = "animationsc.wil"
            Case 12 : Pathz = "Data\" : FileName = "object1c.wil"
            Case 13 : Pathz = "Data\" : FileName = "object2c.wil"
                '<Wood folder> 
            Case 15 : Pathz = "Data\Wood\" : FileName = "tilesc.wil"
            Case 16 : Pathz = "Data\Wood\" : FileName = "tiles30c.wil"
            Case 17 : Pathz = "Data\Wood\" : FileName = "Tiles5c.wil"
            Case 18 : Pathz = "Data\Wood\" : FileName = "smtilesc.wil"
            Case 19 : Pathz = "Data\Wood\" : FileName = "housesc.wil"
            Case 20 : Pathz = "Data\Wood\" : FileName = "cliffsc.wil"
            Case 21 : Pathz = "Data\Wood\" : FileName = "dungeonsc.wil"
            Case 22 : Pathz = "Data\Wood\" : FileName = "innersc.wil"
            Case 23 : Pathz = "Data\Wood\" : FileName = "furnituresc.wil"
            Case 24 : Pathz = "Data\Wood\" : FileName = "wallsc.wil"
            Case 25 : Pathz = "Data\Wood\" : FileName = "smobjectsc.wil"
            Case 26 : Pathz = "Data\Wood\" : FileName = "animationsc.wil"
            Case 27 : Pathz = "Data\Wood\" : FileName = "object1c.wil"
            Case 28 : Pathz = "Data\Wood\" : FileName = "object2c.wil"
                '</Wood folder>
                '<Sand folder>
            Case 30 : Pathz = "Data\Sand\" : FileName = "tilesc.wil"
            Case 31 : Pathz = "Data\Sand\" : FileName = "tiles30c.wil"
            Case 32 : Pathz = "Data\Sand\" : FileName = "Tiles5c.wil"
            Case 33 : Pathz = "Data\Sand\" : FileName = "smtilesc.wil"
            Case 34 : Pathz = "Data\Sand\" : FileName = "housesc.wil"
            Case 35 : Pathz = "Data\Sand\" : FileName = "cliffsc.wil"
            Case 36 : Pathz = "Data\Sand\" : FileName = "dungeonsc.wil"
            Case 37 : Pathz = "Data\Sand\" : FileName = "innersc.wil"
            Case 38 : Pathz = "Data\Sand\" : FileName = "furnituresc.wil"
            Case 39 : Pathz = "Data\Sand\" : FileName = "wallsc.wil"
            Case 40 : Pathz = "Data\Sand\" : FileName = "smobjectsc.wil"
            Case 41 : Pathz = "Data\Sand\" : FileName = "animationsc.wil"
            Case 42 : Pathz = "Data\Sand\" : FileName = "object1c.wil"
            Case 43 : Pathz = "Data\Sand\" : FileName = "object2c.wil"
                '</Sand folder>
            Case 45 : Pathz = "Data\Snow\" : FileName = "tilesc.wil"
            Case 46 : Pathz = "Data\Snow\" : FileName = "tiles30c.wil"
            Case 47 : Pathz = "Data\Snow\" : FileName = "Tiles5c.wil"
            Case 48 : Pathz = "Data\Snow\" : FileName = "smtilesc.wil"
            Case 49 : Pathz = "Data\Snow\" : FileName = "housesc.wil"
            Case 50 : Pathz = "Data\Snow\" : FileName = "cliffsc.wil"
            Case 51 : Pathz = "Data\Snow\" : FileName = "dungeonsc.wil"
            Case 52 : Pathz = "Data\Snow\" : FileName = "innersc.wil"
            Case 53 : Pathz = "Data\Snow\" : FileName = "furnituresc.wil"
            Case 54 : Pathz = "Data\Snow\" : FileName = "wallsc.wil"
            Case 55 : Pathz = "Data\Snow\" : FileName = "smobjectsc.wil"
            Case 56 : Pathz = "Data\Snow\" : FileName = "animationsc.wil"
            Case 57 : Pathz = "Data\Snow\" : FileName = "object1c.wil"
            Case 58 : Pathz = "Data\Snow\" : FileName = "object2c.wil"
                '<Forest>4
            Case 60 : Pathz = "Data\Forest\" : FileName = "tilesc.wil"
            Case 61 : Pathz = "Data\Forest\" : FileName = "tiles30c.wil"
            Case 62 : Pathz = "Data\Forest\" : FileName = "Tiles5c.wil"
            Case 63 : Pathz = "Data\Forest\" : FileName = "smtilesc.wil"
            Case 64 : Pathz = "Data\Forest\" : FileName = "housesc.wil"
            Case 65 : Pathz = "Data\Forest\" : FileName = "cliffsc.wil"
            Case 66 : Pathz = "Data\Forest\" : FileName = "dungeonsc.wil"
            Case 67 : Pathz = "Data\Forest\" : FileName = "innersc.wil"
            Case 68 : Pathz = "Data\Forest\" : FileName = "furnituresc.wil"
            Case 69 : Pathz = "Data\Forest\" : FileName = "wallsc.wil"
            Case 70 : Pathz = "Data\Forest\" : FileName = "smobjectsc.wil"
            Case 71 : Pathz = "Data\Forest\" : FileName = "animationsc.wil"
            Case 72 : Pathz = "Data\Forest\" : FileName = "object1c.wil"
            Case 73 : Pathz = "Data\Forest\" : FileName = "object2c.wil"
        End Select

        ' Absolute path; for example, FileID 30 gives the application folder followed by
        ' \Data\Sand\tilesc.wil.
        Dim FileFullPath As String = AppPath() & "\" & Pathz & FileName
        ' A header with no entries counts as not loaded, so it is loaded again on the next call.
        If WilLoader.WilHeader(FileID).Lib_Info Is Nothing OrElse WilLoader.WilHeader(FileID).Total_Index = 0 Then
            ' Replaces the last three characters with wix, so ...\tilesc.wil becomes
            ' ...\tilesc.wix; this depends on every mapped name ending in wil.
            If File.Exists(Mid$(FileFullPath, 1, Len(FileFullPath) - 3) & "wix") Then
                WilLoader.LoadWixType2(Mid$(FileFullPath, 1, Len(FileFullPath) - 3) & "wix", FileID)
            Else
                Return Nothing
            End If
        End If
        ' Any ImageID past the last index entry returns Nothing before the entry is read.
        If ImageID > WilLoader.WilHeader(FileID).Lib_Info.Length - 1 Then Return Nothing
        ' Handles three cases: the image is already cached, the image is listed but not yet
        ' loaded, or the entry has no image.
        If WilLoader.WilHeader(FileID).Lib_Info(ImageID).HaveImage And Not WilLoader.WilHeader(FileID).Lib_Info(ImageID).Image Is Nothing Then
            Return WilLoader.WilHeader(FileID).Lib_Info(ImageID).Image
        ElseIf WilLoader.WilHeader(FileID).Lib_Info(ImageID).HaveImage And WilLoader.WilHeader(FileID).Lib_Info(ImageID).Image Is Nothing Then
            If File.Exists(FileFullPath) Then
                Dim NewImage As Bitmap = WilLoader.LoadWilImage(FileFullPath, FileID, ImageID)
                ' Trans counts only on this first load; later calls return the cached image as it
                ' was made here. It is stored only once made, as another thread may draw it then.
                If Trans And Not NewImage Is Nothing Then
                    NewImage.MakeTransparent(Color.FromArgb(0, 0, 0, 0))
                End If
                WilLoader.WilHeader(FileID).Lib_Info(ImageID).Image = NewImage
                Return NewImage
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function
#End Region
    ''' <summary>
    ''' Returns the absolute .wil path for FileID using the same table as GetDataForWil, without
    ''' touching any cache or checking that the file exists.
    ''' </summary>
    Function GetDataString(ByVal FileID As Integer, ByVal ImageID As Integer, Optional ByVal Trans As Boolean = False) As String
        Dim Pathz As String = ""
        Dim FileName As String = ""
        Select Case FileID
            'Data folder mm
            Case 0 : Pathz = "Data\" : FileName = "tilesc.wil"
            Case 1 : Pathz = "Data\" : FileName = "tiles30c.wil"
            Case 2 : Pathz = "Data\" : FileName = "Tiles5c.wil"
            Case 3 : Pathz = "Data\" : FileName = "smtilesc.wil"
            Case 4 : Pathz = "Data\" : FileName = "housesc.wil"
            Case 5 : Pathz = "Data\" : FileName = "cliffsc.wil"
            Case 6 : Pathz = "Data\" : FileName = "dungeonsc.wil"
            Case 7 : Pathz = "Data\" : FileName = "innersc.wil"
            Case 8 : Pathz = "Data\" : FileName = "furnituresc.wil"
            Case 9 : Pathz = "Data\" : FileName = "wallsc.wil"
            Case 10 : Pathz = "Data\" : FileName = "smobjectsc.wil"
            Case 11 : Pathz = "Data\" : FileName = "animationsc.wil"
            Case 12 : Pathz = "Data\" : FileName = "object1c.wil"
            Case 13 : Pathz = "Data\" : FileName = "object2c.wil"
                '<Wood folder> 
            Case 15 : Pathz = "Data\Wood\" : FileName = "tilesc.wil"
            Case 16 : Pathz = "Data\Wood\" : FileName = "tiles30c.wil"
            Case 17 : Pathz = "Data\Wood\" : FileName = "Tiles5c.wil"
            Case 18 : Pathz = "Data\Wood\" : FileName = "smtilesc.wil"
            Case 19 : Pathz = "Data\Wood\" : FileName = "housesc.wil"
            Case 20 : Pathz = "Data\Wood\" : FileName = "cliffsc.wil"
            Case 21 : Pathz = "Data\Wood\" : FileName = "dungeonsc.wil"
            Case 22 : Pathz = "Data\Wood\" : FileName = "innersc.wil"
            Case 23 : Pathz = "Data\Wood\" : FileName = "furnituresc.wil"
            Case 24 : Pathz = "Data\Wood\" : FileName = "wallsc.wil"
            Case 25 : Pathz = "Data\Wood\" : FileName = "smobjectsc.wil"
            Case 26 : Pathz = "Data\Wood\" : FileName = "animationsc.wil"
            Case 27 : Pathz = "Data\Wood\" : FileName = "object1c.wil"
            Case 28 : Pathz = "Data\Wood\" : FileName = "object2c.wil"
                '</Wood folder>
                '<Sand folder>
            Case 30 : Pathz = "Data\Sand\" : FileName = "tilesc.wil"
            Case 31 : Pathz = "Data\Sand\" : FileName = "tiles30c.wil"
            Case 32 : Pathz = "Data\Sand\" : FileName = "Tiles5c.wil"
            Case 33 : Pathz = "Data\Sand\" : FileName = "smtilesc.wil"
            Case 34 : Pathz = "Data\Sand\" : FileName = "housesc.wil"
            Case 35 : Pathz = "Data\Sand\" : FileName = "cliffsc.wil"
            Case 36 : Pathz = "Data\Sand\" : FileName = "dungeonsc.wil"
            Case 37 : Pathz = "Data\Sand\" : FileName = "innersc.wil"
            Case 38 : Pathz = "Data\Sand\" : FileName = "furnituresc.wil"
            Case 39 : Pathz = "Data\Sand\" : FileName = "wallsc.wil"
            Case 40 : Pathz = "Data\Sand\" : FileName = "smobjectsc.wil"
            Case 41 : Pathz = "Data\Sand\" : FileName = "animationsc.wil"
            Case 42 : Pathz = "Data\Sand\" : FileName = "object1c.wil"
            Case 43 : Pathz = "Data\Sand\" : FileName = "object2c.wil"
                '</Sand folder>
            Case 45 : Pathz = "Data\Snow\" : FileName = "tilesc.wil"
            Case 46 : Pathz = "Data\Snow\" : FileName = "tiles30c.wil"
            Case 47 : Pathz = "Data\Snow\" : FileName = "Tiles5c.wil"
            Case 48 : Pathz = "Data\Snow\" : FileName = "smtilesc.wil"
            Case 49 : Pathz = "Data\Snow\" : FileName = "housesc.wil"
            Case 50 : Pathz = "Data\Snow\" : FileName = "cliffsc.wil"
            Case 51 : Pathz = "Data\Snow\" : FileName = "dungeonsc.wil"
            Case 52 : Pathz = "Data\Snow\" : FileName = "innersc.wil"
            Case 53 : Pathz = "Data\Snow\" : FileName = "furnituresc.wil"
            Case 54 : Pathz = "Data\Snow\" : FileName = "wallsc.wil"
            Case 55 : Pathz = "Data\Snow\" : FileName = "smobjectsc.wil"
            Case 56 : Pathz = "Data\Snow\" : FileName = "animationsc.wil"
            Case 57 : Pathz = "Data\Snow\" : FileName = "object1c.wil"
            Case 58 : Pathz = "Data\Snow\" : FileName = "object2c.wil"
                '<Forest>4
            Case 60 : Pathz = "Data\Forest\" : FileName = "tilesc.wil"
            Case 61 : Pathz = "Data\Forest\" : FileName = "tiles30c.wil"
            Case 62 : Pathz = "Data\Forest\" : FileName = "Tiles5c.wil"
            Case 63 : Pathz = "Data\Forest\" : FileName = "smtilesc.wil"
            Case 64 : Pathz = "Data\Forest\" : FileName = "housesc.wil"
            Case 65 : Pathz = "Data\Forest\" : FileName = "cliffsc.wil"
            Case 66 : Pathz = "Data\Forest\" : FileName = "dungeonsc.wil"
            Case 67 : Pathz = "Data\Forest\" : FileName = "innersc.wil"
            Case 68 : Pathz = "Data\Forest\" : FileName = "furnituresc.wil"
            Case 69 : Pathz = "Data\Forest\" : FileName = "wallsc.wil"
            Case 70 : Pathz = "Data\Forest\" : FileName = "smobjectsc.wil"
            Case 71 : Pathz = "Data\Forest\" : FileName = "animationsc.wil"
            Case 72 : Pathz = "Data\Forest\" : FileName = "object1c.wil"
            Case 73 : Pathz = "Data\Forest\" : FileName = "object2c.wil"
        End Select

        Dim FileFullPath As String = AppPath() & "\" & Pathz & FileName
        Return FileFullPath
    End Function

    ''' <summary>
    ''' Returns everything up to and including the last backslash; for example, C:\Maps\a.wil gives
    ''' C:\Maps\. With no backslash, LastIndexOfAny returns -1, adding 1 makes it 0, and the result
    ''' is an empty string.
    ''' </summary>
    Function FolderFromFileName(ByVal FileFullPath As String) As String
        Dim lngPosition As Integer
        ' This internal function extracts the FolderName 
        ' String from the FileFullPath string.
        lngPosition = FileFullPath.LastIndexOfAny("\")
        ' Increment position by one to include the backslash.
        lngPosition = lngPosition + 1
        ' Obtain the folder name.
        Return FileFullPath.Substring(0, lngPosition)
    End Function

    ''' <summary>
    ''' DateTime ticks count 100-nanosecond units, so dropping the last four decimal digits divides
    ''' by 10,000 and gives whole milliseconds since DateTime.MinValue. The digit count comes from a
    ''' second DateTime.Now call, and the string is converted to Long on return.
    ''' </summary>
    Function GetTickMS() As Long
        Dim a1 As DateTime
        Dim CC As String
        a1 = DateTime.Now
        CC = Mid(CStr(a1.Ticks), 1, Len(CStr(DateTime.Now.Ticks)) - 4)
        Return CC
    End Function
    Function GetTok(ByVal Data As String, ByVal I As Integer, ByVal Delim As String) As String
        On Error GoTo ErrHand
        Dim UpperBd
        Dim Temp() As String
        Temp = Split(Data, Delim)
        UpperBd = UBound(Temp)
        ' Temporary value only; each branch below replaces it.
        GetTok = UpperBd
        If I < (UpperBd + 1) Then
            GetTok = Temp(I)
        Else
            GetTok = "-1"
        End If
        Erase Temp
        Exit Function
ErrHand:
        GetTok = "-1"
    End Function
    ''' <summary>
    ''' Copies Length+1 bytes starting at Position into a new array of Length+1 elements; for
    ''' example, {10,20,30,40} with Position 1 and Length 2 gives {20,30,40}. A Position past the
    ''' end returns an all-zero array. The copy is not clipped, so Position+Length must stay within
    ''' Array.
    ''' </summary>
    Private Function MoveArray(ByVal Array() As Byte, ByVal Position As Integer, ByVal Length As Integer) As Byte()
        Dim cSrc As Integer
        Dim cDst As Integer
        Dim Temp() As Byte
        ReDim Temp(Length)
        If Position <= Array.Length - 1 Then
            For cSrc = Position To Position + Length
                Temp(cDst) = Array(cSrc)
                cDst += 1
            Next
        End If
        Return Temp
    End Function
End Module
