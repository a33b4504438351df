''' <summary>
''' Checks ExifCom end to end on images that TestImages generates: loading JPEG and TIFF files,
''' reading tags already present, setting UTF-16 XP tags, ASCII tags and raw tags, looking tags up
''' by name, and saving to JPEG or TIFF. Each test calls GetImage before it touches any tag. Save
''' tests reopen the written file with a second ExifCom, so they check the file and not the first
''' object's memory. TIFF page count, compression, page numbers, tag order and resolution are
''' checked separately through LibTiff.NET, TagLib and System.Drawing.
''' </summary>
Public Class ExifComTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so this field gives every test its
    ''' own temporary folder. Dispose below deletes that folder with every image the test made or
    ''' saved.
    ''' </summary>
    Private ReadOnly Images As New TestImages()

    Public Sub Dispose() Implements IDisposable.Dispose
        Images.Dispose()
    End Sub

    ''' <summary>
    ''' The inputs cover JPEG with and without an EXIF block and two TIFF compressions. Whatever the
    ''' source holds, SoftwareUsed reads "SimpleIndex" straight after loading, without any setter
    ''' being called.
    ''' </summary>
    <Theory>
    <InlineData("jpeg-exif.jpg")>
    <InlineData("jpeg-plain.jpg")>
    <InlineData("lzw.tif")>
    <InlineData("g4.tif")>
    Public Sub GetImage_LoadsWithOrWithoutTags_AndStampsSoftware(ByVal Name As String)
        Using myExif As New ExifCom()
            Assert.True(myExif.GetImage(Images.Make(Name)))
            Assert.Equal("SimpleIndex", myExif.SoftwareUsed)
        End Using
    End Sub

    <Fact>
    Public Sub GetImage_MissingFile_ReturnsFalse()
        ' PathOf only builds the path, so no file exists there. GetImage reports the failure by
        ' returning False instead of throwing.
        Using myExif As New ExifCom()
            Assert.False(myExif.GetImage(Images.PathOf("missing.jpg")))
        End Using
    End Sub

    <Fact>
    Public Sub ExistingExif_IsRead()
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make("jpeg-exif.jpg"))
            ' These values come from the 0x10F and 0x13B IFD0 entries that TestImages.Make writes
            ' into jpeg-exif.jpg with TagLib.
            Assert.Equal("TestMake", myExif.EquipMake)
            Assert.Equal("Camera Artist", myExif.Artist)
        End Using
    End Sub

    <Fact>
    Public Sub XpTags_SetAndRead_AsUtf16()
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make("jpeg-plain.jpg"))
            ' Non-ASCII characters make the round trip fail if the XP properties stored anything
            ' narrower than UTF-16.
            myExif.Title = "Tïtle"
            myExif.Comments = "Some comments"
            myExif.Authors = "Ann; Bob"
            myExif.Keywords = "one;two"
            myExif.Subject = "Subject €"
            Assert.Equal({"Tïtle", "Some comments", "Ann; Bob", "one;two", "Subject €"},
                         {myExif.Title, myExif.Comments, myExif.Authors, myExif.Keywords, myExif.Subject})
            ' Keywords are the XPKeyword tag.
            Assert.Equal(System.Text.Encoding.Unicode.GetBytes("one;two"), myExif.GetExifRawByte(ExifCom.TagName.XPKeyword))
        End Using
    End Sub

    <Fact>
    Public Sub AsciiTags_SetAndRead_DateTimeConverted()
        Dim myCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Pinning the invariant culture makes "03/04/2021" mean month 3, day 4, so the raw value
        ' checked below is fixed. Finally restores the thread's culture even when an assertion
        ' fails.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Try
            Using myExif As New ExifCom()
                myExif.GetImage(Images.Make("jpeg-plain.jpg"))
                myExif.Artist = "Ann"
                myExif.Copyright = "(c) Ann"
                myExif.DocumentName = "Doc"
                myExif.EquipMake = "Make"
                myExif.EquipModel = "Model"
                myExif.HostComputer = "Host"
                myExif.ImageTitle = "Image title"
                myExif.InkNames = "Black"
                myExif.PageName = "Page 1"
                myExif.SoftwareUsed = "Tool"
                myExif.DateTime = "03/04/2021 13:05:06"
                Assert.Equal({"Ann", "(c) Ann", "Doc", "Make", "Model", "Host", "Image title", "Black", "Page 1", "Tool"},
                             {myExif.Artist, myExif.Copyright, myExif.DocumentName, myExif.EquipMake, myExif.EquipModel,
                              myExif.HostComputer, myExif.ImageTitle, myExif.InkNames, myExif.PageName, myExif.SoftwareUsed})
                ' Raw storage uses the EXIF colon form: 03/04/2021 13:05:06 becomes 2021:03:04
                ' 13:05:06, and the property turns it back into the slash form on read.
                Assert.Equal("2021:03:04 13:05:06", myExif.GetExifRaw(ExifCom.TagName.DateTime, ExifCom.TagData.DateTime))
                Assert.Equal("03/04/2021 13:05:06", myExif.DateTime)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = myCulture
        End Try
    End Sub

    ''' <summary>
    ''' The expected values are the TIFF Compression codes for the way TestImages wrote each file: 5
    ''' for LZW, 1 for none, 32773 for PackBits and 4 for CCITT G4.
    ''' </summary>
    <Theory>
    <InlineData("lzw.tif", 5)>
    <InlineData("none.tif", 1)>
    <InlineData("packbits.tif", 32773)>
    <InlineData("g4.tif", 4)>
    Public Sub Compression_IsReadFromTheTiff(ByVal Name As String, ByVal Expected As Integer)
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make(Name))
            Assert.Equal(Expected, myExif.Compression)
        End Using
    End Sub

    ''' <summary>
    ''' Each raw value must come back unchanged when read with the same TagData kind, including the
    ''' DateTime colon form and the space-separated GpsLatitude string. So GetExifRaw has to undo
    ''' whatever encoding SetPropertyRaw applies.
    ''' </summary>
    <Theory>
    <InlineData(ExifCom.TagName.Artist, "Raw Ann", ExifCom.TagData.Artist, "Raw Ann")>
    <InlineData(ExifCom.TagName.DateTime, "2020:01:02 03:04:05", ExifCom.TagData.DateTime, "2020:01:02 03:04:05")>
    <InlineData(ExifCom.TagName.GpsLatitude, "1 1 30 1", ExifCom.TagData.GpsLatitude, "1 1 30 1")>
    <InlineData(ExifCom.TagName.ExifUserComment, "a comment", ExifCom.TagData.ExifUserComment, "a comment")>
    Public Sub SetPropertyRaw_RoundTripsThroughGetExifRaw(ByVal Tag As ExifCom.TagName, ByVal Value As String, ByVal Kind As ExifCom.TagData, ByVal Expected As String)
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make("jpeg-plain.jpg"))
            myExif.SetPropertyRaw(Tag, Value, Kind)
            Assert.Equal(Expected, myExif.GetExifRaw(Tag, Kind))
        End Using
    End Sub

    <Fact>
    Public Sub SetPropertyRaw_UserComment_HasAsciiCharsetPrefix()
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make("jpeg-plain.jpg"))
            myExif.SetPropertyRaw(ExifCom.TagName.ExifUserComment, "hi", ExifCom.TagData.ExifUserComment)
            ' The stored UserComment is an eight-byte character-code prefix followed by the text
            ' with no zero terminator, so "hi" yields ten bytes. GetExifRaw hides the prefix, as
            ' the round-trip test above shows.
            Assert.Equal(New Byte() {&H41, &H53, &H43, &H49, &H49, 0, 0, 0, &H68, &H69}, myExif.GetExifRawByte(ExifCom.TagName.ExifUserComment))
        End Using
    End Sub

    <Fact>
    Public Sub SetPropertyRaw_Tag132_IsNotStretchedLikeDateTime()
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make("jpeg-plain.jpg"))
            ' Here 132 is a decimal number, not a named tag. The expected bytes are just "ab" plus
            ' one zero terminator, so this tag gets none of the DateTime handling.
            myExif.SetPropertyRaw(CType(132, ExifCom.TagName), "ab", ExifCom.TagData.Artist)
            Assert.Equal(New Byte() {&H61, &H62, 0}, myExif.GetExifRawByte(CType(132, ExifCom.TagName)))
        End Using
    End Sub

    ''' <summary>
    ''' A lookup by name returns the tag number and the EXIF type code: 2 (ASCII) for Artist, 1
    ''' (BYTE) for XPKeyword and 7 (UNDEFINED) for ExifUserComment. An unknown name gives -1 for
    ''' both.
    ''' </summary>
    <Theory>
    <InlineData("Artist", &H13B, 2)>
    <InlineData("XPKeyword", &H9C9E, 1)>
    <InlineData("ExifUserComment", &H9286, 7)>
    <InlineData("NoSuchTag", -1, -1)>
    Public Sub GetExifConstantAndDataType_ByName(ByVal Name As String, ByVal Tag As Integer, ByVal Kind As Integer)
        Using myExif As New ExifCom()
            Assert.Equal(Tag, myExif.GetExifConstant(Name))
            Assert.Equal(Kind, myExif.GetExifDataType(Name))
        End Using
    End Sub

    <Theory>
    <InlineData("jpeg-exif.jpg")>
    <InlineData("jpeg-plain.jpg")>
    Public Sub SaveAsJpeg_SavedFileHoldsTheTags(ByVal Name As String)
        ' Each save test writes into its own per-test folder, so reusing the name saved.jpg never
        ' collides across tests.
        Dim mySaved As String = Images.PathOf("saved.jpg")
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make(Name))
            myExif.Artist = "Ann"
            myExif.Title = "My title"
            myExif.SetPropertyRaw(ExifCom.TagName.ExifUserComment, "a comment", ExifCom.TagData.ExifUserComment)
            myExif.SaveAsJpeg(mySaved)
            ' The object still answers from its loaded tags after saving, so a save leaves the
            ' in-memory values in place.
            Assert.Equal("Ann", myExif.Artist)
        End Using
        Using myExif As New ExifCom()
            ' SoftwareUsed reads "SimpleIndex" in the saved file too. The 64-pixel width shows the
            ' picture itself came through along with the tags.
            Assert.True(myExif.GetImage(mySaved))
            Assert.Equal({"Ann", "My title", "SimpleIndex", "a comment"},
                         {myExif.Artist, myExif.Title, myExif.SoftwareUsed, myExif.GetExifRaw(ExifCom.TagName.ExifUserComment, ExifCom.TagData.ExifUserComment)})
            Assert.Equal(64, myExif._Image.Width)
        End Using
    End Sub

    <Theory>
    <InlineData("lzw.tif", 5)>
    <InlineData("none.tif", 1)>
    <InlineData("g4.tif", 4)>
    Public Sub SaveAsTiff_KeepsCompressionPagesAndTags(ByVal Name As String, ByVal Expected As Integer)
        Dim mySaved As String = Images.PathOf("saved.tif")
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make(Name))
            myExif.Artist = "Ann"
            myExif.Title = "My title"
            myExif.SaveAsTiff(mySaved)
        End Using
        ' TiffInfo returns the page count and the compression of page 0. Both source pages must
        ' survive, with the source's compression code.
        Assert.Equal(Tuple.Create(2, Expected), TestImages.TiffInfo(mySaved))
        Using myExif As New ExifCom()
            Assert.True(myExif.GetImage(mySaved))
            Assert.Equal({"Ann", "My title"}, {myExif.Artist, myExif.Title})
            Assert.Equal(Expected, myExif.Compression)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsJpeg_TagsLibgdiplusSkips_AreReadBack()
        Dim mySaved As String = Images.PathOf("saved.jpg")
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make("jpeg-plain.jpg"))
            myExif.HostComputer = "Host"
            myExif.PageName = "Page 1"
            myExif.InkNames = "Black"
            myExif.SaveAsJpeg(mySaved)
        End Using
        Using myExif As New ExifCom()
            myExif.GetImage(mySaved)
            Assert.Equal({"Host", "Page 1", "Black"}, {myExif.HostComputer, myExif.PageName, myExif.InkNames})
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsTiff_FromJpeg_WritesOnePageWithTheTags()
        Dim mySaved As String = Images.PathOf("saved.tif")
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make("jpeg-plain.jpg"))
            myExif.Artist = "Ann"
            myExif.SaveAsTiff(mySaved)
        End Using
        ' A JPEG source has one page, and the saved TIFF uses compression code 1, which is
        ' uncompressed.
        Assert.Equal(Tuple.Create(1, 1), TestImages.TiffInfo(mySaved))
        Using myExif As New ExifCom()
            Assert.True(myExif.GetImage(mySaved))
            Assert.Equal("Ann", myExif.Artist)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsTiff_TagsInAscendingOrder_ExifTagsReadBack()
        Dim mySaved As String = Images.PathOf("saved.tif")
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make("lzw.tif"))
            myExif.SetPropertyRaw(ExifCom.TagName.ImageDescription, "A picture", ExifCom.TagData.ImageDescription)
            myExif.SetPropertyRaw(ExifCom.TagName.ExifUserComment, "a comment", ExifCom.TagData.ExifUserComment)
            myExif.SaveAsTiff(mySaved)
        End Using
        Using myFile As TagLib.File = TagLib.File.Create(mySaved)
            ' Directory 0 is the first page's IFD. Its keys are compared with a sorted copy of
            ' themselves, so any tag out of ascending order fails the test.
            Dim myTags As UShort() = CType(myFile.GetTag(TagLib.TagTypes.TiffIFD), TagLib.IFD.IFDTag).Structure.Directories(0).Keys.ToArray()
            Assert.Equal(myTags.OrderBy(Function(t) t), myTags)
        End Using
        Using myExif As New ExifCom()
            myExif.GetImage(mySaved)
            ' The UserComment, which is written as an EXIF tag, must also survive a TIFF save.
            Assert.Equal("a comment", myExif.GetExifRaw(ExifCom.TagName.ExifUserComment, ExifCom.TagData.ExifUserComment))
        End Using
    End Sub

    <Theory>
    <InlineData("jpeg-300.jpg", "saved.jpg")>
    <InlineData("jpeg-300.jpg", "saved.tif")>
    <InlineData("lzw-300.tif", "saved.tif")>
    Public Sub SaveAs_KeepsTheSourceResolution(ByVal Name As String, ByVal SavedName As String)
        Dim mySaved As String = Images.PathOf(SavedName)
        Using myExif As New ExifCom()
            myExif.GetImage(Images.Make(Name))
            ' The saved file's extension picks the writer. The JPEG source has 300 dpi only
            ' because TestImages patches its JFIF header.
            If SavedName.EndsWith(".jpg") Then myExif.SaveAsJpeg(mySaved) Else myExif.SaveAsTiff(mySaved)
        End Using
        Using myImage As Image = Image.FromFile(mySaved)
            ' System.Drawing reads the resolution back and expects 300 in both directions for
            ' every combination.
            Assert.Equal({300.0F, 300.0F}, {myImage.HorizontalResolution, myImage.VerticalResolution})
        End Using
        ' Page 0 of a TIFF source keeps its page number.
        If Name.EndsWith(".tif") Then
            Using myTiff As Tiff = Tiff.Open(mySaved, "r")
                ' PAGENUMBER holds two values, the page index and the page total. For the first of
                ' two source pages these are 0 and 2.
                Assert.Equal({0, 2}, {myTiff.GetField(TiffTag.PAGENUMBER)(0).ToInt(), myTiff.GetField(TiffTag.PAGENUMBER)(1).ToInt()})
            End Using
        End If
    End Sub

    <Fact>
    Public Sub Dispose_WithNoImageLoaded_DoesNotThrow()
        Dim myExif As New ExifCom()
        myExif.Dispose()
    End Sub
End Class
