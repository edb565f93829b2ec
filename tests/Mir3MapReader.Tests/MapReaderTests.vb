Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests map loading into the header, list box, tiles and cells; cancelling; decoding .wil images
''' of both library types; reading indexes at Form1's start; the word helpers; and choosing an image
''' in Form1. Each test writes its input with the TestData helpers, either to a temp file or to the
''' Data folder beside the program, and Dispose deletes both. The tests share module state
''' (MAPFILEHEADER, WilHeader, Tile, CELLINFO, the default Form1), so the assembly attribute stops
''' them running in parallel.
''' </summary>
Public Class MapReaderTests
    Implements IDisposable

    Private ReadOnly MapFile As String = Path.Combine(Path.GetTempPath(), "mapreader-test.map")
    ''' <summary>
    ''' The default instance from My.Forms; Dispose sets it to Nothing, so the next test gets a new
    ''' Form1.
    ''' </summary>
    Private ReadOnly Main As Form1 = Mir3_Map_Reader.My.MyProject.Forms.Form1

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(MapFile)
        If Directory.Exists(DataFolder()) Then Directory.Delete(DataFolder(), True)
        Mir3_Map_Reader.My.MyProject.Forms.Form1 = Nothing
    End Sub

    <Fact>
    Sub LoadMir3MapFillsHeaderLinesTilesAndCells()
        ' Resets the module's header, which otherwise keeps whatever an earlier test loaded.
        InitMapHeader()
        Dim Map As Byte() = NewMap(4, 4)
        ' Tile (1, 0) of a 4 x 4 map sits at 28 + 3 x (1 x 2 + 0) = 34.
        SetTile(Map, 4, 1, 0, 5, 300)
        SetCell(Map, 4, 4, 2, 3, 0, 6, 700, 4, 800)
        Dim Pos As Integer = CellPos(4, 4, 2, 3)
        ' Fills the bytes SetCell leaves empty. Pos is 28 + 12 tile bytes + 14 x (2 x 4 + 3) =
        ' 194. Byte 0 is bFlag, 2 bAniLastFrame, 9 bAniFrame, 10 bAniTick, 11 and 12 wAniCurrTick,
        ' and 13 bLight, in the order the cell assertion reads them back.
        Map(Pos) = 1 : Map(Pos + 2) = 3 : Map(Pos + 9) = 2 : Map(Pos + 10) = 9 : Put16(Map, Pos + 11, 1234) : Map(Pos + 13) = 7
        SetCell(Map, 4, 4, 1, 2, 0, 12, 13496, 255, 65535)
        File.WriteAllBytes(MapFile, Map)

        Main.LoadCanceled = False
        LoadMir3Map(MapFile)

        Assert.True(MAPFILEHEADER.MapLoaded)
        ' The first five list entries come from the header fields that NewMap writes at bytes 20
        ' to 27.
        Assert.Equal({"Foldier to Use:3", "Width:4", "Height:4", "EventFileId:1", "FogColor:2"}, Main.ListBox1.Items.Cast(Of String).Take(5))
        Assert.StartsWith("Map Descr:Test map", Main.ListBox1.Items(5))
        Assert.Equal("Map Size (Width: 4 - Height: 4)", Main.Label1.Text)

        Assert.True(Tile(1, 0).Exists)
        Assert.Equal({5UI, 300UI}, {CUInt(Tile(1, 0).bFileIdx), Tile(1, 0).wTileIdx})
        Assert.False(Tile(0, 1).Exists)

        Dim Cell As tagCELLINFO = CELLINFO(2, 3)
        Assert.Equal({1, 0, 3, 4, 6, 700, 800, 2, 9, 1234, 7}, {CInt(Cell.bFlag), Cell.bAnimation, Cell.bAniLastFrame, Cell.bTopFile, Cell.bBotFile, Cell.wBotImg, Cell.wTopImg, Cell.bAniFrame, Cell.bAniTick, Cell.wAniCurrTick, Cell.bLight})
        Assert.True(Cell.BotImage And Cell.TopImage)

        ' An empty record: files of 255 stay 0 and images of 65535 are not set.
        Dim Empty As tagCELLINFO = CELLINFO(0, 0)
        Assert.Equal({0, 0, 0, 0}, {CInt(Empty.bTopFile), Empty.bBotFile, Empty.wBotImg, Empty.wTopImg})
        Assert.False(Empty.BotImage Or Empty.TopImage)

        ' File 12 image 13496 without an animation value animates as 5.
        Assert.Equal(5, CELLINFO(1, 2).bAnimation)
    End Sub

    <Fact>
    Sub CancelledLoadLeavesTheMapUnloaded()
        InitMapHeader()
        File.WriteAllBytes(MapFile, NewMap(4, 4))
        ' Set before the load, so the column check stops it at the first column.
        Main.LoadCanceled = True

        LoadMir3Map(MapFile)

        Assert.Equal("# LOAD CANCELED BY USER #", Main.ListBox1.Items(Main.ListBox1.Items.Count - 1))
        Assert.False(MAPFILEHEADER.MapLoaded)
        ' The list is enabled again even though the load stopped early.
        Assert.True(Main.ListBox1.Enabled)
    End Sub

    <Fact>
    Sub LoadWilImageDecodesRunsOfBothLibraryTypes()
        Dim WilFile As String = Path.Combine(Path.GetTempPath(), "mapreader-test", "tilesc.wil")
        ' Width 5: rows of 15 bytes, which the bitmap pads to 16.
        Dim TwoRows As Byte() = WilImage(5, 2, {
            New Integer() {193, 2, &HF800, &H1F, 192, 3},
            New Integer() {192, 1, 193, 4, &H7E0, &HFFFF, &HF800, &H1F}})
        Dim Type1 As Byte() = WilImage(2, 1, {New Integer() {193, 2, &H1F, &HF800}}, LibCheckZero:=False)
        ' Its first row draws one pixel of three; the second row still starts at the left edge.
        Dim ShortRow As Byte() = WilImage(3, 2, {New Integer() {193, 1, &HF800}, New Integer() {193, 3, &H1F, &H1F, &H1F}})
        WriteLibrary(WilFile, TwoRows, Nothing, Type1, ShortRow)
        ' Clears the indexes from other tests, so only library 0 is read here.
        ReDim WilHeader(73)

        LoadWixType2(Path.ChangeExtension(WilFile, "wix"), 0)
        Dim Img As Bitmap = LoadWilImage(WilFile, 0, 0)

        ' The .wix stores five (the count plus one), yet the index holds four entries.
        Assert.Equal(4, WilHeader(0).Lib_Info.Length)
        Assert.Equal(New Size(5, 2), Img.Size)
        Dim Red As Color = Color.FromArgb(248, 0, 0), Blue As Color = Color.FromArgb(0, 3, 248), Black As Color = Color.FromArgb(0, 0, 0)
        ' In row 0, 193 2 draws the two colour words that follow it, and 192 3 leaves three pixels
        ' black.
        Assert.Equal({Red, Blue, Black, Black, Black}, Enumerable.Range(0, 5).Select(Function(x) Img.GetPixel(x, 0)))
        Assert.Equal({Black, Color.FromArgb(7, 252, 0), Color.FromArgb(255, 255, 248), Red, Blue}, Enumerable.Range(0, 5).Select(Function(x) Img.GetPixel(x, 1)))
        Assert.Equal(2, WilHeader(0).Lib_Info(0).LibType)

        ' Slot 1 was written as Nothing, so its offset is 0 and nothing is decoded.
        Assert.Null(LoadWilImage(WilFile, 0, 1))

        Dim Img1 As Bitmap = LoadWilImage(WilFile, 0, 2)
        ' Image 2 lacks the four zero libCheck bytes, so its type reads as 1, but it decodes its
        ' runs the same way.
        Assert.Equal(1, WilHeader(0).Lib_Info(2).LibType)
        Assert.Equal({Blue, Red}, {Img1.GetPixel(0, 0), Img1.GetPixel(1, 0)})

        Dim Img3 As Bitmap = LoadWilImage(WilFile, 0, 3)
        Assert.Equal({Red, Black, Black, Blue, Blue, Blue}, {Img3.GetPixel(0, 0), Img3.GetPixel(1, 0), Img3.GetPixel(2, 0), Img3.GetPixel(0, 1), Img3.GetPixel(1, 1), Img3.GetPixel(2, 1)})
        Directory.Delete(Path.GetDirectoryName(WilFile), True)
    End Sub

    <Fact>
    Sub Form1StartReadsEachLibraryIndexUnderData()
        ' Two slots, the second empty; library 1 gets no files at all.
        WriteLibrary(Path.Combine(DataFolder(), "tilesc.wil"), WilImage(1, 1, {New Integer() {193, 1, 0}}), Nothing)

        ShowForm1()

        Assert.Equal(21, MAPFILEHEADER.szDesc.Length)
        Assert.Equal({74, 74}, {WilHeader.Length, WilH.Length})
        Assert.Equal(2, WilHeader(0).Lib_Info.Length)
        ' At start only the index is read, so the image stays Nothing until it is asked for.
        Assert.Equal({True, False}, WilHeader(0).Lib_Info.Select(Function(I) I.HaveImage))
        Assert.Null(WilHeader(0).Lib_Info(0).Image)
        Assert.Empty(WilHeader(1).Lib_Info)
    End Sub

    <Fact>
    Sub WordsWithTheTopBitSetMakeNegativeNumbersAndCryptGilUndoesItself()
        ' Both bytes 0xFF form the word 0xFFFF, whose top bit makes it -1.
        Assert.Equal(-1S, MakeInt16(&HFF, &HFF))
        ' 1 x 65536 + 2 = 65538; a high word of 0x8000 sets the sign bit, giving Integer.MinValue
        ' + 2.
        Assert.Equal({65538, Integer.MinValue + 2}, {MakeInt32(2, 1), MakeInt32(2, &H8000)})
        Dim Plain As Byte() = {1, 2, 3}
        ' Running CryptGil twice gives back the original bytes.
        Assert.Equal(Plain, CryptGil(CryptGil(Plain)))
    End Sub

    <Fact>
    Sub ChoosingALibraryAndIndexShowsThatImage()
        ' The first row draws two pixels of three.
        WriteLibrary(Path.Combine(DataFolder(), "object1c.wil"), WilImage(1, 1, {New Integer() {193, 1, 0}}), WilImage(3, 2, {
            New Integer() {193, 2, &HF800, &H7E0},
            New Integer() {192, 2, 193, 1, &HFFFF}}))
        Dim Shown As Form1 = ShowForm1()

        ' Library 12 is object1c.wil; each Value change raises ValueChanged, which decodes into
        ' MainTile.
        Shown.NumericUpDown1.Value = 12
        Shown.NumericUpDown2.Value = 1

        Dim Img As Bitmap = Shown.MainTile
        Assert.Same(Img, Shown.PictureBox1.Image)
        Assert.Equal(New Size(3, 2), Img.Size)
        Dim Pixels = Function(Decoded As Bitmap) {Decoded.GetPixel(0, 0), Decoded.GetPixel(1, 0), Decoded.GetPixel(2, 0), Decoded.GetPixel(0, 1), Decoded.GetPixel(1, 1), Decoded.GetPixel(2, 1)}
        Assert.Equal({Color.FromArgb(248, 0, 0), Color.FromArgb(7, 252, 0), Color.FromArgb(0, 0, 0), Color.FromArgb(0, 0, 0), Color.FromArgb(0, 0, 0), Color.FromArgb(255, 255, 248)}, Pixels(Img))
        ' LoadWil decodes from the same index as LoadWilType2.
        Assert.Equal(Pixels(Img), Pixels(LoadWil(GetDataString(12, 0), 12, 1)))

        ' Index 2 is past the end of a two-entry library, so nothing is shown.
        Shown.NumericUpDown2.Value = 2
        Assert.Null(Shown.MainTile)
        Assert.Null(Shown.PictureBox1.Image)
    End Sub
End Class
