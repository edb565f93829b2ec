Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Module Mod_Bitmap
    ''' <summary>
    ''' The pixels of the locked bitmap as blue, green, red bytes, rows packed back to back (width x
    ''' 3 bytes a row, no padding). Each thread that decodes has its own buffer and locked bitmap.
    ''' </summary>
    <ThreadStatic()> Public g_PixBytes() As Byte
    <ThreadStatic()> Private m_BitmapData As BitmapData

    ''' <summary>
    ''' Locks the whole Format24bppRgb bitmap for writing and gives g_PixBytes room for its pixels.
    ''' </summary>
    Sub LockBitmap(ByVal bm As Bitmap)
        m_BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
        ReDim g_PixBytes(bm.Width * bm.Height * 3 - 1)
    End Sub

    ''' <summary>
    ''' Copies each packed row of g_PixBytes into the bitmap at its stride, then unlocks it.
    ''' </summary>
    Sub UnlockBitmap(ByVal bm As Bitmap)
        Dim RowBytes As Integer = bm.Width * 3
        For Row As Integer = 0 To bm.Height - 1
            Marshal.Copy(g_PixBytes, Row * RowBytes, m_BitmapData.Scan0 + Row * m_BitmapData.Stride, RowBytes)
        Next
        bm.UnlockBits(m_BitmapData)
    End Sub
End Module
