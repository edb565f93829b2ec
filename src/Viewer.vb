' Renders a scrollable map view into an off-screen bitmap, which is shown as the form's background
' image, and keeps the images that view needs loaded in the background. MapView runs on
' Application.Idle. While the form has focus it lets MouseEv scroll while the mouse button is
' held. DrawNow then clears the buffer and draws the Tile grid, the CELLINFO bottom and top
' layers, a cursor overlay and an FPS counter, in that order. Two threads started in Viewer_Load,
' ThreadLoader and ThreadLoader2, walk the same visible ranges as DrawMap and DrawMapCell and put
' missing images into WilHeader, while Timer1_Tick drains the AsynLoader queue. The scroll
' offsets, the CELLINFO animation frames and the WilHeader images are read and written both by the
' UI thread and by the two loader threads.
Imports System
Imports System.Threading
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Two scroll positions drive everything: CellOffset counts 48x32 cells and ViewOffset counts 96x64
''' tiles, so the form keeps ViewOffset at half of CellOffset whenever it sets them.
''' </summary>
Public Class Viewer
    '--------- CELL INFO---------------
    Public ViewOffsetX As Integer = 0 ' Index out of the > View Display
    ''' <summary>
    ''' Same role as ViewOffsetX for rows, with the upper limit shHeight-15.
    ''' </summary>
    Public ViewOffsetY As Integer = 0 ' Index out of the > View Display
    ''' <summary>
    ''' First CELLINFO column drawn by DrawMapCell and walked by ThreadLoader2; MouseEv moves it two
    ''' cells per frame and floors it at 0, while the draw and load methods cap it at shWidth-15.
    ''' </summary>
    Public CellOffsetX As Integer = 0 ' Index out of the > View Display > Cell Ofs
    Public CellOffsetY As Integer = 0 ' Index out of the > View Display > Cell Ofs
    Dim TempX As Integer
    Dim TempY As Integer
    'FPS
    Dim FPSTick As Long
    ''' <summary>
    ''' Frames drawn so far in the current window.
    ''' </summary>
    Dim CurrentFPS As Integer
    ''' <summary>
    ''' Frame count of the last finished window; it is shown on screen and MapView uses it to pace
    ''' itself.
    ''' </summary>
    Dim FPSShow As Integer
    'MAIN GRHIPG 
    Dim BackGroundPng As New Bitmap(My.Resources.BackGround)
    ''' <summary>
    ''' Bound to BackGroundPng for the form's whole life, so the same bitmap is reused for every
    ''' frame.
    ''' </summary>
    Dim gr As Graphics = Graphics.FromImage(BackGroundPng)
    Dim MainTile As Bitmap
    'Episodes
    Dim IsMouseDown As Boolean
    ''' <summary>
    ''' Cursor position relative to the form's outer top-left corner (screen position minus
    ''' Left/Top), refreshed by MouseEv on each running frame.
    ''' </summary>
    Dim CursorX As Integer
    Dim CursorY As Integer
    Dim CurrentTick As Long
    Dim Direction As String = ""
    ''' <summary>
    ''' True while the form has focus; MapView only scrolls in this mode and otherwise draws at a
    ''' slowed pace.
    ''' </summary>
    Dim RunningMode As Boolean

    ''' <summary>
    ''' Runs ThreadLoader, which preloads Tile images; it is started together with MapWilLoader2 in
    ''' Viewer_Load, and both loop until StopThread becomes True.
    ''' </summary>
    Public MapWilLoader As New System.Threading.Thread(AddressOf ThreadLoader)
    ''' <summary>
    ''' Runs ThreadLoader2, which preloads CELLINFO bottom, animation-frame and top images.
    ''' </summary>
    Public MapWilLoader2 As New System.Threading.Thread(AddressOf ThreadLoader2)
    Public MapViewer As New System.Threading.Thread(AddressOf MapView)

    ''' <summary>
    ''' Called once per frame by MapView. While the button is held, it moves CellOffset two cells in
    ''' the direction picked by InputDirection, floors it at 0 and derives ViewOffset as half of it.
    ''' For example, CellOffsetX = 10 with direction 2 becomes 12, and ViewOffsetX becomes 6. A
    ''' direction of -1 leaves both offsets as they were.
    ''' </summary>
    Public Sub MouseEv()
        ' A form lying partly off the left or top of the screen skips the whole update, including
        ' the cursor refresh.
        If Left < 0 Then Exit Sub
        If Top < 0 Then Exit Sub
        CursorX = CShort(Cursor.Position.X - Left)
        CursorY = CShort(Cursor.Position.Y - Top)

        Dim DirectionInput As Integer
        If IsMouseDown = True Then
            DirectionInput = InputDirection()

            ' Each step is two cells, which is one Tile column or row, so both grids scroll
            ' together.
            Select Case DirectionInput
                Case 0
                  CellOffsetY = CellOffsetY - 2
                Case 1
                  CellOffsetY = CellOffsetY - 2 : CellOffsetX = CellOffsetX + 2   ' UP / RIGHT  0|
                Case 2
                  CellOffsetX = CellOffsetX + 2
                Case 3
                  CellOffsetY = CellOffsetY + 2 : CellOffsetX = CellOffsetX + 2   ' DOWN / RIGHT  0|
                Case 4
                  CellOffsetY = CellOffsetY + 2
                Case 5
                  CellOffsetY = CellOffsetY + 2 : CellOffsetX = CellOffsetX - 2   ' DOWN / LEFT  0|
                Case 6
                   ViewOffsetX = ViewOffsetX - 1 : CellOffsetX = CellOffsetX - 2   ' LEFT
                Case 7
                   CellOffsetY = CellOffsetY - 2 : CellOffsetX = CellOffsetX - 2     ' UP / LEFT  0|
            End Select

            ' Only the lower bound is applied here; DrawMapCell and ThreadLoader2 cap the upper
            ' end on their next pass.
            If CellOffsetY < 0 Then CellOffsetY = 0
            If CellOffsetX < 0 Then CellOffsetX = 0

            ' '/' gives a Double, and storing it in an Integer rounds halves to the even
            ' neighbour: 7 / 2 = 3.5 becomes 4, while 5 / 2 = 2.5 becomes 2.
            ViewOffsetY = CellOffsetY / 2
            ViewOffsetX = CellOffsetX / 2

            If CellOffsetX >= 0 Then
                ViewOffsetX = CellOffsetX / 2
            End If

            If CellOffsetY >= 0 Then
                ViewOffsetY = CellOffsetY / 2
            End If
        End If

    End Sub

    ''' <summary>
    ''' Maps the stored CursorX/CursorY to a scroll direction, reading the values MouseEv has just
    ''' refreshed.
    ''' </summary>
    Public Function InputDirection() As Integer
        If IsMouseDown = True Then
            ' The regions are laid out for the 792x593 client area and checked in order, so the
            ' first match wins. The numbers go clockwise from 0 (up) to 7 (up-left). If no region
            ' matches, the function returns -1, and MouseEv scrolls nowhere.
            If (CursorY < 260) AndAlso (CursorX > 365) AndAlso (CursorX < 425) Then Return 0
            If (CursorY > 0 AndAlso CursorY < 170 AndAlso CursorX > 425 AndAlso CursorX < 800) Then Return 1
            If (CursorY < 350 AndAlso CursorY > 170 AndAlso CursorX > 395) Then Return 2
            If (CursorY > 350 AndAlso CursorY < 600 AndAlso CursorX > 425 AndAlso CursorX < 800) Then Return 3
            If (CursorY > 260 AndAlso CursorX > 365 AndAlso CursorX < 425) Then Return 4
            If (CursorY > 350 AndAlso CursorY < 600 AndAlso CursorX > 0 AndAlso CursorX < 355) Then Return 5
            If (CursorY < 350 AndAlso CursorY > 170 AndAlso CursorX < 395) Then Return 6
            ' Some points match no region. At (360, 400), X lies between 355 and 365 and Y is
            ' above 350, so every test fails and -1 comes back. A point exactly on a bound, such
            ' as (500, 170), also falls through.
            If (CursorY > 0 AndAlso CursorY < 170 AndAlso CursorX > 0 AndAlso CursorX < 355) Then Return 7
        End If
        Return -1
    End Function

    '---------------- Drawing Image
    Sub DrawNow()
        'Clear the Screen with CLS
        gr.Clear(Color.Red)
        ' The call order sets the layering: tiles first, then cell objects over them, then the
        ' cursor overlay and FPS text on top, since each call paints over what is already in the
        ' buffer.
        DrawMap() : DrawMapCell() : DrawMouseEvents() : DrawFPS()
        ' The same bitmap object is assigned every frame; Refresh repaints the form at once, so
        ' the new contents show before the next frame starts.
        Me.BackgroundImage = BackGroundPng	'Display the final buffer
        Me.Refresh()
    End Sub

    Sub DrawFPS()
        ' Once the window's end tick has passed, the finished count becomes FPSShow and a new
        ' 1000-tick window starts. The frame that rolls the window over is counted as the first of
        ' the new one, so 20 frames in one window show as FPS: 20 during the next.
        If FPSTick < GetTickMS() Then
            FPSTick = GetTickMS() + 1000
            FPSShow = CurrentFPS
            CurrentFPS = 0
        End If
        CurrentFPS = CurrentFPS + 1
        Dim font As New Font("Tahoma", 8)
        ' Placed on the top edge, 25 pixels left of the form's horizontal middle.
        gr.DrawString("FPS: " & CStr(FPSShow), font, Brushes.White, CInt(Me.Width / 2) - 25, 0)
        font.Dispose()

    End Sub

    ''' <summary>
    ''' Outlines and labels the cell under the cursor. It draws a red box the size of the cell's
    ''' bottom and top images when they are cached, or an aqua 48x32 box otherwise, plus the current
    ''' CellOffset readout at the top left. It only reads WilHeader and never loads an image.
    ''' </summary>
    Sub DrawMouseEvents()
        If CursorX < 0 Then CursorX = 0
        If CursorY < 0 Then CursorY = 0
        'Get Tile
        Dim SelectX As Integer = CInt(((CursorX - 24) / 48) + CellOffsetX)
        Dim SelectY As Integer = CInt(((CursorY - 32) / 32) + CellOffsetY)
        If SelectX < 0 Then SelectX = 0
        If SelectY < 0 Then SelectY = 0

        Dim Font As New Font("Tahoma", 8)
        Dim DestRect As Drawing.Rectangle
        ' Default box position at the cell's grid corner, used when no image is cached.
        DestRect.X = (SelectX - CellOffsetX) * 48
        DestRect.Y = (SelectY - CellOffsetY) * 32
        'Chose Current Image Options'
        If SelectX <= UBound(CELLINFO, 1) AndAlso SelectY <= UBound(CELLINFO, 2) AndAlso SelectX >= 0 AndAlso SelectY >= 0 Then
            Dim Library As Long
            Dim Image As Integer
            'Draw Bot Objects
            Library = CELLINFO(SelectX, SelectY).bBotFile
            Image = CELLINFO(SelectX, SelectY).wBotImg
            If CELLINFO(SelectX, SelectY).BotImage = True Then
                ' Drops the last four characters of the path for the label; the path needs at
                ' least four characters, since Mid rejects a negative length.
                Dim ImageName As String = Mid(GetDataPath(Library, Image), 1, Len(GetDataPath(Library, Image)) - 4)
                Dim Picture As Bitmap = Nothing

                ' An index past the end of Lib_Info leaves Picture as Nothing, and the code falls
                ' back to the aqua box.
                If Image < WilHeader(Library).Lib_Info.Length Then
                    Picture = WilHeader(Library).Lib_Info(Image).Image
                End If
                If Picture IsNot Nothing Then
                    Try
                        DestRect.Width = Picture.Width
                        DestRect.Height = Picture.Height
                        ' Same anchor as DrawMapCell: 24 pixels left of the grid corner, with the
                        ' image bottom landing 16 pixels below the row's top. Screen row 3 with an
                        ' 80-pixel-high image gives Y = 96 - 64 = 32, so the image bottom is at
                        ' 112 = 96 + 16.
                        DestRect.X = (48 * (SelectX - CellOffsetX) - 24)
                        DestRect.Y = (32 * (SelectY - CellOffsetY) - (Picture.Height - 16))
                        gr.DrawRectangle(Pens.Red, DestRect)
                        ' The text is drawn in black one pixel up and to the left, then in white,
                        ' so it reads on both light and dark ground.
                        gr.DrawString(CStr(SelectX) & "," & CStr(SelectY) & vbCrLf & "Bottom File: " & CStr(Library) & vbCrLf & "ImgIdx: " & CStr(Image) & vbCrLf & "File: " & ImageName, Font, Brushes.Black, CInt(DestRect.X - 1), CInt(DestRect.Y - 1))
                        gr.DrawString(CStr(SelectX) & "," & CStr(SelectY) & vbCrLf & "Bottom File: " & CStr(Library) & vbCrLf & "ImgIdx: " & CStr(Image) & vbCrLf & "File: " & ImageName, Font, Brushes.White, CInt(DestRect.X), CInt(DestRect.Y))
                    Catch ex As Exception
                    End Try
                Else
                    DestRect.Width = 48
                    DestRect.Height = 32
                    gr.DrawRectangle(Pens.Aqua, DestRect)
                    gr.DrawString(CStr(SelectX) & "," & CStr(SelectY), Font, Brushes.White, DestRect.X, DestRect.Y)

                End If


            Else
                DestRect.Width = 48
                DestRect.Height = 32
                gr.DrawRectangle(Pens.Aqua, DestRect)
                gr.DrawString(CStr(SelectX) & "," & CStr(SelectY), Font, Brushes.White, DestRect.X, DestRect.Y)

            End If
            'Draw Top Objects
            Library = CELLINFO(SelectX, SelectY).bTopFile
            ' The top layer reuses DestRect and draws its own box and label over the bottom
            ' layer's, so both show when a cell has both layers.
            Image = CELLINFO(SelectX, SelectY).wTopImg

            If CELLINFO(SelectX, SelectY).TopImage = True Then
                Dim Picture As Bitmap = Nothing

                If Image < WilHeader(Library).Lib_Info.Length Then
                    Picture = WilHeader(Library).Lib_Info(Image).Image
                End If
                If Picture IsNot Nothing Then

                    Dim ImageName As String = Mid(GetDataPath(Library, Image), 1, Len(GetDataPath(Library, Image)) - 4)
                    Try
                        DestRect.Width = Picture.Width
                        DestRect.Height = Picture.Height
                        DestRect.X = (48 * (SelectX - CellOffsetX) - 24)
                        DestRect.Y = (32 * (SelectY - CellOffsetY) - (Picture.Height - 16))
                        gr.DrawRectangle(Pens.Red, DestRect)
                        gr.DrawString(CStr(SelectX) & "," & CStr(SelectY) & vbCrLf & "Top File: " & CStr(Library) & vbCrLf & "ImgIdx: " & CStr(Image) & vbCrLf & "File: " & ImageName, Font, Brushes.Black, CInt(DestRect.X - 1), CInt(DestRect.Y - 1))
                        gr.DrawString(CStr(SelectX) & "," & CStr(SelectY) & vbCrLf & "Top File: " & CStr(Library) & vbCrLf & "ImgIdx: " & CStr(Image) & vbCrLf & "File: " & ImageName, Font, Brushes.White, CInt(DestRect.X), CInt(DestRect.Y))
                    Catch ex As Exception

                    End Try
                Else
                    DestRect.Width = 48
                    DestRect.Height = 32
                    gr.DrawRectangle(Pens.Aqua, DestRect)
                    gr.DrawString(CStr(SelectX) & "," & CStr(SelectY), Font, Brushes.White, DestRect.X, DestRect.Y)

                End If


            Else
                DestRect.Width = 48
                DestRect.Height = 32
                gr.DrawRectangle(Pens.Aqua, DestRect)
                gr.DrawString(CStr(SelectX) & "," & CStr(SelectY), Font, Brushes.White, DestRect.X, DestRect.Y)
            End If

        End If
        'Draw Cell Info
        gr.DrawString("Tile[ X: " & CellOffsetX & "/ Y: " & CellOffsetY & " ]", Font, Brushes.White, 5, 0)
        Font.Dispose()

    End Sub

    ''' <summary>
    ''' Draws the coarse Tile grid, where each tile covers 96x64 pixels (two cells each way),
    ''' starting at ViewOffset. Images come only from GetDataForWil with False; a tile whose image
    ''' is still Nothing is skipped, and ThreadLoader fetches it for a later frame.
    ''' </summary>
    Sub DrawMap()
        'Draws The MapFile => Tiles and Apply Offsets to Draw the View Eyes
        Dim ViewTileX As Integer
        Dim ViewTileY As Integer

        If MAPFILEHEADER.MapLoaded = True Then
            ' A map narrower than 15 leaves ViewTileX at 0, so only the single column at
            ' ViewOffsetX is drawn; rows behave the same way with the limit 17.
            If MAPFILEHEADER.shWidth >= 15 Then ViewTileX = 17
            If MAPFILEHEADER.shHeight >= 17 Then ViewTileY = 19
            ' Clamps the shared field itself, which ThreadLoader does too. For shWidth = 100 the
            ' limit is 85, so columns 85 to 102 are walked, and those past UBound(Tile) are
            ' skipped below.
            If ViewOffsetX > (MAPFILEHEADER.shWidth - 15) Then ViewOffsetX = (MAPFILEHEADER.shWidth - 15)
            If ViewOffsetY > (MAPFILEHEADER.shHeight - 15) Then ViewOffsetY = (MAPFILEHEADER.shHeight - 15)
            If ViewOffsetX < 0 Then ViewOffsetX = 0
            If ViewOffsetY < 0 Then ViewOffsetY = 0

            Dim DestRect As Drawing.Rectangle
            For tx = (0 + ViewOffsetX) To ViewOffsetX + ViewTileX
                For ty = (0 + ViewOffsetY) To ViewOffsetY + ViewTileY
                    If tx <= UBound(Tile, 1) AndAlso ty <= UBound(Tile, 2) AndAlso tx >= 0 AndAlso ty >= 0 Then
                        If Tile(tx, ty).Exists = True Then
                            Dim Picture As Bitmap = CType(GetDataForWil(Tile(tx, ty).bFileIdx, Tile(tx, ty).wTileIdx, False), Bitmap)
                            If Not Picture Is Nothing Then
                                ' A tile two columns right of ViewOffsetX lands at X = 96 * 2 - 24
                                ' = 168; the -24/-16 shift matches the cell anchor used in
                                ' DrawMapCell.
                                DestRect.X = 96 * (tx - ViewOffsetX) - 24
                                DestRect.Y = 64 * (ty - ViewOffsetY) - 16
                                Try
                                    gr.DrawImage(Picture, DestRect.X, DestRect.Y)
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                Next ty
            Next tx
        End If

    End Sub

    ''' <summary>
    ''' Draws the CELLINFO objects over the tiles: for each cell a bottom image, either static or an
    ''' animation frame, then a top image. The window is 23 columns by 36 rows starting at
    ''' CellOffset. Both layers use the same anchor: 24 pixels left of the grid corner, with the
    ''' image bottom 16 pixels below the row's top.
    ''' </summary>
    Sub DrawMapCell()
        'Draws The MapFile => Tiles and Apply Offsets to Draw the View Eyes
        Dim ViewTileX As Integer
        Dim ViewTileY As Integer
        Dim Image As Integer
        Dim Library As Long

        If MAPFILEHEADER.MapLoaded = True Then
            If MAPFILEHEADER.shWidth >= 15 Then ViewTileX = 22
            If MAPFILEHEADER.shHeight >= 17 Then ViewTileY = 35
            If CellOffsetX > (MAPFILEHEADER.shWidth - 15) Then CellOffsetX = (MAPFILEHEADER.shWidth - 15)
            If CellOffsetY > (MAPFILEHEADER.shHeight - 15) Then CellOffsetY = (MAPFILEHEADER.shHeight - 15)
            If CellOffsetX < 0 Then CellOffsetX = 0
            If CellOffsetY < 0 Then CellOffsetY = 0

            Dim DestRect As Drawing.Rectangle
            Dim Font As New Font("Tahoma", 8)
            Dim wX, wY As Integer

            ' Columns are the outer loop and rows the inner one. Within a column, a lower row's
            ' bottom image is drawn after the top image of the row above, and each later column is
            ' drawn over the earlier one.
            For tx = (0 + CellOffsetX) To CellOffsetX + ViewTileX
                For ty = (0 + CellOffsetY) To CellOffsetY + ViewTileY
                    If tx <= UBound(CELLINFO, 1) AndAlso ty <= UBound(CELLINFO, 2) AndAlso tx >= 0 AndAlso ty >= 0 Then
                        'DRAW BOTTOM LAYER
                        If CELLINFO(tx, ty).BotImage AndAlso CELLINFO(tx, ty).bAnimation = &HFF OrElse CELLINFO(tx, ty).BotImage AndAlso CELLINFO(tx, ty).bAnimation = 0 Then
                            ' This branch takes static bottoms; because AndAlso binds tighter than
                            ' OrElse, the test reads as BotImage with bAnimation equal to 0 or
                            ' &HFF.
                            Library = CELLINFO(tx, ty).bBotFile
                            Image = CELLINFO(tx, ty).wBotImg
                            Dim Picture As Bitmap = Nothing
                            If Image < WilHeader(Library).Lib_Info.Length Then
                                ' When the cache is empty, the image from GetDataForWil is drawn
                                ' but not stored here; ThreadLoader2 writes the cache.
                                If WilHeader(Library).Lib_Info(Image).Image Is Nothing Then
                                    Picture = CType(GetDataForWil(Library, Image, True), Bitmap)
                                    If Picture IsNot Nothing Then
                                        Try
                                            wX = (48 * (tx - CellOffsetX) - 24)
                                            wY = (32 * (ty - CellOffsetY) - (Picture.Height - 16))
                                            gr.DrawImage(Picture, wX, wY)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Else
                                    Try
                                        wX = (48 * (tx - CellOffsetX) - 24)
                                        wY = (32 * (ty - CellOffsetY) - (WilHeader(Library).Lib_Info(Image).Image.Height - 16))

                                        gr.DrawImage(WilHeader(Library).Lib_Info(Image).Image, wX, wY)
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        ElseIf CELLINFO(tx, ty).BotImage AndAlso CELLINFO(tx, ty).bAnimation < &HFF AndAlso CELLINFO(tx, ty).bAnimation > 0 Then
                            'FIX AN Bug
                            Library = CELLINFO(tx, ty).bBotFile
                            ' The frame moves forward at most once per timer period, however many
                            ' frames are drawn. ThreadLoader2 advances this same bAniFrame by the
                            ' same table.
                            If CELLINFO(tx, ty).TickCount < GetTickMS() Then
                                CELLINFO(tx, ty).bAniFrame += 1
                                Dim Max As Integer = 5
                                ' Frame limits per bAnimation value: 5 gives frames 0 to 3 every
                                ' 120 ticks and 6 gives 0 to 4 every 110. Values 23 and 190 give 0
                                ' to 6 every 75 and 90 ticks, and any other value gives 0 to 2
                                ' every 150.
                                Select Case CELLINFO(tx, ty).bAnimation
                                    Case 5
                                        Max = 3
                                        CELLINFO(tx, ty).TickCount = GetTickMS() + 120
                                    Case 6
                                        Max = 4
                                        CELLINFO(tx, ty).TickCount = GetTickMS() + 110
                                    Case 23
                                        Max = 6
                                        CELLINFO(tx, ty).TickCount = GetTickMS() + 75
                                    Case 190
                                        Max = 6
                                        CELLINFO(tx, ty).TickCount = GetTickMS() + 90
                                    Case Else
                                        Max = 2
                                        CELLINFO(tx, ty).TickCount = GetTickMS() + 150
                                End Select
                                If CELLINFO(tx, ty).bAniFrame > Max Then CELLINFO(tx, ty).bAniFrame = 0
                            End If
                            ' The frames are consecutive images after wBotImg: with wBotImg = 40
                            ' and bAnimation = 5, the cell shows images 40, 41, 42 and 43, then
                            ' starts over.
                            Image = CELLINFO(tx, ty).wBotImg + CELLINFO(tx, ty).bAniFrame

                            Dim Picture As Bitmap = Nothing
                            If Image < WilHeader(Library).Lib_Info.Length Then
                                If WilHeader(Library).Lib_Info(Image).Image Is Nothing Then
                                    Picture = CType(GetDataForWil(Library, Image, True), Bitmap)
                                Else
                                    Picture = WilHeader(Library).Lib_Info(Image).Image
                                End If
                            End If

                            If Not Picture Is Nothing Then
                                wX = (48 * (tx - CellOffsetX) - 24)
                                wY = (32 * (ty - CellOffsetY) - (Picture.Height - 16))
                                gr.DrawImage(Picture, wX, wY)
                            Else
                                ' A missing frame is marked at the cell by a label giving the
                                ' current frame and the bAnimation value.
                                DestRect.X = (48 * (tx - CellOffsetX) - 24)
                                DestRect.Y = (32 * (ty - CellOffsetY) - 16)
                                gr.DrawRectangle(Pens.Red, DestRect)
                                Dim FrameLabel As String = CStr(CELLINFO(tx, ty).bAniFrame) & vbCrLf & "Frames:" & CStr(CELLINFO(tx, ty).bAnimation)
                                gr.DrawString("BAnim:" & FrameLabel, Font, Brushes.Black, DestRect.X - 1, DestRect.Y - 1)
                                gr.DrawString("BAnim:" & FrameLabel, Font, Brushes.White, DestRect.X, DestRect.Y)
                            End If


                        End If

                        'DRAW TOP LAYER
                        If CELLINFO(tx, ty).TopImage = True Then
                            ' The top layer has no animation and follows the same cache-or-fetch
                            ' rule as a static bottom.
                            Library = CELLINFO(tx, ty).bTopFile
                            Image = CELLINFO(tx, ty).wTopImg
                            Dim Picture As Bitmap = Nothing
                            If Image < WilHeader(Library).Lib_Info.Length Then
                                If WilHeader(Library).Lib_Info(Image).Image Is Nothing Then
                                    Picture = CType(GetDataForWil(Library, Image, True), Bitmap)
                                    If Picture IsNot Nothing Then
                                        Try
                                            wX = (48 * (tx - CellOffsetX) - 24)
                                            wY = (32 * (ty - CellOffsetY) - (Picture.Height - 16))
                                            gr.DrawImage(Picture, wX, wY)
                                        Catch ex As Exception
                                        End Try
                                    End If

                                Else
                                    Picture = WilHeader(Library).Lib_Info(Image).Image
                                    wX = (48 * (tx - CellOffsetX) - 24)
                                    wY = (32 * (ty - CellOffsetY) - (Picture.Height - 16))
                                    gr.DrawImage(Picture, wX, wY)
                                End If
                            End If
                        End If

                    End If

                Next ty
            Next tx
            Font.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Alternative frame stepper that treats every bottom whose bAnimation is not &amp;HFF as
    ''' animated, 0 included. It cycles frames 1 to 5 every 90 ticks and draws image wBotImg + frame
    ''' + 1, fetched through GetData, so wBotImg = 40 shows images 42 to 46. It clamps CellOffset
    ''' the same way DrawMapCell does.
    ''' </summary>
    Sub DrawAnimation()
        'Draws The MapFile => Tiles and Apply Offsets to Draw the View Eyes
        Dim ViewTileX As Integer
        Dim ViewTileY As Integer
        Dim Image As Integer
        Dim Library As Long

        If MAPFILEHEADER.MapLoaded = True Then
            If MAPFILEHEADER.shWidth >= 15 Then ViewTileX = 22
            If MAPFILEHEADER.shHeight >= 17 Then ViewTileY = 35
            If CellOffsetX > (MAPFILEHEADER.shWidth - 15) Then CellOffsetX = (MAPFILEHEADER.shWidth - 15)
            If CellOffsetY > (MAPFILEHEADER.shHeight - 15) Then CellOffsetY = (MAPFILEHEADER.shHeight - 15)
            If CellOffsetX < 0 Then CellOffsetX = 0
            If CellOffsetY < 0 Then CellOffsetY = 0

            Dim DestRect As Drawing.Rectangle

            Dim Font As New Font("Tahoma", 8)

            For tx = (0 + CellOffsetX) To CellOffsetX + ViewTileX
                For ty = (0 + CellOffsetY) To CellOffsetY + ViewTileY

                    If tx <= UBound(CELLINFO, 1) AndAlso ty <= UBound(CELLINFO, 2) AndAlso tx >= 0 AndAlso ty >= 0 Then
                        'DRAW BOTTOM LAYER
                        If CELLINFO(tx, ty).BotImage AndAlso CELLINFO(tx, ty).bAnimation <> &HFF Then
                            Library = CELLINFO(tx, ty).bBotFile
                            If CELLINFO(tx, ty).TickCount < GetTickMS() Then
                                CELLINFO(tx, ty).bAniFrame += 1
                                ' Wraps to 1 rather than 0, so after frame 5 comes frame 1 and
                                ' frame 0 never appears.
                                If CELLINFO(tx, ty).bAniFrame > 5 Then
                                    CELLINFO(tx, ty).bAniFrame = 1
                                End If
                                CELLINFO(tx, ty).TickCount = GetTickMS() + 90
                            End If

                            Image = CELLINFO(tx, ty).wBotImg + CELLINFO(tx, ty).bAniFrame
                            Image = Image + 1
                            Dim Picture As Bitmap = CType(GetData(Library, Image, True), Bitmap)
                            If Not Picture Is Nothing Then
                                Dim wX As Integer = (48 * (tx - CellOffsetX) - 24)
                                Dim wY As Integer = (32 * (ty - CellOffsetY) - (Picture.Height - 16))
                                gr.DrawImage(Picture, wX, wY)
                            Else
                                DestRect.X = (48 * (tx - CellOffsetX) - 24)
                                DestRect.Y = (32 * (ty - CellOffsetY) - 16)
                                gr.DrawRectangle(Pens.Red, DestRect)
                                Dim FrameLabel As String = CStr(CELLINFO(tx, ty).bAniLastFrame) & vbCrLf & "Frames:" & CStr(CELLINFO(tx, ty).bAnimation)
                                gr.DrawString("BAnim:" & FrameLabel, Font, Brushes.Black, DestRect.X - 1, DestRect.Y - 1)
                                gr.DrawString("BAnim:" & FrameLabel, Font, Brushes.White, DestRect.X, DestRect.Y)
                            End If
                        End If

                    End If

                Next ty
            Next tx
        End If
    End Sub

    ''' <summary>
    ''' Background loop for the Tile grid. It repeats DrawMap's window and clamping, and for each
    ''' existing tile whose GetDataForWil result is Nothing, it loads the image through
    ''' WilLoader.LoadWilImage and stores it in WilHeader. Any exception ends only the current pass.
    ''' </summary>
    Sub ThreadLoader()
        ' StopThread is read at the top of each pass, so a stop takes effect only after the
        ' current pass finishes.
        Do Until StopThread = True
            Try
                If MAPFILEHEADER.MapLoaded = True Then
                    Dim ViewTileX As Integer
                    Dim ViewTileY As Integer
                    If MAPFILEHEADER.shWidth >= 15 Then ViewTileX = 17
                    If MAPFILEHEADER.shHeight >= 17 Then ViewTileY = 19
                    ' Clamps the shared ViewOffset from this thread too, with the same limits
                    ' DrawMap uses.
                    If ViewOffsetX > (MAPFILEHEADER.shWidth - 15) Then ViewOffsetX = (MAPFILEHEADER.shWidth - 15)
                    If ViewOffsetY > (MAPFILEHEADER.shHeight - 15) Then ViewOffsetY = (MAPFILEHEADER.shHeight - 15)
                    If ViewOffsetX < 0 Then ViewOffsetX = 0
                    If ViewOffsetY < 0 Then ViewOffsetY = 0

                    Dim Picture As Bitmap
                    For tx = (0 + ViewOffsetX) To ViewOffsetX + ViewTileX
                        For ty = (0 + ViewOffsetY) To ViewOffsetY + ViewTileY
                            If tx <= UBound(Tile, 1) AndAlso ty <= UBound(Tile, 2) AndAlso tx >= 0 AndAlso ty >= 0 Then
                                If Tile(tx, ty).Exists = True Then
                                    Picture = CType(GetDataForWil(Tile(tx, ty).bFileIdx, Tile(tx, ty).wTileIdx, False), Bitmap)
                                    If Picture Is Nothing Then
                                        Dim NewImage As Bitmap = WilLoader.LoadWilImage(GetDataString(Tile(tx, ty).bFileIdx, Tile(tx, ty).wTileIdx, False), Tile(tx, ty).bFileIdx, Tile(tx, ty).wTileIdx)
                                        ' A Nothing result leaves the WilHeader entry unchanged.
                                        If NewImage IsNot Nothing Then _
                                        WilHeader(Tile(tx, ty).bFileIdx).Lib_Info(Tile(tx, ty).wTileIdx).Image = NewImage
                                    End If
                                End If
                            End If
                        Next ty
                    Next tx

                End If
            Catch ex As Exception

            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Background loop over DrawMapCell's window. For static bottoms, the current frame of animated
    ''' bottoms and top images, it loads any image that GetDataForWil with True reports as Nothing,
    ''' makes Color.FromArgb(0, 0, 0, 0) pixels transparent and stores the result in WilHeader. The
    ''' Lib_Info flags separate the cases: Loaded marks a finished load and Loading marks one in
    ''' progress.
    ''' </summary>
    Sub ThreadLoader2()
        Dim Image As Integer
        Dim Library As Long
        Dim TopImg As Integer
        Dim TopLibrary As Long

        Do Until StopThread = True
            Try
                If MAPFILEHEADER.MapLoaded = True Then
                    Dim ViewTileX As Integer
                    Dim ViewTileY As Integer
                    If MAPFILEHEADER.shWidth >= 15 Then ViewTileX = 22
                    If MAPFILEHEADER.shHeight >= 17 Then ViewTileY = 35
                    If CellOffsetX > (MAPFILEHEADER.shWidth - 15) Then CellOffsetX = (MAPFILEHEADER.shWidth - 15)
                    If CellOffsetY > (MAPFILEHEADER.shHeight - 15) Then CellOffsetY = (MAPFILEHEADER.shHeight - 15)
                    If CellOffsetX < 0 Then CellOffsetX = 0
                    If CellOffsetY < 0 Then CellOffsetY = 0

                    Dim Picture As Bitmap = Nothing

                    For tx = (0 + CellOffsetX) To CellOffsetX + ViewTileX
                        For ty = (0 + CellOffsetY) To CellOffsetY + ViewTileY
                            If tx <= UBound(CELLINFO, 1) AndAlso ty <= UBound(CELLINFO, 2) AndAlso tx >= 0 AndAlso ty >= 0 Then

                                'LOAD BOTTOM LAYER
                                If CELLINFO(tx, ty).BotImage AndAlso CELLINFO(tx, ty).bAnimation = &HFF OrElse CELLINFO(tx, ty).BotImage AndAlso CELLINFO(tx, ty).bAnimation = 0 Then
                                    ' For a static bottom, Loaded is set only when a bitmap came
                                    ' back, but Image is written either way.
                                    Library = CELLINFO(tx, ty).bBotFile
                                    Image = CELLINFO(tx, ty).wBotImg

                                    If Image < WilHeader(Library).Lib_Info.Length Then
                                        Picture = CType(GetDataForWil(Library, Image, True), Bitmap)
                                    Else
                                        Picture = Nothing
                                    End If
                                    If Picture Is Nothing AndAlso Image < WilHeader(Library).Lib_Info.Length Then
                                        Dim NewImage As Bitmap = WilLoader.LoadWilImage(GetDataString(Library, Image, False), Library, Image)
                                        If NewImage IsNot Nothing Then
                                            NewImage.MakeTransparent(Color.FromArgb(0, 0, 0, 0))
                                            WilHeader(Library).Lib_Info(Image).Loaded = True
                                        End If
                                        WilHeader(Library).Lib_Info(Image).Image = NewImage

                                    End If
                                ElseIf CELLINFO(tx, ty).BotImage AndAlso CELLINFO(tx, ty).bAnimation < &HFF AndAlso CELLINFO(tx, ty).bAnimation > 0 Then
                                    'FIX AN Bug
                                    Library = CELLINFO(tx, ty).bBotFile
                                    If CELLINFO(tx, ty).TickCount < GetTickMS() Then
                                        CELLINFO(tx, ty).bAniFrame += 1
                                        Dim Max As Integer = 5
                                        Select Case CELLINFO(tx, ty).bAnimation
                                            Case 5
                                                Max = 3
                                                CELLINFO(tx, ty).TickCount = GetTickMS() + 120
                                            Case 6
                                                Max = 4
                                                CELLINFO(tx, ty).TickCount = GetTickMS() + 110
                                            Case 23
                                                Max = 6
                                                CELLINFO(tx, ty).TickCount = GetTickMS() + 75
                                            Case 190
                                                Max = 6
                                                CELLINFO(tx, ty).TickCount = GetTickMS() + 90
                                            Case Else
                                                Max = 2
                                                CELLINFO(tx, ty).TickCount = GetTickMS() + 150
                                        End Select
                                        ' The same limits, periods and wrap to 0 as DrawMapCell's
                                        ' table, so whichever thread moves the frame on, it stays in
                                        ' the range that DrawMapCell shows.
                                        If CELLINFO(tx, ty).bAniFrame > Max Then CELLINFO(tx, ty).bAniFrame = 0
                                    End If
                                    ' Loads only the frame currently shown; the other frames of
                                    ' the animation are loaded as the counter reaches them.
                                    Image = CELLINFO(tx, ty).wBotImg + CELLINFO(tx, ty).bAniFrame
                                    If Image < WilHeader(Library).Lib_Info.Length Then
                                        Picture = CType(GetDataForWil(Library, Image, True), Bitmap)

                                    Else
                                        Picture = Nothing
                                    End If

                                    If Picture Is Nothing AndAlso Image < WilHeader(Library).Lib_Info.Length Then
                                        Dim File As String = GetDataString(Library, Image, False)
                                        ' Loading is raised around the load so the top-layer check
                                        ' below skips an entry that is being fetched here.
                                        WilHeader(Library).Lib_Info(Image).Loading = True
                                        Dim NewImage As Bitmap = WilLoader.LoadWilImage(File, Library, Image)
                                        WilHeader(Library).Lib_Info(Image).Loading = False
                                        If NewImage IsNot Nothing Then
                                            NewImage.MakeTransparent(Color.FromArgb(0, 0, 0, 0))
                                        End If
                                        WilHeader(Library).Lib_Info(Image).Image = NewImage
                                    End If
                                End If

                                'LOAD TOP LAYER
                                TopLibrary = CELLINFO(tx, ty).bTopFile
                                TopImg = CELLINFO(tx, ty).wTopImg
                                ' Top images are tried only while their entry is neither Loading
                                ' nor Loaded.
                                If CELLINFO(tx, ty).TopImage AndAlso TopImg < WilHeader(TopLibrary).Lib_Info.Length AndAlso WilHeader(TopLibrary).Lib_Info(TopImg).Loading = False AndAlso WilHeader(TopLibrary).Lib_Info(TopImg).Loaded = False Then
                                    Picture = CType(GetDataForWil(TopLibrary, TopImg, True), Bitmap)

                                    If Picture Is Nothing Then
                                        WilHeader(TopLibrary).Lib_Info(TopImg).Loading = True
                                        Dim NewImage As Bitmap = WilLoader.LoadWilImage(GetDataString(TopLibrary, TopImg, False), TopLibrary, TopImg)
                                        If NewImage IsNot Nothing Then
                                            NewImage.MakeTransparent(Color.FromArgb(0, 0, 0, 0))
                                            WilHeader(TopLibrary).Lib_Info(TopImg).Loading = False
                                            WilHeader(TopLibrary).Lib_Info(TopImg).Loaded = True
                                        End If
                                        WilHeader(TopLibrary).Lib_Info(TopImg).Image = NewImage

                                    End If

                                End If

                            End If
                        Next ty
                    Next tx

                End If
            Catch ex As Exception

            End Try
        Loop

    End Sub
    ''' <summary>
    ''' Render loop run from Application.Idle on the UI thread. It draws frame after frame until a
    ''' message arrives, then returns so the message can be handled, and Idle calls it again once
    ''' the queue is empty.
    ''' </summary>
    Sub MapView()
        Do While _AppIsIdle()
            If MAPFILEHEADER.MapLoaded = True And RunningMode = True Then
                MouseEv()
                DrawNow()
            Else
                ' Without focus or a loaded map there is no scrolling, and the 100 ms pause limits
                ' redraws to about ten per second.
                System.Threading.Thread.Sleep(100)
                DrawNow()
            End If
            ' Pacing is based on the last window's rate: 17 or more sleeps 7 ms, 16 yields with
            ' Sleep(0), and 15 or fewer runs without pausing.
            Select Case FPSShow
                Case Is >= 17
                    System.Threading.Thread.Sleep(7)
                Case Is > 15
                    System.Threading.Thread.Sleep(0)
            End Select
        Loop
        ' Reached only after a message has stopped the loop; in running mode the UI thread pauses
        ' 10 ms before handling it.
        If RunningMode = True Then System.Threading.Thread.Sleep(10)
    End Sub

    ''' <summary>
    ''' Tests whether the calling thread's message queue is empty.
    ''' </summary>
    Shared Function _AppIsIdle() As Boolean
        Dim msg As MessageStruct
        ' With no window handle and no filter range, the call looks at any message for this
        ' thread, and flags 0 leave the message in the queue; a result of 0 means no message is
        ' waiting.
        Return PeekMessage(msg, IntPtr.Zero, 0, 0, 0) = 0
    End Function

    '------------------ Forms Functions
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Jump position; the tile offsets are half the cell offsets, as elsewhere in the form.
        ViewOffsetX = 207
        ViewOffsetY = 175
        CellOffsetX = 414
        CellOffsetY = 350
    End Sub

    Private Sub Viewer_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        ' Gaining focus switches MapView into scrolling mode.
        RunningMode = True
    End Sub

    Private Sub Viewer_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Only Enter opens the position prompts; other keys are ignored.
        If Not e.KeyCode = Keys.Enter Then Exit Sub
        Try
            ' The typed text is converted to a number for the comparisons below. Text that does
            ' not convert raises an exception, which the Catch swallows, leaving any offset not
            ' yet set unchanged.
            Dim NewX = InputBox("Input the NewX Position: (MAX: " & MAPFILEHEADER.shWidth & ")", "Input Value", CellOffsetX)
            Dim NewY = InputBox("Input the NewY Position: (MAX: " & MAPFILEHEADER.shHeight & ")", "Input Value", CellOffsetY)
            ' Negative values are ignored, and values past the map are capped later by the draw
            ' and loader methods. NewX = 101 sets CellOffsetX = 101 and ViewOffsetX = 50.5, which
            ' rounds to 50.
            If NewX >= 0 Then
                ViewOffsetX = NewX / 2
                CellOffsetX = NewX
            End If
            If NewY >= 0 Then
                ViewOffsetY = NewY / 2
                CellOffsetY = NewY
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Viewer_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
    End Sub

    Private Sub Viewer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' MainTile refers to the same bitmap object as the back buffer.
        MainTile = BackGroundPng
        ' Antialiasing applies to the outlines drawn through gr.
        gr.SmoothingMode = SmoothingMode.AntiAlias
        ' MapView runs on the UI thread whenever the message queue empties, so all drawing and
        ' Me.Refresh calls happen on that thread.
        AddHandler Application.Idle, AddressOf MapView
        ' The loaders fill WilHeader's images for the view until StopThread is set.
        MapWilLoader.Start() : MapWilLoader2.Start()
        Me.Show()
    End Sub

    Private Sub Viewer_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        ' Losing focus stops scrolling; MapView keeps drawing at the slower pace.
        RunningMode = False
    End Sub

    Private Sub Viewer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' MouseEv reads this flag on each frame to decide whether to scroll.
        IsMouseDown = True
    End Sub

    Private Sub Viewer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        IsMouseDown = False
    End Sub

    ''' <summary>
    ''' Drains the AsynLoader queue. Each slot marked Used is loaded through WilLoader.LoadWilImage,
    ''' made transparent if Trans is set, stored in WilHeader with its Loading flag cleared, and
    ''' reset for reuse. The image is stored even when the load returned Nothing.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        'LOAD ANIMATION IMAGES
        If MAPFILEHEADER.MapLoaded = True Then
            Dim Index As Integer = -1
            Dim NewImage As Bitmap = Nothing
            ' All used slots are handled in a single tick, in index order.
            For i As Integer = 0 To AsynLoader.Length - 1
                If AsynLoader(i).Used = True Then
                    Index = i
                    NewImage = Nothing
                    NewImage = WilLoader.LoadWilImage(AsynLoader(i).TFile, AsynLoader(i).FileID, AsynLoader(i).ImageID)
                    If AsynLoader(i).Trans = True AndAlso NewImage IsNot Nothing Then
                        NewImage.MakeTransparent(Color.FromArgb(0, 0, 0, 0))
                    End If
                    WilHeader(AsynLoader(i).FileID).Lib_Info(AsynLoader(i).ImageID).Loading = False
                    WilHeader(AsynLoader(i).FileID).Lib_Info(AsynLoader(i).ImageID).Image = NewImage
                    With AsynLoader(i)
                        .Used = False : .FileID = 0 : .ImageID = 0 : .Loading = False : .TFile = "" : .Trans = False
                    End With
                End If
            Next
            ' Index stays -1 only when no slot was used, so the array is cut back to a single slot
            ' only while the queue is idle and no pending entry can be lost; ReDim without
            ' Preserve leaves that slot at default values.
            If Index = -1 Then ReDim AsynLoader(0)
        End If
    End Sub

End Class
