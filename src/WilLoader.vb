' Reads indexed 16-bit image libraries: an index file gives each image's byte offset in a data
' file, and each image there starts with a header read as 21 bytes, followed by run-coded rows
' that are expanded into 24-bit bitmaps. There are two separate sets of state. LoadWixType2 fills
' WilHeader, which LoadWilImage reads, and LoadWixViewer fills WilH, which LoadWil and
' LoadWilType2 read. An index must be loaded into slot LibNum before any image from that slot is
' decoded, and the caller must already have sized the outer arrays so that LibNum exists, because
' nothing here resizes them. Decoding writes pixels through g_PixBytes, and LockBitmap and
' UnlockBitmap bracket every such write.
Imports System.IO

Module WilLoader
    ''' <summary>
    ''' One loaded index: Lib_Info holds Total_Index entries, and entry k is taken from slot k+1 of
    ''' the index table.
    ''' </summary>
    Structure TWix_Header
        Dim Lib_Info() As TWil_Img_Header
        ''' <summary>
        ''' One less than the count stored in the index file, and equal to the number of Lib_Info
        ''' entries.
        ''' </summary>
        Dim Total_Index As Integer
    End Structure
    ''' <summary>
    ''' Per-image entry. FileOffset comes from the index; the sizes, offsets and libCheck come from
    ''' the image header on each decode.
    ''' </summary>
    Structure TWil_Img_Header
        ''' <summary>
        ''' Set from image header bytes 0-1 on each decode (Height from bytes 2-3); when both are
        ''' zero the image counts as empty.
        ''' </summary>
        Dim Width As Integer
        Dim Height As Integer
        ''' <summary>
        ''' Stored in 16 bits and taken as signed, so raw values from 32768 up become negative;
        ''' Offset_Y comes from bytes 6-7 the same way.
        ''' </summary>
        Dim Offset_X As Short
        Dim Offset_Y As Short
        ''' <summary>
        ''' Byte 8 of the image header, stored as read.
        ''' </summary>
        Dim Shadow_Type As Byte
        ''' <summary>
        ''' Signed like Offset_X, from header bytes 9-10; Shadoww_Offset_Y uses bytes 11-12.
        ''' </summary>
        Dim Shadoww_Offset_X As Short
        Dim Shadoww_Offset_Y As Short
        ''' <summary>
        ''' Cached bitmap: when it is set and HaveImage is True, LoadWilType2 and LoadWilImage
        ''' return it without opening the file.
        ''' </summary>
        Dim Image As Bitmap
        Dim Loading As Boolean
        Dim Loaded As Boolean
        ''' <summary>
        ''' Decimal text of the offset read from the index, turned back into a number by implicit
        ''' conversion wherever it is used as a Long.
        ''' </summary>
        Dim FileOffset As String
        ''' <summary>
        ''' True only when the index offset is above zero; LoadWilImage returns Nothing for entries
        ''' where it is False.
        ''' </summary>
        Dim HaveImage As Boolean
        ''' <summary>
        ''' Byte length of the pixel data, which is the header's count doubled; this many bytes are
        ''' read starting at the pixel offset.
        ''' </summary>
        Dim WilSize As Long
        ''' <summary>
        ''' Header bytes 17-20; zero means the pixels start 21 bytes after the image offset, and any
        ''' other value means they start at 17.
        ''' </summary>
        Dim libCheck As Integer
        ''' <summary>
        ''' Ends up as 2 when libCheck is zero and 1 otherwise.
        ''' </summary>
        Dim LibType As Integer
    End Structure

    Structure TWil_Header
        Dim Valid As Byte
        Dim Lib_Info() As Char
        Dim Lib_Version As Integer
        Dim Total_Index As Integer
    End Structure

    ''' <summary>
    ''' Index state written by LoadWixType2 and read by LoadWilImage; the element at LibNum must
    ''' exist before either is called.
    ''' </summary>
    Public WilHeader() As TWix_Header
    ''' <summary>
    ''' Second index state, written by LoadWixViewer and read by LoadWil and LoadWilType2.
    ''' </summary>
    Public WilH() As TWix_Header
    ''' <summary>
    ''' Five-bit field mask: 31 is binary 11111.
    ''' </summary>
    Dim BlueMask As Integer = 31
    Dim blueShift As Integer
    Dim blueScale As Object
    ''' <summary>
    ''' Finds the first clear bit of BlueMask. With 31 that is bit 5, so blueShift = 5 and blueScale
    ''' = 255 / (31 &lt;&lt; 5) = 255 / 992, about 0.257, stored boxed as Object.
    ''' </summary>
    Sub InitWilUtils()
        Dim nBit As Integer
        For nBit = 0 To BlueMask
            If ((BlueMask >> nBit) And 1) = 0 Then
                blueShift = nBit
                Exit For
            End If
        Next
        blueScale = 255.0F / (BlueMask << blueShift)
    End Sub


    ''' <summary>
    ''' Loads the index into WilHeader(LibNum). The four bytes at file offset 20 give a count, and
    ''' each later four-byte slot gives one image offset. ReDim Preserve keeps any entries already
    ''' in that slot, including their cached Images, so reloading an index reuses those entries by
    ''' position.
    ''' </summary>
    Sub LoadWixType2(ByVal Filename As String, ByVal LibNum As Integer)
        'New WilMaker
        Dim i As Integer
        Dim Stream As New System.IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        ' New Byte(n) has n+1 elements, so the buffer is one byte longer than the file; reading
        ' from offset 20 fills at most the first Length-20 bytes.
        Dim pBuff As Byte() = New Byte(CType(Stream.Length, Int32)) {}
        ' After this seek, pBuff(0) holds file byte 20, and every index below is relative to that
        ' point.
        Stream.Seek(20, SeekOrigin.Begin)
        Stream.Read(pBuff, 0, Stream.Length)
        ' The stored count minus one: a count of 3 gives Total_Index 2 and two entries,
        ' Lib_Info(0) and Lib_Info(1).
        WilHeader(LibNum).Total_Index = MakeInt32(MakeUInt16(pBuff(0), pBuff(1)), MakeUInt16(pBuff(2), pBuff(3))) - 1
        ReDim Preserve WilHeader(LibNum).Lib_Info(WilHeader(LibNum).Total_Index - 1)

        ' Entry i-1 reads slot i at pBuff(4+4i), so the slot at pBuff(4..7) is never read. For i =
        ' 1 the offset comes from pBuff(8..11), which is file bytes 28-31.
        For i = 1 To WilHeader(LibNum).Total_Index
            WilHeader(LibNum).Lib_Info(i - 1).FileOffset = MakeInt32(MakeUInt16(pBuff(4 + (i * 4)), pBuff(5 + (i * 4))), MakeUInt16(pBuff(6 + (i * 4)), pBuff(7 + (i * 4))))
            ' An offset of zero leaves HaveImage False, which marks the entry as empty.
            If CLng(WilHeader(LibNum).Lib_Info(i - 1).FileOffset) > 0 Then
                WilHeader(LibNum).Lib_Info(i - 1).HaveImage = True
            End If
        Next i
        Stream.Close()
    End Sub

    ''' <summary>
    ''' Parses the index the same way as LoadWixType2 but into WilH. It closes the stream before
    ''' parsing, and its ReDim has no Preserve, so reloading replaces every entry in the slot and
    ''' drops any cached Images.
    ''' </summary>
    Sub LoadWixViewer(ByVal Filename As String, ByVal LibNum As Integer)
        'New WilMaker
        Dim i As Integer
        Dim Stream As New System.IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Dim pBuff As Byte() = New Byte(CType(Stream.Length, Int32)) {}
        Stream.Seek(20, SeekOrigin.Begin)
        Stream.Read(pBuff, 0, Stream.Length)

        Stream.Close()
        Stream.Dispose()
        WilH(LibNum).Total_Index = MakeInt32(MakeUInt16(pBuff(0), pBuff(1)), MakeUInt16(pBuff(2), pBuff(3))) - 1
        ReDim WilH(LibNum).Lib_Info(WilH(LibNum).Total_Index - 1)

        For i = 1 To WilH(LibNum).Total_Index
            WilH(LibNum).Lib_Info(i - 1).FileOffset = MakeInt32(MakeUInt16(pBuff(4 + (i * 4)), pBuff(5 + (i * 4))), MakeUInt16(pBuff(6 + (i * 4)), pBuff(7 + (i * 4))))
            If CLng(WilH(LibNum).Lib_Info(i - 1).FileOffset) > 0 Then
                WilH(LibNum).Lib_Info(i - 1).HaveImage = True
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Decodes image ImageNumber of WilH(LibNum) from Filename and hands the result to
    ''' Form1.MainTile instead of returning it. MainTile is left unchanged when the file cannot be
    ''' opened or both sizes are zero. It is set to Nothing when any later step throws.
    ''' </summary>
    Sub LoadWilType2(ByVal Filename As String, ByVal LibNum As Integer, ByVal ImageNumber As Integer)
        Try

            ' A cached bitmap short-circuits the whole decode, and the file is never opened.
            If WilH(LibNum).Lib_Info(ImageNumber).HaveImage AndAlso WilH(LibNum).Lib_Info(ImageNumber).Image IsNot Nothing Then
                Form1.MainTile = WilH(LibNum).Lib_Info(ImageNumber).Image
                Exit Sub
            End If

            Dim Stream As System.IO.FileStream
            Try
                Stream = New System.IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Catch ex As Exception
                Exit Sub
            End Try
            ' New Byte(20) holds 21 bytes, which is the whole image header: sizes, offsets, shadow
            ' data, length and libCheck.
            Dim pBuff As Byte() = New Byte(20) {}
            Dim ImageOffset As Long
            Dim PixelOffset As Long

            ' The index holds FileOffset as text.
            ImageOffset = WilH(LibNum).Lib_Info(ImageNumber).FileOffset 'Wix offset
            ' FileOffset was converted to Long just above; text that is not a number throws there,
            ' and the outer Catch then sets MainTile to Nothing.
            Stream.Seek(ImageOffset, SeekOrigin.Begin) 'Set offset Wix
            Stream.Read(pBuff, 0, 21) 'Read Imageinfo

            WilH(LibNum).Lib_Info(ImageNumber).Width = MakeUInt16(pBuff(0), pBuff(1))
            WilH(LibNum).Lib_Info(ImageNumber).Height = MakeUInt16(pBuff(2), pBuff(3))
            ' New Sizing stuff
            Dim TextureWidth As UInt16 = WilH(LibNum).Lib_Info(ImageNumber).Width
            Dim TextureHeight As UInt16 = WilH(LibNum).Lib_Info(ImageNumber).Height
            ' This check treats only both-zero as empty. A single zero dimension fails later, when
            ' the bitmap is built, and ends in the outer Catch.
            If TextureWidth = 0 AndAlso TextureHeight = 0 Then Stream.Close() : Exit Sub
            ' New sizing stuff end
            Dim TempUINT16 As UInt16
            TempUINT16 = MakeUInt16(pBuff(4), pBuff(5))
            ' Two's complement from 16 bits: 65535 - 65536 = -1, 32768 becomes -32768, and 32767
            ' stays as it is.
            If TempUINT16 >= 32768 Then
                WilH(LibNum).Lib_Info(ImageNumber).Offset_X = TempUINT16 - 65536
            Else
                WilH(LibNum).Lib_Info(ImageNumber).Offset_X = TempUINT16
            End If
            TempUINT16 = MakeUInt16(pBuff(6), pBuff(7))

            If TempUINT16 >= 32768 Then
                WilH(LibNum).Lib_Info(ImageNumber).Offset_Y = TempUINT16 - 65536
            Else
                WilH(LibNum).Lib_Info(ImageNumber).Offset_Y = TempUINT16
            End If
            WilH(LibNum).Lib_Info(ImageNumber).Shadow_Type = pBuff(8)

            TempUINT16 = MakeUInt16(pBuff(9), pBuff(10))
            If TempUINT16 >= 32768 Then
                WilH(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_X = TempUINT16 - 65536
            Else
                WilH(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_X = TempUINT16
            End If
            TempUINT16 = MakeUInt16(pBuff(11), pBuff(12))
            If TempUINT16 >= 32768 Then
                WilH(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_Y = TempUINT16 - 65536
            Else
                WilH(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_Y = TempUINT16
            End If

            Dim Size As Long
            ' Bytes 13-16 give the pixel data length. Doubling it gives the byte count for the
            ' read below, which matches the 16-bit words the decoder steps through: 500 becomes
            ' 1000 bytes.
            Size = MakeInt32(MakeUInt16(pBuff(13), pBuff(14)), MakeUInt16(pBuff(15), pBuff(16)))
            Size *= 2 ' Yes, i Know its retarded, but thats what it says (wasted an hour on this)
            WilH(LibNum).Lib_Info(ImageNumber).WilSize = Size 'Nicht Size des Imagetiles.. komischerweise zwei mehr als richtig ist..

            WilH(LibNum).Lib_Info(ImageNumber).libCheck = MakeInt32(MakeUInt16(pBuff(17), pBuff(18)), MakeUInt16(pBuff(19), pBuff(20)))

            ' The two blocks below have one net effect. libCheck 0 gives LibType 2 with pixels 21
            ' bytes after ImageOffset. Any other value gives LibType 1 with pixels at 17, so bytes
            ' 17-20 are then read again as the start of the pixel data.
            WilH(LibNum).Lib_Info(ImageNumber).LibType = 1
            If WilH(LibNum).Lib_Info(ImageNumber).LibType = 1 Then
                If WilH(LibNum).Lib_Info(ImageNumber).libCheck = 0 Then
                    WilH(LibNum).Lib_Info(ImageNumber).LibType = 2
                    PixelOffset = ImageOffset + 21
                Else
                    PixelOffset = ImageOffset + 17
                End If
            End If
            If WilH(LibNum).Lib_Info(ImageNumber).LibType = 2 Then
                If (WilH(LibNum).Lib_Info(ImageNumber).libCheck = 0) Then
                    PixelOffset = ImageOffset + 21
                Else
                    WilH(LibNum).Lib_Info(ImageNumber).LibType = 1
                    PixelOffset = ImageOffset + 17
                End If
            End If

            ' This allocates Size+1 bytes, but only WilSize bytes are read, so the last element
            ' stays zero.
            ReDim pBuff(CType(Size, Int32))
            Stream.Seek(PixelOffset, SeekOrigin.Begin) 'Set Offset
            Stream.Read(pBuff, 0, CType(WilH(LibNum).Lib_Info(ImageNumber).WilSize, Int32))
            Stream.Close()
            Stream.Dispose()
            ' DrawCount counts pixels placed in the current row, OffSet is the byte position
            ' inside the row, and RowOffset is where the row starts in pBuff.
            Dim DrawCount As UInt32
            Dim OffSet As UInt32
            Dim RowOffset As UInt32 = 0
            Dim LineOffset As UInt32 = 0
            Dim CY As UInt16 = TextureHeight - 1
            Dim x, y As UInt16
            Dim bits As Bitmap = New Bitmap(TextureWidth, TextureHeight, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Dim ibit As Integer
            ' Between LockBitmap and UnlockBitmap, pixel bytes are addressed as if each row in
            ' g_PixBytes is exactly TextureWidth*3 bytes long.
            LockBitmap(bits) ' Lock bits for fast writing
            ibit = 0
            For y = 0 To CY
                DrawCount = 0
                ' Each row starts at its own place, however many pixels the row before drew.
                ibit = CInt(y) * TextureWidth * 3
                OffSet = 0
                LineOffset = OffSet + RowOffset
                ' The first word of each row is the row's length in 16-bit words, counting this
                ' word itself.
                Dim PixelCount As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                OffSet += 2

                If PixelCount >= 1 Then
                    ' OffSet/2 is the number of words consumed in the row so far, including the
                    ' count word. Example: a count of 5, then 193, 2 and two pixel words, uses
                    ' 2+2+2+4 = 10 bytes; 10/2 = 5, so the row ends.
                    While ((OffSet / 2.0) < PixelCount)
                        LineOffset = OffSet + RowOffset
                        Dim [cByte] As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                        OffSet += 2

                        ' Command word: 192 and 194 skip pixels, 193 starts a run of literal
                        ' pixels, and any other value is consumed with no effect.
                        Select Case [cByte]
                            Case 192, 194

                                LineOffset = OffSet + RowOffset
                                Dim uiSkip As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                                OffSet += 2
                                ' uiDY chooses the skip. With width 100, a skip of 40 gives 39 and
                                ' moves 40 pixels (120 bytes). A skip of 150 gives 149, which is
                                ' over the width, so DrawCount grows by 100 and ibit by 297. A
                                ' skip of exactly 101 gives 100, which equals the width, matches
                                ' neither case, and moves nothing.
                                Dim uiDY As UInt16 = uiSkip - 1

                                Select Case uiDY
                                    Case Is > TextureWidth
                                        DrawCount += TextureWidth
                                        ibit += ((TextureWidth) - 1) * 3
                                    Case Is < TextureWidth
                                        DrawCount += uiSkip
                                        ibit += uiSkip * 3
                                End Select

                            Case 193
                                LineOffset = OffSet + RowOffset
                                Dim uiSkip As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                                OffSet += 2
                                ' A pixel word is read only while the row still has room. Once
                                ' DrawCount reaches TextureWidth, the remaining iterations neither
                                ' write a pixel nor advance OffSet.
                                For x = 0 To uiSkip - 1 ' Draw This Line Of The Mask
                                    If DrawCount < TextureWidth Then
                                        LineOffset = OffSet + RowOffset
                                        Dim pixel As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                                        OffSet += 2
                                        ' The three bytes come from the 16-bit pixel: the first is
                                        ' (pixel And 31) << 3, the second is bits 3-10, and the
                                        ' third is bits 8-15. For &HFFFF that gives 248, 255, 255,
                                        ' and for &H001F it gives 248, 3, 0.
                                        g_PixBytes(ibit) = ((pixel << 5) * 0.25) And 255
                                        ibit += 1
                                        g_PixBytes(ibit) = (pixel >> 3) And 255
                                        ibit += 1
                                        g_PixBytes(ibit) = (pixel >> 8) And 255
                                        ibit += 1
                                        DrawCount += 1
                                    End If
                                Next x
                        End Select
                    End While
                End If
                ' The next row starts exactly where this one ended, so rows lie back to back in
                ' pBuff, and a wrong count in one row shifts every row after it.
                RowOffset += OffSet
            Next y

            UnlockBitmap(bits) ' Unlock bits after working with it
            ' The finished bitmap is handed over only through Form1.MainTile.
            Form1.MainTile = bits
        Catch ex As Exception
            ' This catches any failure after the open, including indexing past the end of pBuff
            ' when the row data runs longer than the bytes read.
            Form1.MainTile = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Runs the same decode as LoadWilType2 over WilH but returns the bitmap. It always reads the
    ''' file, without checking HaveImage or the Image cache, and it overwrites the entry's header
    ''' fields on every call. It returns Nothing when the file cannot be opened, when both sizes are
    ''' zero, or when any step throws.
    ''' </summary>
    Function LoadWil(ByVal Filename As String, ByVal LibNum As Integer, ByVal ImageNumber As Integer) As Bitmap
        Try
            Dim Stream As System.IO.FileStream
            Try
                Stream = New System.IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Catch ex As Exception
                Return Nothing
            End Try
            ' Room for the 21 header bytes; the same array is later reallocated to hold the pixel
            ' data.
            Dim pBuff As Byte() = New Byte(20) {}
            Dim ImageOffset As Long
            Dim PixelOffset As Long

            ImageOffset = WilH(LibNum).Lib_Info(ImageNumber).FileOffset 'Wix offset
            Stream.Seek(ImageOffset, SeekOrigin.Begin) 'Set offset Wix
            Stream.Read(pBuff, 0, 21) 'Read Imageinfo

            WilH(LibNum).Lib_Info(ImageNumber).Width = MakeUInt16(pBuff(0), pBuff(1))
            WilH(LibNum).Lib_Info(ImageNumber).Height = MakeUInt16(pBuff(2), pBuff(3))
            ' New Sizing stuff
            Dim TextureWidth As UInt16 = WilH(LibNum).Lib_Info(ImageNumber).Width
            Dim TextureHeight As UInt16 = WilH(LibNum).Lib_Info(ImageNumber).Height
            ' The stream is closed before this early Return; on every other path it is closed
            ' after the pixel read.
            If TextureWidth = 0 AndAlso TextureHeight = 0 Then Stream.Close() : Return Nothing
            ' New sizing stuff end
            Dim TempUINT16 As UInt16
            TempUINT16 = MakeUInt16(pBuff(4), pBuff(5))
            If TempUINT16 >= 32768 Then
                WilH(LibNum).Lib_Info(ImageNumber).Offset_X = TempUINT16 - 65536
            Else
                WilH(LibNum).Lib_Info(ImageNumber).Offset_X = TempUINT16
            End If
            TempUINT16 = MakeUInt16(pBuff(6), pBuff(7))

            If TempUINT16 >= 32768 Then
                WilH(LibNum).Lib_Info(ImageNumber).Offset_Y = TempUINT16 - 65536
            Else
                WilH(LibNum).Lib_Info(ImageNumber).Offset_Y = TempUINT16
            End If
            WilH(LibNum).Lib_Info(ImageNumber).Shadow_Type = pBuff(8)

            TempUINT16 = MakeUInt16(pBuff(9), pBuff(10))
            If TempUINT16 >= 32768 Then
                WilH(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_X = TempUINT16 - 65536
            Else
                WilH(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_X = TempUINT16
            End If
            TempUINT16 = MakeUInt16(pBuff(11), pBuff(12))
            If TempUINT16 >= 32768 Then
                WilH(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_Y = TempUINT16 - 65536
            Else
                WilH(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_Y = TempUINT16
            End If

            Dim Size As Long
            Size = MakeInt32(MakeUInt16(pBuff(13), pBuff(14)), MakeUInt16(pBuff(15), pBuff(16)))
            Size *= 2 ' Yes, i Know its retarded, but thats what it says (wasted an hour on this)
            WilH(LibNum).Lib_Info(ImageNumber).WilSize = Size 'Nicht Size des Imagetiles.. komischerweise zwei mehr als richtig ist..

            ' libCheck is read on every call, so LibType and the pixel offset always follow the
            ' current contents of the file.
            WilH(LibNum).Lib_Info(ImageNumber).libCheck = MakeInt32(MakeUInt16(pBuff(17), pBuff(18)), MakeUInt16(pBuff(19), pBuff(20)))

            WilH(LibNum).Lib_Info(ImageNumber).LibType = 1
            If WilH(LibNum).Lib_Info(ImageNumber).LibType = 1 Then
                If WilH(LibNum).Lib_Info(ImageNumber).libCheck = 0 Then
                    WilH(LibNum).Lib_Info(ImageNumber).LibType = 2
                    PixelOffset = ImageOffset + 21
                Else
                    PixelOffset = ImageOffset + 17
                End If
            End If
            If WilH(LibNum).Lib_Info(ImageNumber).LibType = 2 Then
                If (WilH(LibNum).Lib_Info(ImageNumber).libCheck = 0) Then
                    PixelOffset = ImageOffset + 21
                Else
                    WilH(LibNum).Lib_Info(ImageNumber).LibType = 1
                    PixelOffset = ImageOffset + 17
                End If
            End If

            ReDim pBuff(CType(Size, Int32))
            Stream.Seek(PixelOffset, SeekOrigin.Begin) 'Set Offset
            ' This reads WilSize bytes, the same value as Size, which was just stored in the
            ' entry.
            Stream.Read(pBuff, 0, CType(WilH(LibNum).Lib_Info(ImageNumber).WilSize, Int32))
            Stream.Close()
            Stream.Dispose()
            Dim DrawCount As UInt32
            Dim OffSet As UInt32
            Dim RowOffset As UInt32 = 0
            Dim LineOffset As UInt32 = 0
            Dim CY As UInt16 = TextureHeight - 1
            Dim x, y As UInt16
            ' New pixels that no 193 run touches keep whatever g_PixBytes holds for them once the
            ' bitmap is locked.
            Dim bits As Bitmap = New Bitmap(TextureWidth, TextureHeight, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            LockBitmap(bits) ' Lock bits for fast writing
            Dim ibit As Integer = 0
            For y = 0 To CY
                DrawCount = 0
                ' Each row starts at its own place, however many pixels the row before drew.
                ibit = CInt(y) * TextureWidth * 3
                OffSet = 0
                LineOffset = OffSet + RowOffset
                Dim PixelCount As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                OffSet += 2

                If PixelCount >= 1 Then
                    ' If PixelCount is 1, the count word alone fills the row, and the row takes
                    ' only 2 bytes in pBuff.
                    While ((OffSet / 2.0) < PixelCount)

                        LineOffset = OffSet + RowOffset
                        Dim [cByte] As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                        OffSet += 2

                        Select Case [cByte]
                            Case 192, 194

                                LineOffset = OffSet + RowOffset
                                Dim uiSkip As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                                OffSet += 2
                                Dim uiDY As UInt16 = uiSkip - 1

                                Select Case uiDY
                                    Case Is > TextureWidth
                                        DrawCount += TextureWidth
                                        ibit += ((TextureWidth) - 1) * 3
                                    ' A skip of 0 would make uiDY wrap below zero, so only skips
                                    ' of at least 1 reach this comparison meaningfully.
                                    Case Is < TextureWidth
                                        DrawCount += uiSkip
                                        ibit += uiSkip * 3
                                End Select

                            Case 193
                                LineOffset = OffSet + RowOffset
                                Dim uibr As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                                OffSet += 2
                                For x = 0 To uibr - 1 ' Draw This Line Of The Mask
                                    If DrawCount < TextureWidth Then
                                        LineOffset = OffSet + RowOffset
                                        Dim pixel As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                                        OffSet += 2
                                        ' The first byte keeps only the low five bits of the
                                        ' pixel, shifted up by three, so its values run in steps
                                        ' of 8 from 0 to 248.
                                        g_PixBytes(ibit) = ((pixel << 5) * 0.25) And 255
                                        ibit += 1
                                        g_PixBytes(ibit) = (pixel >> 3) And 255
                                        ibit += 1
                                        g_PixBytes(ibit) = (pixel >> 8) And 255
                                        ibit += 1
                                        DrawCount += 1
                                    End If
                                Next x
                        End Select

                    End While
                End If

                ' RowOffset only grows, so a later row can never re-read words that belong to an
                ' earlier row.
                RowOffset += OffSet
            Next y

            UnlockBitmap(bits) ' Unlock bits after working with it
            Return bits

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Decodes from WilHeader, the index loaded by LoadWixType2. It returns the cached Image when
    ''' one exists and Nothing for entries without an offset, so unlike LoadWil it never seeks for
    ''' an empty entry.
    ''' </summary>
    Function LoadWilImage(ByVal Filename As String, ByVal LibNum As Integer, ByVal ImageNumber As Integer) As Bitmap
        Try

            If WilHeader(LibNum).Lib_Info(ImageNumber).HaveImage AndAlso WilHeader(LibNum).Lib_Info(ImageNumber).Image IsNot Nothing Then
                Return WilHeader(LibNum).Lib_Info(ImageNumber).Image
            End If
            ' OrElse keeps CInt away from entries whose FileOffset was never set.
            If WilHeader(LibNum).Lib_Info(ImageNumber).HaveImage = False OrElse CInt(WilHeader(LibNum).Lib_Info(ImageNumber).FileOffset) = 0 Then
                Return Nothing
            End If
            Dim Stream As System.IO.FileStream
            Try
                Stream = New System.IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Catch ex As Exception
                Return Nothing
            End Try

            ' The buffer, offsets and sizes are locals of this call; only the WilHeader entry is
            ' shared.
            Dim pBuff As Byte() = New Byte(20) {}
            Dim ImageOffset As Long
            Dim PixelOffset As Long
            Dim TextureWidth As UInt16
            Dim TextureHeight As UInt16
            Dim Size As Long


            ImageOffset = WilHeader(LibNum).Lib_Info(ImageNumber).FileOffset 'Wix offset
            Stream.Seek(ImageOffset, SeekOrigin.Begin) 'Set offset Wix
            ' The seek and read run before the lock, on this call's own stream, so the file access
            ' is not serialized.
            Stream.Read(pBuff, 0, 21) 'Read Imageinfo
            ' The lock guards the writes to the shared WilHeader entry and the reads of
            ' TextureWidth, TextureHeight, Size and PixelOffset taken from it. Returning inside it
            ' still releases the lock.
            SyncLock GetType(WilLoader)
                WilHeader(LibNum).Lib_Info(ImageNumber).Width = MakeUInt16(pBuff(0), pBuff(1))
                WilHeader(LibNum).Lib_Info(ImageNumber).Height = MakeUInt16(pBuff(2), pBuff(3))
                ' New Sizing stuff
                TextureWidth = WilHeader(LibNum).Lib_Info(ImageNumber).Width
                TextureHeight = WilHeader(LibNum).Lib_Info(ImageNumber).Height
                ' Stream.Close runs before this Return, so leaving the lock here also leaves no
                ' open file.
                If TextureWidth = 0 AndAlso TextureHeight = 0 Then Stream.Close() : Return Nothing
                ' New sizing stuff end
                Dim TempUINT16 As UInt16
                TempUINT16 = MakeUInt16(pBuff(4), pBuff(5))
                If TempUINT16 >= 32768 Then
                    WilHeader(LibNum).Lib_Info(ImageNumber).Offset_X = TempUINT16 - 65536
                Else
                    WilHeader(LibNum).Lib_Info(ImageNumber).Offset_X = TempUINT16
                End If
                TempUINT16 = MakeUInt16(pBuff(6), pBuff(7))

                If TempUINT16 >= 32768 Then
                    WilHeader(LibNum).Lib_Info(ImageNumber).Offset_Y = TempUINT16 - 65536
                Else
                    WilHeader(LibNum).Lib_Info(ImageNumber).Offset_Y = TempUINT16
                End If
                WilHeader(LibNum).Lib_Info(ImageNumber).Shadow_Type = pBuff(8)

                TempUINT16 = MakeUInt16(pBuff(9), pBuff(10))
                If TempUINT16 >= 32768 Then
                    WilHeader(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_X = TempUINT16 - 65536
                Else
                    WilHeader(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_X = TempUINT16
                End If
                TempUINT16 = MakeUInt16(pBuff(11), pBuff(12))
                If TempUINT16 >= 32768 Then
                    WilHeader(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_Y = TempUINT16 - 65536
                Else
                    WilHeader(LibNum).Lib_Info(ImageNumber).Shadoww_Offset_Y = TempUINT16
                End If

                ' Size and PixelOffset are taken inside the lock and used after it as this call's
                ' own copies.
                Size = MakeInt32(MakeUInt16(pBuff(13), pBuff(14)), MakeUInt16(pBuff(15), pBuff(16)))
                Size *= 2 ' Yes, i Know its retarded, but thats what it says (wasted an hour on this)
                WilHeader(LibNum).Lib_Info(ImageNumber).WilSize = Size 'Nicht Size des Imagetiles.. komischerweise zwei mehr als richtig ist..

                WilHeader(LibNum).Lib_Info(ImageNumber).libCheck = MakeInt32(MakeUInt16(pBuff(17), pBuff(18)), MakeUInt16(pBuff(19), pBuff(20)))

                WilHeader(LibNum).Lib_Info(ImageNumber).LibType = 1
                If WilHeader(LibNum).Lib_Info(ImageNumber).LibType = 1 Then
                    If WilHeader(LibNum).Lib_Info(ImageNumber).libCheck = 0 Then
                        WilHeader(LibNum).Lib_Info(ImageNumber).LibType = 2
                        PixelOffset = ImageOffset + 21
                    Else
                        PixelOffset = ImageOffset + 17
                    End If
                End If
                If WilHeader(LibNum).Lib_Info(ImageNumber).LibType = 2 Then
                    If (WilHeader(LibNum).Lib_Info(ImageNumber).libCheck = 0) Then
                        PixelOffset = ImageOffset + 21
                    Else
                        WilHeader(LibNum).Lib_Info(ImageNumber).LibType = 1
                        PixelOffset = ImageOffset + 17
                    End If
                End If
            End SyncLock
            ' From here on the work happens outside the lock, on locals and g_PixBytes.
            ReDim pBuff(CType(Size, Int32))
            Stream.Seek(PixelOffset, SeekOrigin.Begin) 'Set Offset
            ' WilSize is read back from the shared entry; it holds the value stored from Size
            ' inside the lock.
            Stream.Read(pBuff, 0, CType(WilHeader(LibNum).Lib_Info(ImageNumber).WilSize, Int32))
            Stream.Close()
            Stream.Dispose()
            Dim DrawCount As UInt32
            Dim OffSet As UInt32
            Dim RowOffset As UInt32 = 0
            Dim LineOffset As UInt32 = 0
            Dim CY As UInt16 = TextureHeight - 1
            Dim x, y As UInt16
            Dim bits As Bitmap = New Bitmap(TextureWidth, TextureHeight, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            LockBitmap(bits) ' Lock bits for fast writing
            Dim ibit As Integer = 0
            For y = 0 To CY
                DrawCount = 0
                ' Each row starts at its own place, however many pixels the row before drew.
                ibit = CInt(y) * TextureWidth * 3
                OffSet = 0
                LineOffset = OffSet + RowOffset
                Dim PixelCount As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                OffSet += 2

                If PixelCount >= 1 Then
                    ' The row loop works exactly as in LoadWil: it reads a count word, then
                    ' command words until OffSet/2 reaches the count.
                    While ((OffSet / 2.0) < PixelCount)
                        LineOffset = OffSet + RowOffset
                        Dim [cByte] As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                        OffSet += 2

                        Select Case [cByte]
                            Case 192, 194

                                LineOffset = OffSet + RowOffset
                                Dim uiSkip As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                                OffSet += 2
                                Dim uiDY As UInt16 = uiSkip - 1

                                Select Case uiDY
                                    ' Overlong skips move ibit by one pixel less than DrawCount,
                                    ' so after one of them ibit no longer points at pixel
                                    ' DrawCount of the row.
                                    Case Is > TextureWidth
                                        DrawCount += TextureWidth
                                        ibit += ((TextureWidth) - 1) * 3
                                    Case Is < TextureWidth
                                        DrawCount += uiSkip
                                        ibit += uiSkip * 3
                                End Select

                            Case 193
                                LineOffset = OffSet + RowOffset
                                Dim uiSkip As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                                OffSet += 2
                                For x = 0 To uiSkip - 1 ' Draw This Line Of The Mask
                                    If DrawCount < TextureWidth Then
                                        LineOffset = OffSet + RowOffset
                                        Dim pixel As UInt16 = MakeUInt16(pBuff(LineOffset), pBuff(LineOffset + 1))
                                        OffSet += 2
                                        ' Each pixel takes 2 bytes in pBuff and produces 3 bytes
                                        ' in g_PixBytes.
                                        g_PixBytes(ibit) = ((pixel << 5) * 0.25) And 255
                                        ibit += 1
                                        g_PixBytes(ibit) = (pixel >> 3) And 255
                                        ibit += 1
                                        g_PixBytes(ibit) = (pixel >> 8) And 255
                                        ibit += 1
                                        DrawCount += 1
                                    End If
                                Next x
                        End Select

                    End While
                End If

                ' Moves to the next row's count word, OffSet bytes after this row's count word.
                RowOffset += OffSet
            Next y

            UnlockBitmap(bits) ' Unlock bits after working with it

            ' The bitmap is returned without being stored in the Image field, so later calls
            ' decode it again unless a caller caches it.
            Return bits

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
