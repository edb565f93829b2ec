Imports System.IO

Public Class ViewerTests
    Implements IDisposable

    Private ReadOnly MapFile As String = Path.Combine(Path.GetTempPath(), "viewer-test.map")

    ''' <summary>
    ''' Raises the mouse events a user's button press would.
    ''' </summary>
    Private Class PressedViewer
        Inherits Viewer
        Sub Press(ByVal Down As Boolean)
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
            If Down Then OnMouseDown(e) Else OnMouseUp(e)
        End Sub
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(MapFile)
        If Directory.Exists(DataFolder()) Then Directory.Delete(DataFolder(), True)
        Mir3_Map_Reader.My.MyProject.Forms.Viewer = Nothing
        Mir3_Map_Reader.My.MyProject.Forms.Form1 = Nothing
    End Sub

    ''' <summary>
    ''' A W x 18 map, large enough for the full view, whose only ground tile is (TileX, 0) from file
    ''' 0 and whose cell (CellX, 3) holds file 12; both libraries are under Data\. The map uses
    ''' image 1 of each, which Form1's start does not load. Edit may change the map before it is
    ''' read.
    ''' </summary>
    Private Sub OpenMadeMap(ByVal W As Integer, ByVal TileX As Integer, ByVal CellX As Integer, Optional ByVal Edit As Action(Of Byte()) = Nothing)
        Dim Ground As Byte() = WilImage(96, 64, Enumerable.Repeat(New Integer() {193, 96}.Concat(Enumerable.Repeat(&H7E0, 96)).ToArray(), 64).ToArray())
        Dim Thing As Byte() = WilImage(2, 1, {New Integer() {193, 2, &HF800, &HF800}})
        WriteLibrary(Path.Combine(DataFolder(), "tilesc.wil"), Ground, Ground)
        WriteLibrary(Path.Combine(DataFolder(), "object1c.wil"), Thing, Thing)
        ShowForm1()
        Dim Map As Byte() = NewMap(W, 18)
        SetTile(Map, 18, TileX, 0, 0, 1)
        SetCell(Map, W, 18, CellX, 3, 0, 12, 1, 255, 65535)
        If Edit IsNot Nothing Then Edit(Map)
        File.WriteAllBytes(MapFile, Map)
        LoadMir3Map(MapFile)
        Assert.True(MAPFILEHEADER.MapLoaded)
    End Sub

    <Fact>
    Sub DrawNowPutsTheGroundTileInTheBufferAndRedWhereNoTileIs()
        OpenMadeMap(16, 0, 2)
        Dim View As Viewer = Mir3_Map_Reader.My.MyProject.Forms.Viewer

        View.DrawNow()

        Dim Buffer As Bitmap = View.BackgroundImage
        ' Tile (0, 0) covers -24 to 71 across and -16 to 47 down; tile (1, 0) is empty.
        Assert.Equal(Color.FromArgb(7, 252, 0).ToArgb(), Buffer.GetPixel(30, 40).ToArgb())
        Assert.Equal(Color.Red.ToArgb(), Buffer.GetPixel(100, 40).ToArgb())
    End Sub

    <Fact>
    Sub HoldingTheMouseScrollsTowardsTheCursorAndStopsAtZero()
        Dim View As New PressedViewer With {.Left = 10, .Top = 10}
        Dim Regions As Point() = {New Point(390, 100), New Point(600, 100), New Point(600, 250), New Point(600, 450), New Point(390, 450), New Point(100, 450), New Point(100, 250), New Point(100, 100)}
        View.Press(True)
        For Direction As Integer = 0 To 7
            Cursor.Position = New Point(View.Left + Regions(Direction).X, View.Top + Regions(Direction).Y)
            View.MouseEv()
            Assert.Equal(Direction, View.InputDirection())
        Next
        ' Clockwise from up to up-left, two cells a step: the two moves up at the start are
        ' clamped at 0, so the round ends four cells down.
        Assert.Equal({0, 4, 0, 2}, {View.CellOffsetX, View.CellOffsetY, View.ViewOffsetX, View.ViewOffsetY})

        Cursor.Position = New Point(View.Left + 600, View.Top + 450)
        View.MouseEv()
        Assert.Equal({2, 6, 1, 3}, {View.CellOffsetX, View.CellOffsetY, View.ViewOffsetX, View.ViewOffsetY})

        View.Press(False)
        View.MouseEv()
        Assert.Equal({2, 6}, {View.CellOffsetX, View.CellOffsetY})
    End Sub

    <Fact>
    Sub LoaderThreadsFillTheImagesInViewUntilStopped()
        ' Passed before cell (60, 3): a bottom image past the end of file 12, and an animated one
        ' (bAnimation 5, frames 0 to 3) whose frames are all past it.
        OpenMadeMap(80, 30, 60, Sub(Map)
                                    SetCell(Map, 80, 18, 50, 1, 0, 12, 5, 255, 65535)
                                    SetCell(Map, 80, 18, 51, 1, 5, 12, 2, 255, 65535)
                                End Sub)
        Dim View As Viewer = Mir3_Map_Reader.My.MyProject.Forms.Viewer

        View.Show()
        ' Moved to images that the first frame did not reach, with no message loop to draw more.
        View.ViewOffsetX = 25 : View.CellOffsetX = 50
        Dim Waited As Stopwatch = Stopwatch.StartNew()
        Do Until WilHeader(0).Lib_Info(1).Image IsNot Nothing AndAlso WilHeader(12).Lib_Info(1).Image IsNot Nothing OrElse Waited.ElapsedMilliseconds > 5000
            Threading.Thread.Sleep(20)
        Loop
        ' With no frame drawn, only the loader moves the animated cell on, by DrawMapCell's table.
        Dim Frames As New SortedSet(Of Integer)
        Waited.Restart()
        Do While Waited.ElapsedMilliseconds < 1000
            Frames.Add(CELLINFO(51, 1).bAniFrame)
            Threading.Thread.Sleep(10)
        Loop
        StopThread = True
        Dim Ended As Boolean = View.MapWilLoader.Join(5000) And View.MapWilLoader2.Join(5000)
        StopThread = False

        Assert.Equal(New Size(96, 64), WilHeader(0).Lib_Info(1).Image.Size)
        Assert.Equal(New Size(2, 1), WilHeader(12).Lib_Info(1).Image.Size)
        Assert.Equal({0, 1, 2, 3}, Frames)
        Assert.True(Ended)
    End Sub

    <Fact>
    Sub HoverLabelNamesTheImageFileByItsNumber()
        Assert.Equal("Data\Wood\Tiles5c\00042.png", GetDataPath(17, 42))
    End Sub
End Class
