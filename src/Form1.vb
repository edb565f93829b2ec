Public Class Form1
    ''' <summary>
    ''' Set by the Cancel button; LoadMir3Map checks it at each column.
    ''' </summary>
    Public LoadCanceled As Boolean
    ''' <summary>
    ''' The image that WilLoader.LoadWilType2 decodes.
    ''' </summary>
    Public MainTile As Bitmap

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitMapHeader()
        ' One index per FileID, 0 to 73, read up front from the .wix files under Data\. The viewer
        ' reads Lib_Info.Length of any library before it loads, so one without a .wix gets an
        ' empty index.
        ReDim WilHeader(73)
        ReDim WilH(73)
        For FileID As Integer = 0 To 73
            Dim WixFile As String = WixFileOf(GetDataString(FileID, 0))
            If IO.File.Exists(WixFile) Then LoadWixType2(WixFile, FileID)
            If WilHeader(FileID).Lib_Info Is Nothing Then WilHeader(FileID).Lib_Info = New WilLoader.TWil_Img_Header() {}
        Next
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub
        LoadCanceled = False
        LoadMir3Map(OpenFileDialog1.FileName)
        If MAPFILEHEADER.MapLoaded Then Viewer.Show()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        LoadCanceled = True
    End Sub

    Private Sub NumericUpDown_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown1.ValueChanged, NumericUpDown2.ValueChanged
        ' Reads the chosen library's index from the .wix beside its .wil, then decodes the chosen
        ' image into MainTile. A library that isn't there, or an index past its end, shows nothing.
        Dim WilFile As String = GetDataString(NumericUpDown1.Value, 0)
        Dim WixFile As String = WixFileOf(WilFile)
        MainTile = Nothing
        If IO.File.Exists(WixFile) Then
            LoadWixViewer(WixFile, NumericUpDown1.Value)
            LoadWilType2(WilFile, NumericUpDown1.Value, NumericUpDown2.Value)
        End If
        PictureBox1.Image = MainTile
    End Sub

    ''' <summary>
    ''' The .wix index beside a library's .wil: the last three characters are swapped.
    ''' </summary>
    Private Function WixFileOf(ByVal WilFile As String) As String
        Return Mid$(WilFile, 1, Len(WilFile) - 3) & "wix"
    End Function

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Ends the viewer's loader threads, so the process ends with the main window.
        StopThread = True
    End Sub
End Class
