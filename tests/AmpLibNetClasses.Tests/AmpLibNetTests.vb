Imports System.Drawing
Imports AmpLibNetClasses

' AmpLibNet's image jobs on images made here: a 400 x 200 grey page with a dark block near its top right.
Public Class AmpLibNetTests
    Implements IDisposable
    ''' <summary>
    ''' Each test gets its own folder, named with a dashless GUID so no two runs share one. xUnit
    ''' builds a new instance for every test and calls Dispose afterwards, so the constructor and
    ''' Dispose bracket each single test.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "amplibnet-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ' An uncompressed 8-bit grey TIFF.
    Private Function GreyTiff() As String
        Const w As Integer = 400, h As Integer = 200
        Dim file As String = Path.Combine(dir, "grey.tif")
        Using bw As New BinaryWriter(System.IO.File.Create(file))
            ' This is the TIFF header: "II" for little-endian byte order, the magic number 42, and
            ' the first directory's offset, which is 8.
            bw.Write(New Byte() {73, 73, 42, 0, 8, 0, 0, 0})
            ' The rows give tag, type (3 = SHORT, 4 = LONG) and value. The strip offset 122 is the
            ' header's 8 bytes, plus 2 for the entry count, plus 9 × 12 for the entries, plus 4
            ' for the next-directory offset. Pixels therefore start right after the directory.
            Dim tags As Integer(,) = {{256, 4, w}, {257, 4, h}, {258, 3, 8}, {259, 3, 1}, {262, 3, 1}, {273, 4, 122}, {277, 3, 1}, {278, 4, h}, {279, 4, w * h}}
            bw.Write(CUShort(9))
            For i As Integer = 0 To 8
                bw.Write(CUShort(tags(i, 0))) : bw.Write(CUShort(tags(i, 1))) : bw.Write(1UI)
                ' Each entry's value field is 4 bytes wide. A SHORT fills the low 2 bytes and is
                ' padded with a zero SHORT, so every entry stays 12 bytes long.
                If tags(i, 1) = 3 Then bw.Write(CUShort(tags(i, 2))) : bw.Write(CUShort(0)) Else bw.Write(CUInt(tags(i, 2)))
            Next
            ' A next-directory offset of 0 ends the chain, so the file has a single page.
            bw.Write(0UI)
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    ' The dark block covers x 300–379 and y 20–59 at value 20. Every other pixel
                    ' is 230.
                    bw.Write(If(x >= 300 AndAlso x < 380 AndAlso y >= 20 AndAlso y < 60, CByte(20), CByte(230)))
                Next
            Next
        End Using
        Return file
    End Function

    ' The value of a tag in the first directory of a little-endian TIFF.
    Private Shared Function TiffTag(file As String, tag As Integer) As Integer
        Dim b As Byte() = System.IO.File.ReadAllBytes(file)
        Dim ifd As Integer = BitConverter.ToInt32(b, 4)
        ' The entry count is the UInt16 found at the directory offset. Each entry then follows in
        ' 12-byte steps.
        For i As Integer = 0 To BitConverter.ToUInt16(b, ifd) - 1
            Dim e As Integer = ifd + 2 + 12 * i
            ' Only the low 16 bits of the value field are read. That is enough for SHORT values
            ' such as compression or photometric. The function returns -1 when the tag is absent.
            If BitConverter.ToUInt16(b, e) = tag Then Return BitConverter.ToUInt16(b, e + 8)
        Next
        Return -1
    End Function

    Private Shared Function Dark(bmpFile As String, x As Integer, y As Integer) As Boolean
        Using bmp As New Bitmap(bmpFile)
            ' The 0.5 brightness cut separates the block's value 20 from the background's 230, and
            ' black from white once the image is thresholded.
            Return bmp.GetPixel(x, y).GetBrightness() < 0.5
        End Using
    End Function

    <Fact>
    Public Sub LoadTiff_ScaleAndRotateToBuffer()
        Dim a As New AmpLibNet()
        Assert.Equal(0, a.LoadImage(GreyTiff(), "", "", 1))
        Assert.Equal({400, 200, 8}, {a.imgWidth, a.imgHeight, a.pixelBitDepth})

        Assert.Equal(0, a.CopyImageToBuffer(0))
        ' The scale lands in buffer 0. The current image only becomes 200 × 100 after the paste
        ' below.
        Assert.Equal(0, a.ScaleImageToBuffer(200, 100, moduleNumber:=0))
        Assert.Equal(0, a.PasteImageFromBuffer(0))
        Assert.Equal({200, 100}, {a.imgWidth, a.imgHeight})

        ' Turned a quarter counter-clockwise, the block near the top right comes to the top left.
        Assert.Equal(0, a.RotateImageToBuffer(90, 1))
        Assert.Equal(0, a.PasteImageFromBuffer(1))
        Assert.Equal({100, 200}, {a.imgWidth, a.imgHeight})
        Dim bmp As String = Path.Combine(dir, "turned.bmp")
        Assert.Equal(0, a.SaveImage(bmp, "", "BMP"))
        ' After scaling, the block spans x 150–189 and y 10–29. A quarter turn counter-clockwise
        ' maps (x, y) to (y, 199 − x), so the block moves to x 10–29, y 10–49, which contains (20,
        ' 30).
        Assert.True(Dark(bmp, 20, 30))
        Assert.False(Dark(bmp, 79, 170))
    End Sub

    <Fact>
    Public Sub ThresholdGrey_SaveG4Tiff_ReadsBack()
        Dim a As New AmpLibNet()
        Assert.Equal(0, a.LoadImage(GreyTiff()))
        Assert.Equal(0, a.ThresholdGrayImage(2, 1, 0))
        Assert.Equal(1, a.pixelBitDepth)
        Dim g4 As String = Path.Combine(dir, "bw.tif")
        ' The file is saved as 1-bit and at 200 dpi, which the reload below reads back as
        ' xResolution.
        Assert.Equal(0, a.SaveImageEx(g4, "B=1 r=200", "TIF", 1))
        Assert.Equal(4, TiffTag(g4, 259))   ' CCITT Group 4
        ' TIFF photometric 0 means WhiteIsZero.
        Assert.Equal(0, TiffTag(g4, 262))   ' 0 is white

        Dim b As New AmpLibNet()
        Assert.Equal(0, b.LoadImage(g4))
        Assert.Equal({400, 200, 1, 200}, {b.imgWidth, b.imgHeight, b.pixelBitDepth, b.xResolution})
        Dim bmp As String = Path.Combine(dir, "bw.bmp")
        Assert.Equal(0, b.SaveImage(bmp, "", "BMP"))
        ' The block is still dark after thresholding, and the background is light.
        Assert.True(Dark(bmp, 340, 40))
        Assert.False(Dark(bmp, 100, 100))
    End Sub

    <Fact>
    Public Sub SaveImage_AB1_AppendsPage()
        Dim a As New AmpLibNet()
        Dim tiffBytes As Byte() = System.IO.File.ReadAllBytes(GreyTiff())
        Dim file As String = Path.Combine(dir, "front-back.tif")
        Assert.Equal(0, a.LoadImageFromMemory(tiffBytes, "", "", 0))
        ' "B=1" writes the first page and "AB=1" appends a second. Page 2 loads, but page 3 is
        ' refused, so the file holds exactly two pages.
        Assert.Equal(0, a.SaveImage(file, "B=1", ""))
        Assert.Equal(0, a.SaveImage(file, "AB=1", ""))
        Assert.Equal(0, a.LoadImage(file, "", "", 2))
        Assert.Equal(AmpLibAPI.ampERR_INVPAGE, a.LoadImage(file, "", "", 3))
    End Sub

    <Fact>
    Public Sub UnreadableImage_GivesErrorCode()
        Dim a As New AmpLibNet()
        Assert.Equal(AmpLibAPI.ampERR_IONOSUCH, a.LoadImage(Path.Combine(dir, "missing.tif")))
        Dim text As Byte() = System.Text.Encoding.ASCII.GetBytes("not an image at all")
        ' Plain text is a readable file in the wrong format, which the library reports differently
        ' from a missing file. Buffer 7 was never filled.
        Assert.Equal(AmpLibAPI.ampERR_FILEFMT, a.LoadImageFromMemory(text, "", "", 1))
        Assert.Equal(AmpLibAPI.ampERR_NOIMAGE, a.PasteImageFromBuffer(7))
    End Sub

    ' The library here has no barcode reader, so the call fails: that is no success and no text.
    <Fact>
    Public Sub GetBarCodeData_FailedCall_GivesErrorAndNoText()
        ' The variable starts as "x", so an empty result proves the failed call overwrote it.
        Dim text As String = "x"
        Assert.Equal(AmpLibAPI.AMPLIB_WRAPPER_EXCEPTION, AmpLibAPI.ampGetBarCodeData(IntPtr.Zero, New AmpLibAPI.ampBarPageInfo(), 1, 0, text, New AmpLibAPI.ampBarCodeInfo()))
        Assert.Equal("", text)
    End Sub
End Class
