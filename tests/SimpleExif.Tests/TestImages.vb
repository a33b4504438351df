''' <summary>
''' Makes the test images in a folder of their own: JPEGs with and without EXIF, and two-page TIFFs
''' (LZW or uncompressed RGB, PackBits, 1-bit CCITT G4).
''' </summary>
Public Class TestImages
    Implements IDisposable

    ''' <summary>
    ''' A new GUID for each instance, formatted without hyphens, keeps each test's folder apart in
    ''' the shared temp directory.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "SimpleExifTests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Function PathOf(ByVal Name As String) As String
        Return Path.Combine(Folder, Name)
    End Function

    ''' <summary>Makes the named image: jpeg-exif.jpg, jpeg-plain.jpg, jpeg-300.jpg, lzw.tif, lzw-300.tif, none.tif, packbits.tif, g4.tif.</summary>
    Public Function Make(ByVal Name As String) As String
        Dim myPath As String = PathOf(Name)
        Select Case Name
            Case "jpeg-exif.jpg", "jpeg-plain.jpg", "jpeg-300.jpg"
                ' Every JPEG starts as the same 64 x 48 white bitmap with a red square. Only the
                ' post-processing below differs by name.
                Using myBitmap As New Bitmap(64, 48)
                    Using g As Graphics = Graphics.FromImage(myBitmap)
                        g.Clear(Color.White)
                        g.FillRectangle(Brushes.Red, 8, 8, 20, 20)
                    End Using
                    myBitmap.Save(myPath, Imaging.ImageFormat.Jpeg)
                End Using
                If Name = "jpeg-300.jpg" Then
                    ' libgdiplus writes no density: the JFIF header gets 300 dots per inch.
                    Using myStream As FileStream = File.Open(myPath, FileMode.Open)
                        ' Offset 13 assumes the file opens with the SOI marker and then the JFIF
                        ' APP0 segment. At that offset sit the density-units byte and the two-byte
                        ' horizontal and vertical densities, and the five bytes written cover
                        ' exactly those fields.
                        myStream.Position = 13
                        myStream.Write({1, 1, 44, 1, 44}, 0, 5)
                    End Using
                End If
                If Name = "jpeg-exif.jpg" Then
                    Using myFile As TagLib.File = TagLib.File.Create(myPath)
                        ' Passing True makes TagLib create the IFD tag when the plain JPEG has
                        ' none, and SetEntry with directory 0 writes into IFD0.
                        Dim myTag As TagLib.IFD.IFDTag = CType(myFile.GetTag(TagLib.TagTypes.TiffIFD, True), TagLib.IFD.IFDTag)
                        ' ExifComTests reads these two entries back as EquipMake and Artist.
                        myTag.Structure.SetEntry(0, New TagLib.IFD.Entries.StringIFDEntry(&H10F, "TestMake"))
                        myTag.Structure.SetEntry(0, New TagLib.IFD.Entries.StringIFDEntry(&H13B, "Camera Artist"))
                        myFile.Save()
                    End Using
                End If
            ' A name that matches no case falls through the Select, and the path is returned with
            ' no file written.
            Case "lzw.tif"
                WriteTiff(myPath, Compression.LZW, 8)
            Case "lzw-300.tif"
                WriteTiff(myPath, Compression.LZW, 8, 300.0F)
            Case "none.tif"
                WriteTiff(myPath, Compression.NONE, 8)
            Case "packbits.tif"
                WriteTiff(myPath, Compression.PACKBITS, 8)
            Case "g4.tif"
                WriteTiff(myPath, Compression.CCITTFAX4, 1)
        End Select
        Return myPath
    End Function

    ''' <summary>Two pages of 64 x 48: 8-bit RGB, or 1-bit min-is-white with a black bar.</summary>
    Private Shared Sub WriteTiff(ByVal FileName As String, ByVal Kind As Compression, ByVal Bits As Integer, Optional ByVal Resolution As Single = 200.0F)
        Using myTiff As Tiff = Tiff.Open(FileName, "w")
            For myPage As Integer = 0 To 1
                ' 1-bit pages get one sample per pixel and min-is-white. 8-bit pages get three
                ' samples as RGB.
                Dim mySamples As Integer = If(Bits = 1, 1, 3)
                myTiff.SetField(TiffTag.IMAGEWIDTH, 64)
                myTiff.SetField(TiffTag.IMAGELENGTH, 48)
                myTiff.SetField(TiffTag.BITSPERSAMPLE, Bits)
                myTiff.SetField(TiffTag.SAMPLESPERPIXEL, mySamples)
                myTiff.SetField(TiffTag.PHOTOMETRIC, If(Bits = 1, Photometric.MINISWHITE, Photometric.RGB))
                myTiff.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
                myTiff.SetField(TiffTag.COMPRESSION, Kind)
                ' With 48 rows per strip, each 48-row page is a single strip.
                myTiff.SetField(TiffTag.ROWSPERSTRIP, 48)
                myTiff.SetField(TiffTag.XRESOLUTION, Resolution)
                myTiff.SetField(TiffTag.YRESOLUTION, Resolution)
                myTiff.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
                myTiff.SetField(TiffTag.SUBFILETYPE, FileType.PAGE)
                ' Page index, then page total, so the two pages read 0 of 2 and 1 of 2.
                myTiff.SetField(TiffTag.PAGENUMBER, myPage, 2)
                ' Bytes per row are width times bits times samples divided by 8: 64*8*3/8 = 192
                ' for RGB and 64*1*1/8 = 8 for 1-bit.
                Dim myLine(64 * Bits * mySamples \ 8 - 1) As Byte
                For y As Integer = 0 To 47
                    For i As Integer = 0 To myLine.Length - 1
                        ' Rows 10 to 19 of page 0 and rows 20 to 29 of page 1 are filled with
                        ' 0xFF. That is black under min-is-white and white under RGB, so the two
                        ' pages differ.
                        myLine(i) = If(y >= 10 + myPage * 10 AndAlso y < 20 + myPage * 10, CByte(&HFF), CByte(0))
                    Next
                    myTiff.WriteScanline(myLine, y)
                Next
                ' WriteDirectory ends the current page, which is why every field is set again at
                ' the top of the loop for the next one.
                myTiff.WriteDirectory()
            Next
        End Using
    End Sub

    ''' <summary>Pages and compression of page 0, read with LibTiff.NET.</summary>
    Public Shared Function TiffInfo(ByVal FileName As String) As Tuple(Of Integer, Integer)
        Using myTiff As Tiff = Tiff.Open(FileName, "r")
            ' Right after opening, the current directory is the first one, so the compression
            ' returned is page 0's.
            Return Tuple.Create(CInt(myTiff.NumberOfDirectories()), myTiff.GetField(TiffTag.COMPRESSION)(0).ToInt())
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' The folder is deleted recursively. An IOException, such as a file still in use, is
            ' ignored so that disposal does not fail the test.
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
