Imports System.IO

''' <summary>
''' Writes the small .map, .wix and .wil files the tests read, in the layouts that LoadMir3Map,
''' LoadWixType2 and LoadWilType2 describe.
''' </summary>
Module TestData
    Sub Put16(ByVal Bytes As Byte(), ByVal Pos As Integer, ByVal Value As Integer)
        Bytes(Pos) = Value And 255
        Bytes(Pos + 1) = (Value >> 8) And 255
    End Sub

    ''' <summary>
    ''' A W x H map (both even): description at 0, header fields at 20 to 27, 3-byte tile records
    ''' from 28 and 14-byte cell records after them, column by column. Every record starts empty.
    ''' </summary>
    Function NewMap(ByVal W As Integer, ByVal H As Integer) As Byte()
        Dim Map(28 + 3 * (W \ 2) * (H \ 2) + 14 * W * H - 1) As Byte
        Text.Encoding.ASCII.GetBytes("Test map").CopyTo(Map, 0)
        Put16(Map, 20, 3) : Put16(Map, 22, W) : Put16(Map, 24, H) : Map(26) = 1 : Map(27) = 2
        For x As Integer = 0 To W \ 2 - 1
            For y As Integer = 0 To H \ 2 - 1
                SetTile(Map, H, x, y, 255, 65535)
            Next
        Next
        For x As Integer = 0 To W - 1
            For y As Integer = 0 To H - 1
                SetCell(Map, W, H, x, y, 0, 255, 65535, 255, 65535)
            Next
        Next
        Return Map
    End Function

    Sub SetTile(ByVal Map As Byte(), ByVal H As Integer, ByVal x As Integer, ByVal y As Integer, ByVal FileIdx As Byte, ByVal TileIdx As Integer)
        Dim Pos As Integer = 28 + 3 * (x * (H \ 2) + y)
        Map(Pos) = FileIdx
        Put16(Map, Pos + 1, TileIdx)
    End Sub

    Function CellPos(ByVal W As Integer, ByVal H As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
        Return 28 + 3 * (W \ 2) * (H \ 2) + 14 * (x * H + y)
    End Function

    Sub SetCell(ByVal Map As Byte(), ByVal W As Integer, ByVal H As Integer, ByVal x As Integer, ByVal y As Integer, ByVal Animation As Byte, ByVal BotFile As Byte, ByVal BotImg As Integer, ByVal TopFile As Byte, ByVal TopImg As Integer)
        Dim Pos As Integer = CellPos(W, H, x, y)
        Map(Pos + 1) = Animation
        Map(Pos + 3) = TopFile
        Map(Pos + 4) = BotFile
        Put16(Map, Pos + 5, BotImg)
        Put16(Map, Pos + 7, TopImg)
    End Sub

    ''' <summary>
    ''' One image: a 17-byte header (width, height, offsets, shadow, size in 16-bit units), four
    ''' zero libCheck bytes when LibCheckZero, then each row as its word count and its words.
    ''' </summary>
    Function WilImage(ByVal W As Integer, ByVal H As Integer, ByVal Rows As Integer()(), Optional ByVal LibCheckZero As Boolean = True) As Byte()
        Dim Words As New List(Of Integer)
        For Each Row In Rows
            Words.Add(Row.Length + 1)
            Words.AddRange(Row)
        Next
        Dim Header As Integer = If(LibCheckZero, 21, 17)
        Dim Img(Header + 2 * Words.Count - 1) As Byte
        Put16(Img, 0, W) : Put16(Img, 2, H) : Put16(Img, 13, Words.Count)
        For i As Integer = 0 To Words.Count - 1
            Put16(Img, Header + 2 * i, Words(i))
        Next
        Return Img
    End Function

    ''' <summary>
    ''' Writes WilPath and the .wix beside it. The .wix holds the count plus one at byte 20 and
    ''' entry n's offset at 28 + 4n; a Nothing image is an empty slot with offset 0.
    ''' </summary>
    Sub WriteLibrary(ByVal WilPath As String, ParamArray Images As Byte()())
        Directory.CreateDirectory(Path.GetDirectoryName(WilPath))
        Dim Wil As New List(Of Byte)(New Byte(15) {})
        Dim Wix(28 + 4 * Images.Length + 3) As Byte
        Put16(Wix, 20, Images.Length + 1)
        For n As Integer = 0 To Images.Length - 1
            If Images(n) IsNot Nothing Then
                Put16(Wix, 28 + 4 * n, Wil.Count)
                Wil.AddRange(Images(n))
            End If
        Next
        File.WriteAllBytes(WilPath, Wil.ToArray())
        File.WriteAllBytes(Path.ChangeExtension(WilPath, "wix"), Wix)
    End Sub

    ''' <summary>
    ''' The Data folder beside the program, where GetDataForWil and GetDataString look.
    ''' </summary>
    Function DataFolder() As String
        Return Path.Combine(AppPath(), "Data")
    End Function

    ''' <summary>
    ''' A fresh main window, shown so that its Load runs as at the program's start.
    ''' </summary>
    Function ShowForm1() As Form1
        Mir3_Map_Reader.My.MyProject.Forms.Form1 = Nothing
        Dim Main As Form1 = Mir3_Map_Reader.My.MyProject.Forms.Form1
        Main.Show()
        Return Main
    End Function
End Module
