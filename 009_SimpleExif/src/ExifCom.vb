' Wraps one loaded image in a COM-visible object that reads and edits its EXIF, TIFF and Windows
' property items, then saves the image again as TIFF or JPEG. GetImage loads the file into _Image
' and keeps a byte copy in _TempFile. The string properties and the raw Get/Set methods read and
' replace property items on _Image, so GetImage must succeed before any of them is used.
' SaveAsTiff and SaveAsJpeg snapshot the items into _ImageProperties and write the file through
' GDI+. Where GDI+ cannot carry tags, later pages, compression or resolution, TagLibSharp and
' LibTiff.NET finish the file, and _Image is then rebuilt so editing can go on. Dispose releases
' _Image and deletes the temp copy.
Option Compare Text
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' The three GUID constants declared further down give the COM class, interface and event interface
''' their ids, so registered COM clients keep finding this class only while those strings stay the
''' same.
''' </summary>
<ComClass(ExifCom.ClassId, ExifCom.InterfaceId, ExifCom.EventsId)> _
Public Class ExifCom
    Implements IDisposable

    'EXIF Attribute numbers taken from the Exiv2.org page
    'http://www.exiv2.org/exif-system-info.html
    '
    Public Enum TagName As Integer
        'Found in documentation
        Unknown = -1
        ''' <summary>
        ''' Values are EXIF/TIFF tag IDs.
        ''' </summary>
        XPTitle = &H9C9B
        ''' <summary>
        ''' XPTitle through XPSubject, &amp;H9C9B to &amp;H9C9F, are 40091 to 40095 in decimal, the
        ''' ids that Title, Comments, Authors, Keywords and Subject hand to the Windows property
        ''' helpers.
        ''' </summary>
        XPComments = &H9C9C
        XPAuthor = &H9C9D
        XPKeyword = &H9C9E
        XPSubject = &H9C9F
        ''' <summary>
        ''' GPS tag ids start at 0 and overlap the low ids of the main directory's range, which is
        ''' why WriteTags sends any id below &amp;H20 to the GPS directory.
        ''' </summary>
        GpsLatitudeRef = &H1
        GpsLongitudeRef = &H3
        GpsGpsSatellites = &H8
        GpsGpsStatus = &H9
        GpsGpsMeasureMode = &HA
        GpsSpeedRef = &HC
        GpsTrackRef = &HE
        GpsImgDirRef = &H10
        GpsMapDatum = &H12
        GpsDestLatRef = &H13
        GpsDestLongRef = &H15
        GpsDestBearRef = &H17
        GpsDestDistRef = &H19
        DocumentName = &H10D
        ImageDescription = &H10E
        EquipMake = &H10F
        EquipModel = &H110
        PageName = &H11D
        SoftwareUsed = &H131
        DateTime = &H132
        Artist = &H13B
        HostComputer = &H13C
        InkNames = &H14D
        TargetPrinter = &H151
        ICCProfileDescriptor = &H302
        ImageTitle = &H320
        PrintFlags = &H5005
        ThumbnailImageDescription = &H5025
        ThumbnailEquipMake = &H5026
        ThumbnailEquipModel = &H5027
        ThumbnailSoftwareUsed = &H5032
        ThumbnailDateTime = &H5033
        ThumbnailArtist = &H5034
        ThumbnailCopyRight = &H503B
        Copyright = &H8298
        ExifSpectralSense = &H8824
        ExifDTOrig = &H9003
        ExifDTDigitized = &H9004
        ExifDTSubsec = &H9290
        ExifRelatedWav = &HA004
        SRGBRenderingIntent = &H303

        'Unsure about following tag values.
        GpsVer = &H0
        GpsAltitudeRef = &H5
        PrintFlagsCrop = &H5007
        HalftoneScreen = &H500F
        ThumbnailData = &H501B
        GlobalPalette = &H5102
        IndexBackground = &H5103
        IndexTransparent = &H5104
        PixelUnit = &H5110
        PaletteHistogram = &H5113
        ICCProfile = &H8773
        DotRange = &H150
        NewSubfileType = &HFE
        FreeByteCounts = &H121
        T4Option = &H124
        T6Option = &H125
        TileOffset = &H144
        JPEGInterFormat = &H201
        JPEGInterLength = &H202
        JPEGQTables = &H207
        JPEGDCTables = &H208
        JPEGACTables = &H209
        PrintFlagsBleedWidth = &H5008
        HalftoneMisc = &H500E
        ThumbnailFormat = &H5012
        TagThumbnailWidth = &H5013
        ThumbnailHeight = &H5014
        ThumbnailRawBytes = &H5017
        TagThumbnailSize = &H5018
        ThumbnailCompressedSize = &H5019
        FrameDelay = &H5100
        PixelPerUnitX = &H5111
        TagPixelPerUnitY = &H5112
        ExifIFD = &H8769
        GpsIFD = &H8825
        ExifInterop = &HA005

        ''' <summary>
        ''' The groups in this enum follow the data type groups of TagData, so the TagData member
        ''' with the same name gives the PropertyItem type for each id here.
        ''' </summary>
        GpsLatitude = &H2
        GpsLongitude = &H4
        GpsAltitude = &H6
        GpsGpsTime = &H7
        GpsGpsDop = &HB
        GpsSpeed = &HD
        GpsTrack = &HF
        GpsImgDir = &H11
        GpsDestLat = &H14
        GpsDestLong = &H16
        GpsDestBear = &H18
        TagGpsDestDist = &H1A
        XResolution = &H11A
        YResolution = &H11B
        XPosition = &H11E
        YPosition = &H11F
        WhitePoint = &H13E
        PrimaryChromaticities = &H13F
        YCbCrCoefficients = &H211
        REFBlackWhite = &H214
        Gamma = &H301
        HalftoneLPI = &H500A
        HalftoneDegree = &H500C
        ThumbnailWhitePoint = &H5035
        ThumbnailPrimaryChromaticities = &H5036
        ThumbnailYCbCrCoefficients = &H5037
        ThumbnailRefBlackWhite = &H503A
        ExifExposureTime = &H829A
        ExifCompBPP = &H9102
        ExifAperture = &H9202
        ExifMaxAperture = &H9205
        ExifFNumber = &H829D
        ExifSubjectDist = &H9206
        ExifFocalLength = &H920A
        ExifFlashEnergy = &HA20B
        ExifFocalXRes = &HA20E
        ExifFocalYRes = &HA20F
        ExifExposureIndex = &HA215

        '2 Types
        SubfileType = &HFF
        BitsPerSample = &H102
        Compression = &H103
        PhotometricInterp = &H106
        ThreshHolding = &H107
        CellWidth = &H108
        ExifExposureProg = &H8822
        CellHeight = &H109
        FillOrder = &H10A
        Orientation = &H112
        SamplesPerPixel = &H115
        MinSampleValue = &H118
        MaxSampleValue = &H119
        PlanarConfig = &H11C
        GrayResponseUnit = &H122
        GrayResponseCurve = &H123
        ResolutionUnit = &H128
        PageNumber = &H129
        TransferFunction = &H12D
        Predictor = &H13D
        ColorMap = &H140
        HalftoneHints = &H141
        InkSet = &H14C
        NumberOfInks = &H14E
        ExtraSamples = &H152
        SampleFormat = &H153
        TransferRange = &H156
        JPEGProc = &H200
        JPEGRestartInterval = &H203
        JPEGLosslessPredictors = &H205
        JPEGPointTransforms = &H206
        YCbCrSubsampling = &H212
        YCbCrPositioning = &H213
        ResolutionXUnit = &H5001
        ResolutionYUnit = &H5002
        ResolutionXLengthUnit = &H5003
        ResolutionYLengthUnit = &H5004
        PrintFlagsVersion = &H5006
        PrintFlagsBleedWidthScale = &H5009
        HalftoneLPIUnit = &H500B
        HalftoneShape = &H500D
        JPEGQuality = &H5010
        ThumbnailColorDepth = &H5015
        ThumbnailPlanes = &H5016
        ThumbnailBitsPerSample = &H5022
        ThumbnailCompression = &H5023
        ThumbnailPhotometricInterp = &H5024
        ThumbnailOrientation = &H5029
        ThumbnailSamplesPerPixel = &H502A
        ThumbnailPlanarConfig = &H502F
        ThumbnailResolutionUnit = &H5030
        ThumbnailTransferFunction = &H5031
        ThumbnailYCbCrSubsampling = &H5038
        ThumbnailYCbCrPositioning = &H5039
        LuminanceTable = &H5090
        ChrominanceTable = &H5091
        LoopCount = &H5101
        ExifISOSpeed = &H8827
        ExifMeteringMode = &H9207
        ExifLightSource = &H9208
        ExifFlash = &H9209
        ExifColorSpace = &HA001
        ExifFocalResUnit = &HA210
        ExifSubjectLoc = &HA214
        ExifSensingMethod = &HA217


        '4 Types
        ImageWidth = &H100
        ImageHeight = &H101
        StripOffsets = &H111
        RowsPerStrip = &H116
        StripBytesCount = &H117
        TileWidth = &H142
        TileLength = &H143
        TileByteCounts = &H145
        ThumbnailImageWidth = &H5020
        ThumbnailImageHeight = &H5021
        ThumbnailStripOffsets = &H5028
        ThumbnailRowsPerStrip = &H502B
        ThumbnailStripBytesCount = &H502C
        ExifPixXDim = &HA002
        ExifPixYDim = &HA003

        '5 Type
        ExifShutterSpeed = &H9201
        ExifBrightness = &H9203
        ExifExposureBias = &H9204

        '7 Type
        GridSize = &H5011
        ColorTransferFunction = &H501A
        ExifOECF = &H8828
        ExifVer = &H9000
        ExifCompConfig = &H9101
        ExifMakerNote = &H927C
        ExifUserComment = &H9286
        ExifFPXVer = &HA000
        ExifSpatialFR = &HA20C
        ExifFileSource = &HA300
        ExifSceneType = &HA301
        ExifCfaPattern = &HA302
        SMinSampleValue = &H154
        SMaxSampleValue = &H155

    End Enum

    ' Choose appropriate byte type from following.
    ' I wish that VB.NET would implement Byte1, Byte2, Byte3, Byte4 Byte8 values
    ' so I wouldn't have to had so many of them in the "TagData" Enumeration.
    Public Enum TagData
        ''' <summary>
        ''' Each value is a PropertyItem type code: 1 byte, 2 ASCII, 3 short, 4 long, 5 rational, 7
        ''' undefined, 10 signed rational. Many names share one value, so GetExifDataType looks a
        ''' type up by name, and code that needs type 2, 5 or 7 passes GpsLatitudeRef, GpsLatitude
        ''' or GridSize for their values.
        ''' </summary>
        Unknown = -1
        'Byte1
        XPTitle = 1
        ''' <summary>
        ''' The Windows XP tags are typed 1 here because SetPropertyWindows stores their UTF-16 text
        ''' as plain bytes.
        ''' </summary>
        XPComments = 1
        XPAuthor = 1
        XPKeyword = 1
        XPSubject = 1
        GpsLatitudeRef = 2
        GpsLongitudeRef = 2
        GpsGpsSatellites = 2
        GpsGpsStatus = 2
        GpsGpsMeasureMode = 2
        GpsSpeedRef = 2
        GpsTrackRef = 2
        GpsImgDirRef = 2
        GpsMapDatum = 2
        GpsDestLatRef = 2
        GpsDestLongRef = 2
        GpsDestBearRef = 2
        GpsDestDistRef = 2
        DocumentName = 2
        ImageDescription = 2
        EquipMake = 2
        EquipModel = 2
        PageName = 2
        SoftwareUsed = 2
        DateTime = 2
        Artist = 2
        HostComputer = 2
        InkNames = 2
        TargetPrinter = 2
        ICCProfileDescriptor = 2
        ImageTitle = 2
        PrintFlags = 2
        ThumbnailImageDescription = 2
        ThumbnailEquipMake = 2
        ThumbnailEquipModel = 2
        ThumbnailSoftwareUsed = 2
        ThumbnailDateTime = 2
        ThumbnailArtist = 2
        ThumbnailCopyRight = 2
        'Exif Tags
        Copyright = 2
        ExifSpectralSense = 2
        ExifDTOrig = 2
        ExifDTDigitized = 2
        ExifDTSubsec = 2
        ExifRelatedWav = 2

        'Byte1--One Byte

        SRGBRenderingIntent = 1
        ' The values for GpsVer does not appear to change in testing. 
        ' unless I am missing something the Data type is a 2
        ' EXIF standard says it is 1
        GpsVer = 1
        GpsAltitudeRef = 1
        PrintFlagsCrop = 1
        HalftoneScreen = 1
        ThumbnailData = 1
        GlobalPalette = 1
        IndexBackground = 1
        IndexTransparent = 1
        PixelUnit = 1
        PaletteHistogram = 1
        ICCProfile = 1
        DotRange = 1

        'Byte4
        NewSubfileType = 4
        FreeByteCounts = 4
        T4Option = 4
        T6Option = 4
        TileOffset = 4
        JPEGInterFormat = 4
        JPEGInterLength = 4
        JPEGQTables = 4
        JPEGDCTables = 4
        JPEGACTables = 4
        PrintFlagsBleedWidth = 4
        HalftoneMisc = 4
        ThumbnailFormat = 4
        TagThumbnailWidth = 4
        ThumbnailHeight = 4
        ThumbnailRawBytes = 4
        TagThumbnailSize = 4
        ThumbnailCompressedSize = 4
        FrameDelay = 4
        PixelPerUnitX = 4
        TagPixelPerUnitY = 4
        ExifIFD = 4
        GpsIFD = 4
        ExifInterop = 4

        'Byte5


        GpsLatitude = 5
        GpsLongitude = 5
        GpsAltitude = 5
        GpsGpsTime = 5
        GpsGpsDop = 5
        GpsSpeed = 5
        GpsTrack = 5
        GpsImgDir = 5
        GpsDestLat = 5
        GpsDestLong = 5
        GpsDestBear = 5
        TagGpsDestDist = 5
        XResolution = 5
        YResolution = 5
        XPosition = 5
        YPosition = 5
        WhitePoint = 5
        PrimaryChromaticities = 5
        YCbCrCoefficients = 5
        REFBlackWhite = 5
        Gamma = 5
        HalftoneLPI = 5
        HalftoneDegree = 5
        ThumbnailWhitePoint = 5
        ThumbnailPrimaryChromaticities = 5
        ThumbnailYCbCrCoefficients = 5
        ThumbnailRefBlackWhite = 5
        ExifExposureTime = 5
        ExifCompBPP = 5
        ExifAperture = 5
        ExifMaxAperture = 5
        ExifFNumber = 5
        ExifSubjectDist = 5
        ExifFocalLength = 5
        ExifFlashEnergy = 5
        ExifFocalXRes = 5
        ExifFocalYRes = 5
        ExifExposureIndex = 5

        'Byte3
        SubfileType = 3
        BitsPerSample = 3
        Compression = 3
        PhotometricInterp = 3
        ThreshHolding = 3
        CellWidth = 3
        ExifExposureProg = 3
        CellHeight = 3
        FillOrder = 3
        Orientation = 3
        SamplesPerPixel = 3
        MinSampleValue = 3
        MaxSampleValue = 3
        PlanarConfig = 3
        GrayResponseUnit = 3
        GrayResponseCurve = 3
        ResolutionUnit = 3
        PageNumber = 3
        TransferFunction = 3
        Predictor = 3
        ColorMap = 3
        HalftoneHints = 3
        InkSet = 3
        NumberOfInks = 3
        ExtraSamples = 3
        SampleFormat = 3
        TransferRange = 3
        JPEGProc = 3
        JPEGRestartInterval = 3
        JPEGLosslessPredictors = 3
        JPEGPointTransforms = 3
        YCbCrSubsampling = 3
        YCbCrPositioning = 3
        ResolutionXUnit = 3
        ResolutionYUnit = 3
        ResolutionXLengthUnit = 3
        ResolutionYLengthUnit = 3
        PrintFlagsVersion = 3
        PrintFlagsBleedWidthScale = 3
        HalftoneLPIUnit = 3
        HalftoneShape = 3
        JPEGQuality = 3
        ThumbnailColorDepth = 3
        ThumbnailPlanes = 3
        ThumbnailBitsPerSample = 3
        ThumbnailCompression = 3
        ThumbnailPhotometricInterp = 3
        ThumbnailOrientation = 3
        ThumbnailSamplesPerPixel = 3
        ThumbnailPlanarConfig = 3
        ThumbnailResolutionUnit = 3
        ThumbnailTransferFunction = 3
        ThumbnailYCbCrSubsampling = 3
        ThumbnailYCbCrPositioning = 3
        LuminanceTable = 3
        ChrominanceTable = 3
        LoopCount = 3
        ExifISOSpeed = 3
        ExifMeteringMode = 3
        ExifLightSource = 3
        ExifFlash = 3
        ExifColorSpace = 3
        ExifFocalResUnit = 3
        ExifSubjectLoc = 3
        ExifSensingMethod = 3
        ImageWidth = 3
        ImageHeight = 3
        StripOffsets = 3
        RowsPerStrip = 3
        StripBytesCount = 3
        TileWidth = 3
        TileLength = 3
        TileByteCounts = 3
        ThumbnailImageWidth = 3
        ThumbnailImageHeight = 3
        ThumbnailStripOffsets = 3
        ThumbnailRowsPerStrip = 3
        ThumbnailStripBytesCount = 3
        ExifPixXDim = 3
        ExifPixYDim = 3
        ''' <summary>
        ''' Type 10 is the signed rational; SetPropertyRaw and GetExifRaw have no case for it, so
        ''' these three tags cannot be written or read as text through them.
        ''' </summary>
        ExifShutterSpeed = 10
        ExifBrightness = 10
        ExifExposureBias = 10

        ' 7 types.


        GridSize = 7
        ColorTransferFunction = 7
        ExifOECF = 7
        ExifVer = 7
        ExifCompConfig = 7
        ExifMakerNote = 7
        ExifUserComment = 7
        ExifFPXVer = 7
        ExifSpatialFR = 7
        ExifFileSource = 7
        ExifSceneType = 7
        ExifCfaPattern = 7
        SMinSampleValue = 7
        SMaxSampleValue = 7

    End Enum

    ''' <summary>
    ''' These GUIDs feed the ComClass attribute on the class; changing any of them gives COM a
    ''' different identity for it.
    ''' </summary>
    Public Const ClassId As String = "d0d46700-7ebb-4b1a-a2e6-730201ef8a02"
    Public Const InterfaceId As String = "5ff338cb-0315-4d6d-8d6d-a07e9f8e4077"
    Public Const EventsId As String = "04492bf9-9dc3-45d6-b364-42796c4d7661"

    ''' <summary>
    ''' Holds one EXIF rational as two signed 32-bit halves; GetRational fills it from eight
    ''' property bytes.
    ''' </summary>
    Public Structure Rational
        Public Numerator, Denominator As Integer
        ''' <summary>
        ''' Joins the two halves with the delimiter, so Numerator 1 and Denominator 250 give
        ''' "1/250", or "1:250" with ":".
        ''' </summary>
        Overloads Function ToString(Optional ByVal Delimiter As String = "/") As String
            Return Numerator & Delimiter & Denominator
        End Function
        Public Function ToDouble() As Double
            ' VB's / converts both Integers to Double before dividing, so 1 and 250 give 0.004,
            ' and a zero Denominator gives an infinity or NaN instead of an exception.
            Return Numerator / Denominator
        End Function
    End Structure

    '' -- Image being edited and related data \\
    Public _Image As Bitmap
    ''' <summary>
    ''' Working bitmap during a save: it is copied from _Image, given the snapshot tags, written to
    ''' disk, and copied back into _Image afterwards.
    ''' </summary>
    Public _ImageTemp As Bitmap
    ''' <summary>
    ''' Snapshot of _Image's property items taken at the start of each save; CopyProperties puts it
    ''' on the bitmaps being saved and WriteTags puts it into the file.
    ''' </summary>
    Public _ImageProperties() As Imaging.PropertyItem
    Public _ImageFileStream As FileStream
    Public _ImageOriginal As Bitmap
    Public _ImageMemoryStream As MemoryStream
    ''' <summary>
    ''' GetTempFileName creates an empty temp file when the object is built; GetImage overwrites it
    ''' with the source file, SaveAsTiff and RewriteTiff read its pages, and Dispose deletes it.
    ''' </summary>
    Public _TempFile As String = System.IO.Path.GetTempFileName
    Public _Title As String = String.Empty
    Public _Comments As String = String.Empty
    Public _Authors As String = String.Empty
    Public _Keywords As String = String.Empty
    Public _Subject As String = String.Empty
    ''' <summary>
    ''' Last compression value the Compression property found; it is returned unchanged when the
    ''' current image has no tag 259.
    ''' </summary>
    Public iCompression As Integer = 0

    '' -- Image property to hold original compression type \\
    Public myCompressionProperty As Imaging.PropertyItem
    '' -- Internal use only \\
    Dim bm As Bitmap

    '' -- Windows Specific Exif Data \\\
    Public Property Title() As String
        Get
            ' Decodes item 40091 as UTF-16 text, and returns an empty string when there is no such
            ' item.
            Return GetPropertyWindows(40091)
        End Get
        Set(ByVal Value As String)
            SetPropertyWindows(40091, Value)
        End Set
    End Property

    '' -- Original Image Compression Type \\\
    Public ReadOnly Property Compression() As Integer
        Get
            ' Tag 259 is &H103, TagName.Compression, a 16-bit value. If the tag is
            ' absent, the cached iCompression (0 at start) is returned.
            For i As Integer = 0 To _Image.PropertyIdList.Length - 1
                If _Image.PropertyIdList(i) = 259 Then
                    myCompressionProperty = _Image.PropertyItems(i)
                    ' The first two bytes of the value are read as a little-endian UInt16, so a
                    ' value starting 5, 0 gives 5, the LZW code.
                    iCompression = BitConverter.ToUInt16(myCompressionProperty.Value, 0)
                End If
            Next
            Return iCompression
        End Get
    End Property

    '' -- Windows Specific Exif Data \\\
    Public Property Comments() As String
        Get
            Return GetPropertyWindows(40092)
        End Get
        Set(ByVal Value As String)
            SetPropertyWindows(40092, Value)
        End Set
    End Property

    '' -- Windows Specific Exif Data \\\
    Public Property Authors() As String
        Get
            Return GetPropertyWindows(40093)
        End Get
        Set(ByVal Value As String)
            SetPropertyWindows(40093, Value)
        End Set
    End Property

    '' -- Windows Specific Exif Data \\\
    Public Property Keywords() As String
        Get
            Return GetPropertyWindows(40094)
        End Get
        Set(ByVal Value As String)
            SetPropertyWindows(40094, Value)
        End Set
    End Property

    '' -- Windows Specific Exif Data \\\
    Public Property Subject() As String
        Get
            Return GetPropertyWindows(40095)
        End Get
        Set(ByVal Value As String)
            SetPropertyWindows(40095, Value)
        End Set
    End Property

    '' -- Cross Platform Exif Data \\\
    Public Property Artist() As String
        Get
            Return GetProperty(TagName.Artist)
        End Get
        Set(ByVal Value As String)
            ' TagData.GpsLatitudeRef is passed for its value 2, so Artist is written as a
            ' NUL-terminated ASCII item; the other string setters below do the same.
            SetProperty(TagName.Artist, Value, TagData.GpsLatitudeRef)
        End Set
    End Property

    '' -- Cross Platform Exif Data \\\
    Public Property Copyright() As String
        Get
            Return GetProperty(TagName.Copyright)
        End Get
        Set(ByVal Value As String)
            SetProperty(TagName.Copyright, Value, TagData.GpsLatitudeRef)
        End Set
    End Property

    '' -- Cross Platform Exif Data \\\
    Public Property DateTime() As String
        Get
            Try
                ' The stored form "yyyy:MM:dd HH:mm:ss" is split at the space and then at the
                ' colons, and month, day and year are put in order as "MM/dd/yyyy HH:mm:ss".
                Dim myDate As String = GetProperty(TagName.DateTime)
                Dim myArray As String() = myDate.Split(" ")
                Dim myDate2 As String() = myArray(0).Split(":")
                Dim myReturn As String = String.Format("{0}/{1}/{2} {3}", myDate2(1), myDate2(2), myDate2(0), myArray(1))
                Return myReturn
            Catch ex As Exception
                ' A missing tag gives an empty string, and a value without a space or without
                ' three colon-separated parts makes an index fail; both cases end here with an
                ' empty string.
                Return String.Empty
            End Try
        End Get
        Set(ByVal Value As String)
            Dim myNewDate As New Date
            ' Date.Parse reads Value with the current culture and throws FormatException out of
            ' the setter when the text is not a date, leaving the tag unchanged.
            myNewDate = Date.Parse(Value)
            ' HH gives a 24-hour clock, so the stored string is 19 characters; SetProperty adds
            ' the NUL to make it 20 bytes.
            Dim myDate As String = myNewDate.ToString("yyyy:MM:dd HH:mm:ss")
            SetProperty(TagName.DateTime, myDate, TagData.GpsLatitudeRef)
        End Set
    End Property

    '' -- Cross Platform Exif Data \\\
    Public Property DocumentName() As String
        Get
            Return GetProperty(TagName.DocumentName)
        End Get
        Set(ByVal Value As String)
            SetProperty(TagName.DocumentName, Value, TagData.GpsLatitudeRef)
        End Set
    End Property

    '' -- Cross Platform Exif Data \\\
    Public Property EquipMake() As String
        Get
            Return GetProperty(TagName.EquipMake)
        End Get
        Set(ByVal Value As String)
            SetProperty(TagName.EquipMake, Value, TagData.GpsLatitudeRef)
        End Set
    End Property

    '' -- Cross Platform Exif Data \\\
    Public Property EquipModel() As String
        Get
            Return GetProperty(TagName.EquipModel)
        End Get
        Set(ByVal Value As String)
            SetProperty(TagName.EquipModel, Value, TagData.GpsLatitudeRef)
        End Set
    End Property

    '' -- Cross Platform Exif Data \\\
    Public Property HostComputer() As String
        Get
            Return GetProperty(TagName.HostComputer)
        End Get
        Set(ByVal Value As String)
            SetProperty(TagName.HostComputer, Value, TagData.GpsLatitudeRef)
        End Set
    End Property

    '' -- Cross Platform Exif Data \\\
    Public Property ImageTitle() As String
        Get
            Return GetProperty(TagName.ImageTitle)
        End Get
        Set(ByVal Value As String)
            SetProperty(TagName.ImageTitle, Value, TagData.GpsLatitudeRef)
        End Set
    End Property

    '' -- Cross Platform Exif Data \\\
    Public Property InkNames() As String
        Get
            Return GetProperty(TagName.InkNames)
        End Get
        Set(ByVal Value As String)
            SetProperty(TagName.InkNames, Value, TagData.GpsLatitudeRef)
        End Set
    End Property

    '' -- Cross Platform Exif Data \\\
    Public Property PageName() As String
        Get
            Return GetProperty(TagName.PageName)
        End Get
        Set(ByVal Value As String)
            SetProperty(TagName.PageName, Value, TagData.GpsLatitudeRef)
        End Set
    End Property

    '' -- Cross Platform Exif Data \\\
    Public Property SoftwareUsed() As String
        Get
            Return GetProperty(TagName.SoftwareUsed)
        End Get
        Set(ByVal Value As String)
            SetProperty(TagName.SoftwareUsed, Value, TagData.GpsLatitudeRef)
        End Set
    End Property

    '' -- Load Bitmap from the given image path \\\
    '' -- A copy of the file is kept in the temp file \\\
    Public Function GetImage(ByVal ImagePath As String) As Boolean

        ' The temp copy is made before loading. SaveAsTiff later reads pages 1 and up from it, and
        ' RewriteTiff reads the source compression from it.
        Try
            '' -- copy image to temp directory make additions \\
            System.IO.File.Copy(ImagePath, _TempFile, True)
            ' Image.FromFile keeps the file open until _Image is disposed, so the save methods
            ' dispose _Image before they write a file that could be this path.
            _Image = CType(Image.FromFile(ImagePath), Bitmap)
            ' Only TIFF and JPEG files get the extra tags that GDI+ left out; other formats keep
            ' what GDI+ loaded.
            If _Image.RawFormat.Equals(ImageFormat.Tiff) Then ReadTags(ImagePath, "taglib/tiff")
            If _Image.RawFormat.Equals(ImageFormat.Jpeg) Then ReadTags(ImagePath, "taglib/jpeg")
            ' This tags every loaded image in memory, and it reaches disk only on save.
            SoftwareUsed = "SimpleIndex"
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves _Image to NewFileName as a multi-page TIFF in the compression the loaded file had,
    ''' with its tags and resolution. CCITT files (3, 4) are first made 1bpp by a brightness
    ''' threshold, and pages 1 and up come from the temp copy. Where the GDI+ encoder falls short,
    ''' LibTiff.NET and TagLibSharp finish the file. Afterwards _Image holds the saved first page
    ''' and its tags.
    ''' </summary>
    Public Sub SaveAsTiff(ByVal NewFileName As String)
        ' New Bitmap copies only the active frame of _Image, which is why the later pages are
        ' taken from _TempFile.
        _ImageTemp = New Bitmap(_Image)
        _ImageProperties = Nothing
        ' The snapshot has to be taken before _Image is disposed further down.
        _ImageProperties = _Image.PropertyItems
        Dim myEncoderParameters As New Imaging.EncoderParameters(2)
        Dim myImageCodecInfo As Imaging.ImageCodecInfo
        myImageCodecInfo = GetEncoderInfo("image/tiff")
        ' Resolution is read now because _Image is disposed before the file is written.
        Dim yReso As Single = _Image.VerticalResolution
        Dim xReso As Single = _Image.HorizontalResolution
        ' TIFF compression tag values map to GDI+ EncoderValue numbers: 3 and 4 to
        ' CompressionCCITT3 and CCITT4, 5 to CompressionLZW (2), 32773 to CompressionRle (5), and 0,
        ' 1, 2, 7, 8 to CompressionNone (6).
        Select Case GetCompression()
            Case 3, 4  'GroupFax Compression
                'Convert to a compressed Binary Image file.
                Dim myBitmapData, myTempBitmapData As BitmapData

                'If the Bitmap is not a 32bpp PArgb bitmap, copy it to one.
                If _ImageTemp.PixelFormat <> Imaging.PixelFormat.Format32bppPArgb Then
                    Dim myGraphic As Graphics
                    Dim myNewImage As Bitmap
                    ' The pixel loop reads four bytes per pixel at fixed offsets, so any other
                    ' pixel format is first drawn onto a 32bpp PArgb copy, which then replaces
                    ' _ImageTemp.
                    myNewImage = New Bitmap(_ImageTemp.Width, _ImageTemp.Height, Imaging.PixelFormat.Format32bppPArgb)
                    myGraphic = Graphics.FromImage(myNewImage)
                    myGraphic.DrawImage(_ImageTemp, New Rectangle(0, 0, _ImageTemp.Width, _ImageTemp.Height), 0, 0, _ImageTemp.Width, _ImageTemp.Height, GraphicsUnit.Pixel)
                    _ImageTemp.Dispose()
                    myGraphic.Dispose()
                    _ImageTemp = myNewImage
                End If

                ' ReadOnly access is enough: the source pixels are only sampled.
                myTempBitmapData = _ImageTemp.LockBits(New Rectangle(0, 0, _ImageTemp.Width, _ImageTemp.Height), ImageLockMode.ReadOnly, _ImageTemp.PixelFormat)

                ' Set the image so that it is a binary-level format
                bm = New Bitmap(_ImageTemp.Width, _ImageTemp.Height, Imaging.PixelFormat.Format1bppIndexed)
                ' The 1bpp bitmap is kept in the field bm, because SaveFaxTiff reads its bits
                ' again when the GDI+ encoder is missing.
                myBitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, Imaging.PixelFormat.Format1bppIndexed)

                ' Translate pixels to binary format
                For y As Integer = 0 To _ImageTemp.Height - 1
                    For x As Integer = 0 To _ImageTemp.Width - 1
                        ' In 32bpp memory the bytes run blue, green, red, alpha. For a
                        ' 100-pixel-wide image the stride is 400, so pixel (2, 1) starts at 400 +
                        ' 8 = 408; red is at 410, green at 409 and blue at 408.
                        Dim offset As Integer = y * myTempBitmapData.Stride + x * 4
                        Dim new_color As Color = Color.FromArgb(CType(Runtime.InteropServices.Marshal.ReadByte(myTempBitmapData.Scan0, offset + 2), Integer), CType(Runtime.InteropServices.Marshal.ReadByte(myTempBitmapData.Scan0, offset + 1), Integer), CType(Runtime.InteropServices.Marshal.ReadByte(myTempBitmapData.Scan0, offset), Integer))
                        ' A pixel brighter than half sets its bit, which reads as white in the
                        ' 1bpp palette; bits for darker pixels are left as they are.
                        If (new_color.GetBrightness > 0.5) Then
                            SetIndexedPixel(x, y, myBitmapData, True)
                        End If

                    Next
                Next

                bm.UnlockBits(myBitmapData)
                _ImageTemp.UnlockBits(myTempBitmapData)
                ' GDI+ EncoderValue 3 is CompressionCCITT3 and 4 is CompressionCCITT4, the same
                ' numbers as TIFF compression codes 3 and 4.
                If GetCompression() = 3 Then
                    myEncoderParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Compression, Convert.ToInt64(3))
                Else
                    myEncoderParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Compression, Convert.ToInt64(4))
                End If
                ' CopyProperties returns False when the bitmap refuses the items; the tags are
                ' then written into the saved file by WriteTags.
                Dim myTagsLeft As Boolean = Not CopyProperties(bm)
                _Image.Dispose()
                ' The MultiFrame flag opens a multi-frame file, so the SaveAdd calls below can
                ' append pages until the Flush.
                myEncoderParameters.Param(1) = New Imaging.EncoderParameter(Imaging.Encoder.SaveFlag, CLng(Imaging.EncoderValue.MultiFrame))
                ' A zero resolution is skipped, because SetResolution needs positive values.
                If xReso > 0 AndAlso yReso > 0 Then bm.SetResolution(xReso, yReso)
                Dim myFaxSaved As Boolean = False
                Try
                    ' The CCITT encoder parameters apply here; when the encoder throws
                    ' NotImplementedException, SaveFaxTiff writes an uncompressed single page and
                    ' RewriteTiff recompresses it and adds the other pages.
                    bm.Save(NewFileName, myImageCodecInfo, myEncoderParameters)
                Catch ex As NotImplementedException
                    ' libgdiplus has no CCITT encoder, so LibTiff.NET writes every page instead.
                    SaveFaxTiff(NewFileName, xReso, yReso)
                    RewriteTiff(NewFileName)
                    myFaxSaved = True
                End Try
                ' The SaveAdd path runs only after bm.Save succeeded; the LibTiff.NET path has
                ' already added pages 1 and up.
                If Not myFaxSaved Then
                    'Save TIFF---------------------------------------------------------------------------------------
                    Dim myMultiFrameParameters As New Imaging.EncoderParameters(1)
                    myMultiFrameParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.SaveFlag, CLng(Imaging.EncoderValue.FrameDimensionPage))
                    ' Pages 1 and up are appended unchanged from the temp copy; a single-page file
                    ' runs the loop zero times.
                    Dim myBitmap As New Bitmap(_TempFile)
                    For x As Integer = 1 To myBitmap.GetFrameCount(Imaging.FrameDimension.Page) - 1
                        myBitmap.SelectActiveFrame(Imaging.FrameDimension.Page, x)
                        bm.SaveAdd(myBitmap, myMultiFrameParameters)
                    Next x
                    ' The Flush call closes the multi-frame file, so WriteTags can open it
                    ' afterwards.
                    myMultiFrameParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.SaveFlag, CLng(Imaging.EncoderValue.Flush))
                    bm.SaveAdd(myMultiFrameParameters)
                    myBitmap.Dispose()
                End If
                bm.Dispose()
                ' Tags go in last, after GDI+ and LibTiff.NET have closed the file, since both
                ' rewrite it.
                If myTagsLeft Then WriteTags(NewFileName, "taglib/tiff")
                'Save TIFF---------------------------------------------------------------------------------------
            Case Else
                ' Any compression code not listed here leaves Param(0) unset.
                Select Case GetCompression()
                    Case 5 'LZW Compression
                        myEncoderParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Compression, Convert.ToInt64(2))
                    Case 32773 'PackBits Compression
                        myEncoderParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Compression, Convert.ToInt64(5))
                    Case 0, 1, 2, 7, 8 'Uncompressed
                        myEncoderParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Compression, Convert.ToInt64(6))
                End Select
                ' Here the tags go onto _ImageTemp, which is the bitmap saved in this branch.
                Dim myTagsLeft As Boolean = Not CopyProperties(_ImageTemp)

                _Image.Dispose()
                myEncoderParameters.Param(1) = New Imaging.EncoderParameter(Imaging.Encoder.SaveFlag, CLng(Imaging.EncoderValue.MultiFrame))
                If xReso > 0 AndAlso yReso > 0 Then _ImageTemp.SetResolution(xReso, yReso)
                ' This call writes the first page; the encoder parameters give it the mapped
                ' compression and start the multi-frame file.
                _ImageTemp.Save(NewFileName, myImageCodecInfo, myEncoderParameters)
                'Save TIFF---------------------------------------------------------------------------------------
                Dim myMultiFrameParameters As New Imaging.EncoderParameters(1)
                myMultiFrameParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.SaveFlag, CLng(Imaging.EncoderValue.FrameDimensionPage))
                ' The temp copy supplies pages 1 and up; its first frame is already in the file
                ' through _ImageTemp.
                Dim myBitmap As New Bitmap(_TempFile)
                Try
                    For x As Integer = 1 To myBitmap.GetFrameCount(Imaging.FrameDimension.Page) - 1
                        myBitmap.SelectActiveFrame(Imaging.FrameDimension.Page, x)
                        _ImageTemp.SaveAdd(myBitmap, myMultiFrameParameters)
                    Next x
                    myMultiFrameParameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.SaveFlag, CLng(Imaging.EncoderValue.Flush))
                    ' The Flush ends the multi-frame file; WriteResolution and WriteTags open it
                    ' again afterwards.
                    _ImageTemp.SaveAdd(myMultiFrameParameters)
                Catch ex As NotImplementedException
                    ' A JPEG or PNG source has no compression or pages to add: its one frame stays as written.
                    If myBitmap.RawFormat.Equals(ImageFormat.Tiff) Then RewriteTiff(NewFileName)
                End Try
                ' The temp copy is closed before the file is patched, and the temp file stays for
                ' later saves.
                myBitmap.Dispose()
                ' Resolution is patched into the first page after every other writer of the file
                ' has finished.
                If xReso > 0 AndAlso yReso > 0 Then WriteResolution(NewFileName, xReso, yReso)
                'Save TIFF---------------------------------------------------------------------------------------
                _Image.Dispose()
                ' The tags are written last, so the directory rewrites by GDI+ and LibTiff.NET do
                ' not drop them.
                If myTagsLeft Then WriteTags(NewFileName, "taglib/tiff")
        End Select
        ' _Image is rebuilt from the saved bitmap so the object can be edited and saved again; it
        ' has one frame, and later saves take the extra pages from _TempFile again.
        _Image = New Bitmap(_ImageTemp)
        'Transfers property data to the new image
        If Not CopyProperties(_Image) Then ReadBack(NewFileName)
        ' In the CCITT branch _ImageTemp is still the 32bpp copy, so _Image keeps colour pixels
        ' while the file holds the 1bpp pages.
        _ImageTemp.Dispose()
    End Sub

    ''' <summary>
    ''' Reads tag 259 from _Image each time, without the cached fallback of Compression. An image
    ''' without the tag gives 0, which SaveAsTiff writes as CompressionNone (6).
    ''' </summary>
    Private Function GetCompression() As Integer
        Dim myReturn As Integer = 0
        For i As Integer = 0 To _Image.PropertyIdList.Length - 1
            If _Image.PropertyIdList(i) = 259 Then
                myCompressionProperty = _Image.PropertyItems(i)
                myReturn = BitConverter.ToUInt16(myCompressionProperty.Value, 0)
            End If
        Next
        Return myReturn
    End Function

    '' -- save image as jpeg \\
    Public Sub SaveAsJpeg(ByVal NewFileName As String)

        ' Same order as the TIFF path: copy the bitmap, snapshot tags and resolution, dispose
        ' _Image, write, patch, then rebuild _Image.
        _ImageTemp = New Bitmap(_Image)
        _ImageProperties = Nothing
        _ImageProperties = _Image.PropertyItems
        Dim yReso As Single = _Image.VerticalResolution
        Dim xReso As Single = _Image.HorizontalResolution

        ' When the copy refuses the tags, they are written into the JPEG by WriteTags once the
        ' file exists.
        Dim myTagsLeft As Boolean = Not CopyProperties(_ImageTemp)
        _Image.Dispose()
        If xReso > 0 AndAlso yReso > 0 Then _ImageTemp.SetResolution(xReso, yReso)
        ' No encoder parameters are passed, so GDI+'s default JPEG quality is used.
        _ImageTemp.Save(NewFileName, Imaging.ImageFormat.Jpeg)
        ' The JFIF density is patched before WriteTags; TagLibSharp rewrites the file and keeps
        ' the patched header values.
        If xReso > 0 AndAlso yReso > 0 Then WriteDensity(NewFileName, xReso, yReso)
        If myTagsLeft Then WriteTags(NewFileName, "taglib/jpeg")
        ' The JPEG-compressed pixels are not read back; _Image takes the in-memory pixels of
        ' _ImageTemp.
        _Image = New Bitmap(_ImageTemp)
        ' When the new _Image refuses the items, it is replaced with the saved file so the tags
        ' can be read back from disk.
        If Not CopyProperties(_Image) Then ReadBack(NewFileName)
        _ImageTemp.Dispose()
    End Sub

    '' -- Copies _ImageProperties onto a bitmap; False where GDI+ cannot add them \\
    '' -- (libgdiplus refuses on a bitmap made in memory) \\
    Private Function CopyProperties(ByVal Target As Bitmap) As Boolean
        ' Items are set in the snapshot's order; the first failure stops the loop, and items
        ' already set stay on Target.
        Try
            For Each myPropertyItem As Imaging.PropertyItem In _ImageProperties
                Target.SetPropertyItem(myPropertyItem)
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    '' -- Where the tags could not be copied, the saved file is loaded again (libgdiplus reads tags from files only) \\
    Private Sub ReadBack(ByVal FileName As String)
        ' The reloaded _Image keeps FileName open until it is disposed again, like the image that
        ' GetImage loads.
        _Image.Dispose()
        _Image = CType(Image.FromFile(FileName), Bitmap)
    End Sub

    '' -- libgdiplus loads from a TIFF or JPEG only the tags it knows: the byte, ASCII and undefined ones \\
    '' -- of the first directory and its EXIF and GPS directories that it left out are added through TagLibSharp \\
    Private Sub ReadTags(ByVal FileName As String, ByVal MimeType As String)
        ' ReadStyle.Average parses the tags without a full scan of the image data.
        Using myFile As TagLib.File = TagLib.File.Create(FileName, MimeType, TagLib.ReadStyle.Average)
            Dim myTag As TagLib.IFD.IFDTag = CType(myFile.GetTag(TagLib.TagTypes.TiffIFD), TagLib.IFD.IFDTag)
            ' A file with no IFD tag, such as a JPEG without EXIF, adds nothing.
            If myTag Is Nothing Then Return
            ' Entries come from the first main directory, then every EXIF directory, then every
            ' GPS directory, flattened into one sequence.
            For Each myEntry As TagLib.IFD.IFDEntry In {myTag.Structure.Directories(0)}.Concat(myTag.ExifIFD.Directories).Concat(myTag.GPSIFD.Directories).SelectMany(Function(d) d.Values)
                Dim myType As UShort, myCount As UInteger
                ' Rendering with offset 0 gives the entry's bytes together with its TIFF type code
                ' and count.
                Dim myData As TagLib.ByteVector = myEntry.Render(False, 0, myType, myCount)
                ' Only types 1, 2 and 7 are added, and only ids that GDI+ has not loaded already,
                ' so loaded values are never replaced.
                If (myType = 1 OrElse myType = 2 OrElse myType = 7) AndAlso Array.IndexOf(_Image.PropertyIdList, CInt(myEntry.Tag)) < 0 Then
                    ' Len and Value are taken from the rendered bytes, so an ASCII value keeps its
                    ' NUL when it is stored.
                    Dim myProperty As Imaging.PropertyItem = NewPropertyItem()
                    myProperty.Id = myEntry.Tag
                    myProperty.Len = myData.Count
                    myProperty.Type = CShort(myType)
                    myProperty.Value = myData.Data
                    _Image.SetPropertyItem(myProperty)
                End If
            Next
        End Using
    End Sub

    '' -- libgdiplus writes no property items into a saved file, so the byte, ASCII and \\
    '' -- undefined ones (the types the setters write) go in through TagLibSharp \\
    Private Sub WriteTags(ByVal FileName As String, ByVal MimeType As String)
        ' Passing True to GetTag creates the IFD tag when the file has none, so a fresh GDI+
        ' output can still receive tags.
        Using myFile As TagLib.File = TagLib.File.Create(FileName, MimeType, TagLib.ReadStyle.Average)
            Dim myTag As TagLib.IFD.IFDTag = CType(myFile.GetTag(TagLib.TagTypes.TiffIFD, True), TagLib.IFD.IFDTag)
            For Each myItem As Imaging.PropertyItem In _ImageProperties
                ' GDI+ numbers GPS tags from 0 and puts EXIF tags beside the others; each goes back to its own directory.
                Dim myIFD As TagLib.IFD.IFDStructure = If(myItem.Id < &H20, myTag.GPSIFD, If([Enum].IsDefined(GetType(TagLib.IFD.Tags.ExifEntryTag), CUShort(myItem.Id)), myTag.ExifIFD, myTag.Structure))
                ' Items of types other than 1, 2 and 7, such as shorts and rationals, are not
                ' written here.
                Select Case myItem.Type
                    Case 1
                        ' SetEntry puts the entry in directory 0 of the chosen structure and
                        ' replaces any entry there with the same tag.
                        myIFD.SetEntry(0, New TagLib.IFD.Entries.ByteVectorIFDEntry(CUShort(myItem.Id), New TagLib.ByteVector(myItem.Value)))
                    Case 2
                        ' GetString drops the one trailing NUL; the entry's rendering adds the
                        ' terminator again.
                        myIFD.SetEntry(0, New TagLib.IFD.Entries.StringIFDEntry(CUShort(myItem.Id), GetString(myItem.Value)))
                    Case 7
                        myIFD.SetEntry(0, New TagLib.IFD.Entries.UndefinedIFDEntry(CUShort(myItem.Id), New TagLib.ByteVector(myItem.Value)))
                End Select
            Next
            ' Directory 0 is sorted, and the recursion also sorts the EXIF and GPS directories,
            ' which hang from it as sub-IFD entries.
            SortEntries(myTag.Structure.Directories(0))
            ' Saving rewrites the file through TagLibSharp; the file handle is released when the
            ' Using block ends.
            myFile.Save()
        End Using
    End Sub

    '' -- TIFF wants each directory in ascending tag order, and SetEntry adds a new tag at the end: \\
    '' -- the entries of Directory and of the directories under it are put in order \\
    Private Shared Sub SortEntries(ByVal Directory As TagLib.IFD.IFDDirectory)
        ' The entries are copied out and sorted before Clear, then added back in ascending tag
        ' order.
        Dim myEntries As TagLib.IFD.IFDEntry() = Directory.Values.OrderBy(Function(e) e.Tag).ToArray()
        Directory.Clear()
        For Each myEntry As TagLib.IFD.IFDEntry In myEntries
            Directory.Add(myEntry.Tag, myEntry)
            ' A sub-IFD entry holds its own structure, so each of its directories is sorted too,
            ' at any depth.
            If TypeOf myEntry Is TagLib.IFD.Entries.SubIFDEntry Then Array.ForEach(CType(myEntry, TagLib.IFD.Entries.SubIFDEntry).Structure.Directories, AddressOf SortEntries)
        Next
    End Sub

    '' -- libgdiplus cannot write a 1bpp TIFF: LibTiff.NET writes bm's bits, uncompressed, as a file of one page \\
    Private Sub SaveFaxTiff(ByVal NewFileName As String, ByVal xReso As Single, ByVal yReso As Single)
        ' The lock stays held until every row is copied and the Tiff is closed.
        Dim myData As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadOnly, Imaging.PixelFormat.Format1bppIndexed)
        ' The buffer holds one stride of packed bits, eight pixels per byte, the layout that
        ' SetIndexedPixel writes.
        Dim myLine(myData.Stride - 1) As Byte
        ' Mode "w" creates or overwrites NewFileName. No COMPRESSION tag is set, so the page is
        ' written uncompressed, and RewriteTiff then recompresses it.
        Using myTiff As Tiff = Tiff.Open(NewFileName, "w")
            myTiff.SetField(TiffTag.IMAGEWIDTH, bm.Width)
            myTiff.SetField(TiffTag.IMAGELENGTH, bm.Height)
            myTiff.SetField(TiffTag.BITSPERSAMPLE, 1)
            myTiff.SetField(TiffTag.SAMPLESPERPIXEL, 1)
            ' In bm, as in GDI+'s 1bpp palette, a set bit is white.
            myTiff.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISBLACK)
            ' Rows per strip equal to the height puts the whole page in one strip.
            myTiff.SetField(TiffTag.ROWSPERSTRIP, bm.Height)
            ' The resolution comes from the loaded image; RewriteTiff's CopyPage carries these
            ' tags onto the first page.
            myTiff.SetField(TiffTag.XRESOLUTION, xReso)
            myTiff.SetField(TiffTag.YRESOLUTION, yReso)
            myTiff.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
            For y As Integer = 0 To bm.Height - 1
                ' Scan0 plus y times the stride is the start of row y in the locked bitmap memory.
                Runtime.InteropServices.Marshal.Copy(myData.Scan0 + y * myData.Stride, myLine, 0, myData.Stride)
                myTiff.WriteScanline(myLine, y)
            Next
        End Using
        ' Unlocking after the Using block leaves bm whole for the Dispose that follows in
        ' SaveAsTiff.
        bm.UnlockBits(myData)
    End Sub

    '' -- libgdiplus writes one frame, uncompressed: LibTiff.NET writes the file again from that frame in the \\
    '' -- compression of the temp copy, then adds pages 1 and up of the temp copy as they are \\
    Private Sub RewriteTiff(ByVal NewFileName As String)
        ' A fresh temp file gets a copy of the single-page output, so NewFileName can be opened
        ' for writing while that page is read from the copy.
        Dim myFirstPage As String = Path.GetTempFileName()
        File.Copy(NewFileName, myFirstPage, True)
        ' The three files are opened together: the output is truncated, the first page is read
        ' from the copy, and the compression and later pages come from _TempFile.
        Using myTiff As Tiff = Tiff.Open(NewFileName, "w"), myFirst As Tiff = Tiff.Open(myFirstPage, "r"), mySource As Tiff = Tiff.Open(_TempFile, "r")
            ' libgdiplus's frame has no SubfileType or PageNumber: page 0 takes them from the source's first page.
            For Each myTag As TiffTag In {TiffTag.SUBFILETYPE, TiffTag.PAGENUMBER}
                ' These fields go onto the output page before CopyPage runs. The first-page copy
                ' lacks them, so CopyPage leaves them in place.
                If mySource.GetField(myTag) IsNot Nothing Then myTiff.SetField(myTag, Array.ConvertAll(mySource.GetField(myTag), Function(v) v.Value))
            Next
            ' Page 0 takes the compression of the source's first directory; when it differs from
            ' the copy's, the page is re-encoded row by row.
            CopyPage(myFirst, myTiff, mySource.GetField(TiffTag.COMPRESSION)(0).ToInt())
            ' Each later source page is passed with its own compression, so CopyPage copies its
            ' strips byte for byte.
            For myPage As Short = 1 To mySource.NumberOfDirectories() - 1
                mySource.SetDirectory(myPage)
                CopyPage(mySource, myTiff, mySource.GetField(TiffTag.COMPRESSION)(0).ToInt())
            Next
        End Using
        ' The copy of the first page is deleted only after the Using block has closed all three
        ' files.
        File.Delete(myFirstPage)
    End Sub

    '' -- libgdiplus writes no resolution into a TIFF: LibTiff.NET puts the source's on the first page, in pixels per inch \\
    Private Shared Sub WriteResolution(ByVal NewFileName As String, ByVal xReso As Single, ByVal yReso As Single)
        ' Mode "r+" opens the existing file and makes its first directory current.
        Using myTiff As Tiff = Tiff.Open(NewFileName, "r+")
            myTiff.SetField(TiffTag.XRESOLUTION, xReso)
            myTiff.SetField(TiffTag.YRESOLUTION, yReso)
            myTiff.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
            ' RewriteDirectory writes the changed first directory back into the file, leaving the
            ' other pages as they are.
            myTiff.RewriteDirectory()
        End Using
    End Sub

    '' -- libgdiplus leaves the JPEG's JFIF density at 1:1 with no unit: the source's goes in, in dots per inch \\
    Private Shared Sub WriteDensity(ByVal NewFileName As String, ByVal xReso As Single, ByVal yReso As Single)
        ' The file must begin with SOI followed at once by a JFIF APP0 segment, the layout GDI+
        ' writes, because the offset is fixed.
        Using myStream As FileStream = File.Open(NewFileName, FileMode.Open)
            ' After SOI (2 bytes), the APP0 marker and length (4) and "JFIF", 0, version (7) come the unit and the two densities.
            myStream.Position = 13
            ' Unit byte 1 means dots per inch, and each density is a big-endian 16-bit number: 300
            ' dpi gives the bytes 1, 44 (300 >> 8 = 1, 300 And 255 = 44).
            myStream.Write({1, CByte(CInt(xReso) >> 8), CByte(CInt(xReso) And &HFF), CByte(CInt(yReso) >> 8), CByte(CInt(yReso) And &HFF)}, 0, 5)
        End Using
    End Sub

    '' -- One page from Source to Target: its strips as they are, or row by row into NewCompression \\
    Private Shared Sub CopyPage(ByVal Source As Tiff, ByVal Target As Tiff, ByVal NewCompression As Integer)
        ' These fields describe a page's layout, compression, resolution and page place; a field
        ' the source lacks is skipped.
        Dim myTags As TiffTag() = {TiffTag.IMAGEWIDTH, TiffTag.IMAGELENGTH, TiffTag.BITSPERSAMPLE, TiffTag.SAMPLESPERPIXEL, TiffTag.PHOTOMETRIC, TiffTag.PLANARCONFIG, TiffTag.COMPRESSION, TiffTag.ROWSPERSTRIP, TiffTag.FILLORDER, TiffTag.PREDICTOR, TiffTag.COLORMAP, TiffTag.EXTRASAMPLES, TiffTag.T4OPTIONS, TiffTag.T6OPTIONS, TiffTag.XRESOLUTION, TiffTag.YRESOLUTION, TiffTag.RESOLUTIONUNIT, TiffTag.SUBFILETYPE, TiffTag.PAGENUMBER}
        For Each myTag As TiffTag In myTags
            Dim myValue As FieldValue() = Source.GetField(myTag)
            ' GetField returns FieldValue wrappers, so their raw values are passed to SetField.
            If myValue IsNot Nothing Then Target.SetField(myTag, Array.ConvertAll(myValue, Function(v) v.Value))
        Next
        ' When the compression matches, the strips are moved still encoded, so the data is not
        ' decoded or encoded again.
        If Source.GetField(TiffTag.COMPRESSION)(0).ToInt() = NewCompression Then
            For myStrip As Integer = 0 To Source.NumberOfStrips() - 1
                Dim myBytes(CInt(Source.RawStripSize(myStrip)) - 1) As Byte
                ' ReadRawStrip returns the number of bytes read, and exactly that many are written
                ' as strip myStrip of the target.
                Target.WriteRawStrip(myStrip, myBytes, Source.ReadRawStrip(myStrip, myBytes, 0, myBytes.Length))
            Next
        Else
            ' This overrides the COMPRESSION value copied above, so the scanlines below are
            ' encoded in NewCompression.
            Target.SetField(TiffTag.COMPRESSION, NewCompression)
            Dim myLine(Source.ScanlineSize() - 1) As Byte
            ' Each row is decoded from the source and encoded again into the target, one scanline
            ' at a time.
            For y As Integer = 0 To Source.GetField(TiffTag.IMAGELENGTH)(0).ToInt() - 1
                Source.ReadScanline(myLine, y)
                Target.WriteScanline(myLine, y)
            Next
        End If
        ' WriteDirectory finishes this page, so the next CopyPage call starts a new directory.
        Target.WriteDirectory()
    End Sub
    ''' <summary>
    ''' Returns the first installed encoder with the given MIME type, or Nothing when there is none.
    ''' </summary>
    Private Shared Function GetEncoderInfo(ByVal mimeType As String) As Imaging.ImageCodecInfo
        Dim j As Integer
        Dim encoders() As Imaging.ImageCodecInfo
        encoders = Imaging.ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            ' Option Compare Text makes this = ignore case, so "image/TIFF" would also match.
            If encoders(j).MimeType = mimeType Then
                Return encoders(j)
            End If
        Next j
        Return Nothing
    End Function

    '' -- Internal helper to generate Binary TIFF Images \\
    '' -- Used with SaveAsTiff \\
    '' -- This will set single pixel on a Bitmap Indexed Format Image \\
    Protected Sub SetIndexedPixel(ByVal x As Integer, ByVal y As Integer, ByVal bmd As BitmapData, ByVal pixel As Boolean)
        ' One bit per pixel, so byte x >> 3 of row y holds the pixel: x = 10 gives byte 1 of the
        ' row.
        Dim index As Integer = y * bmd.Stride + (x >> 3)

        Dim p As Byte = Runtime.InteropServices.Marshal.ReadByte(bmd.Scan0, index)
        ' The leftmost pixel sits in the high bit: x = 10 gives 10 And 7 = 2, and &H80 >> 2 =
        ' &H20.
        Dim mask As Byte = CType(&H80 >> (x And &H7), Byte)

        If pixel Then
            p = CType(p Or mask, Byte)
        Else
            ' Mask Xor &HFF flips the mask, so And clears only this pixel's bit; &H20 becomes
            ' &HDF.
            p = CType(p And (mask Xor &HFF), Byte)
        End If
        Runtime.InteropServices.Marshal.WriteByte(bmd.Scan0, index, p)
    End Sub

    '' -- PropertyItem has no public constructor; an empty one is made without calling it \\
    Private Function NewPropertyItem() As Imaging.PropertyItem
        Return CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Imaging.PropertyItem)), Imaging.PropertyItem)
    End Function

    '' -- WINDOWS SPECIFIC EXIF TAGS \\\
    Private Sub SetPropertyWindows(ByVal PropertyID As Integer, ByVal PropertyString As String)
        ' The text is stored as UTF-16 with no terminating NUL under type 1, so "Hi" becomes 4
        ' bytes with Len 4.
        Dim myByteArray As Byte()
        ' PropertyItem has no public constructor, so an empty one is made without it.
        Dim myProperty As Imaging.PropertyItem = NewPropertyItem()
        myByteArray = System.Text.Encoding.Unicode.GetBytes(PropertyString)
        myProperty.Id = PropertyID
        myProperty.Len = myByteArray.GetLength(0)
        myProperty.Type = 1
        myProperty.Value = myByteArray
        ' SetPropertyItem replaces an existing item with the same id, or adds a new one.
        _Image.SetPropertyItem(myProperty)
    End Sub

    '' -- WINDOWS SPECIFIC EXIF TAGS \\\
    Private Function GetPropertyWindows(ByVal PropertyID As Integer) As String
        ' Scans every item, so when an id occurs twice the last match wins; a missing id returns
        ' an empty string.
        Dim myPropertyString As String = String.Empty
        Try
            For Each myProperty As Imaging.PropertyItem In _Image.PropertyItems
                If myProperty.Id = PropertyID Then
                    myPropertyString = System.Text.Encoding.Unicode.GetString(myProperty.Value)
                End If
            Next
        Catch ex As Exception
            ' A failure while reading, such as _Image not yet loaded, returns what was found so
            ' far, normally an empty string.
            Return myPropertyString
        End Try
        Return myPropertyString.ToString

    End Function

    '' -- Theses are Cross Platform EXIF Tag Properties \\\
    Private Sub SetProperty(ByVal TagName As TagName, ByVal PropertyValue As String, ByVal TagData As TagData)
        ' ASCII text with a NUL appended, so "abc" becomes 4 bytes with Len 4; characters outside
        ' ASCII are encoded as "?".
        Dim myByteArray As Byte()
        Dim myProperty As Imaging.PropertyItem = NewPropertyItem()
        myByteArray = System.Text.Encoding.ASCII.GetBytes(PropertyValue & vbNullChar)
        myProperty.Id = TagName
        myProperty.Len = myByteArray.GetLength(0)
        myProperty.Type = TagData
        myProperty.Value = myByteArray
        _Image.SetPropertyItem(myProperty)
    End Sub

    '' -- Cross Platform Exif Data \\\
    Public Sub SetPropertyRaw(ByVal TagName As TagName, ByVal PropertyValue As String, ByVal TagData As TagData)
        ' Writes a tag from text in a form chosen by TagData: 2 as ASCII, 5 as space-separated
        ' numbers, 7 as prefixed text. Other types write nothing, and _Image must be loaded.
        Dim myByteArray As Byte()
        Dim myProperty As Imaging.PropertyItem = NewPropertyItem()
        ' myByteArray starts as one zero byte; each case that writes an item first sets its own
        ' bytes.
        Dim myDefault As Byte() = {0}
        myByteArray = myDefault
        Select Case TagData
            ' Type 2: NUL-terminated ASCII, the same bytes SetProperty writes.
            Case TagData.GpsLatitudeRef 'value = 2-4 Bytes
                myByteArray = System.Text.Encoding.ASCII.GetBytes(PropertyValue & vbNullChar)
                myProperty.Id = TagName
                ' Tag &H132 (DateTime) is stored with Len fixed at 20, whatever the string length.
                If TagName = &H132 Then
                    myProperty.Len = 20
                Else
                    myProperty.Len = myByteArray.GetLength(0)
                End If
                myProperty.Type = TagData
                myProperty.Value = myByteArray
                _Image.SetPropertyItem(myProperty)
            ' Type 5: the text is an even count of numbers, numerator then denominator. "35 1 20
            ' 1" makes 4 numbers and 16 bytes, each number the low byte of a little-endian 4-byte
            ' slot.
            Case TagData.GpsLatitude
                Dim myData As String = PropertyValue.Trim
                ' Removing the spaces makes "35 1 20 1" the single number "351201", so any letter
                ' or other symbol ends the call without writing.
                If Not IsNumeric(myData.Replace(" ", "")) Then
                    Exit Sub
                End If
                Dim myArray() As String = myData.Split(" ")
                ' An odd count cannot pair into rationals, so nothing is written.
                If Not myArray.Length Mod 2 = 0 Then
                    Exit Sub
                End If
                ' The upper bound (n - 1) * 4 + 3 gives 4n bytes; for n = 4 that is Dim
                ' myByte(15), 16 bytes.
                Dim myByte(((myArray.Length - 1) * 4) + 3) As Byte
                For i As Integer = 0 To myArray.Length - 1
                    ' Convert.ToByte throws OverflowException for a number above 255 or below 0,
                    ' and for a fraction it rounds; the exception leaves the call with nothing
                    ' written.
                    myByte.SetValue(Convert.ToByte(myArray(i)), i * 4)
                Next
                myProperty.Id = TagName
                myProperty.Len = myByte.GetLength(0)
                myProperty.Type = TagData
                myProperty.Value = myByte
                _Image.SetPropertyItem(myProperty)
            ' Type 7: an 8-byte prefix followed by the ASCII text with no NUL, the layout that
            ' GetExifRaw strips for tag 37510.
            Case TagData.GridSize
                Dim myPrefix As Byte() = {&H41, &H53, &H43, &H49, &H49, 0, 0, 0}
                myByteArray = System.Text.Encoding.ASCII.GetBytes(PropertyValue)
                Dim values As Byte() = myPrefix
                Array.Resize(values, values.Length + myByteArray.Length)
                Array.Copy(myByteArray, 0, values, 8, myByteArray.Length)
                myProperty.Id = TagName
                myProperty.Len = values.GetLength(0)
                myProperty.Type = 7
                myProperty.Value = values
                _Image.SetPropertyItem(myProperty)
            ' Types 3 and 4 and the code 6 are named but write nothing, as does any other TagData
            ' value.
            Case TagData.SubfileType, TagData.NewSubfileType, 6
                ' Not handled
        End Select
    End Sub
    '' -- Cross Platform Exif Data \\\
    Public Function GetExifRaw(ByVal TagName As TagName, ByVal TagData As TagData) As String
        ' Reads a tag as text in the same forms that SetPropertyRaw writes, chosen by TagData. A
        ' missing tag, a type without a case, or a decoding failure returns an empty string.
        Dim myPropertyString As String = String.Empty
        For Each myProperty As Imaging.PropertyItem In _Image.PropertyItems
            ' When the id occurs twice, the last match sets the result.
            If myProperty.Id = TagName Then
                Select Case TagData
                    Case TagData.GpsLatitudeRef
                        Try
                            ' Type 2: the bytes read as ASCII with one trailing NUL dropped.
                            myPropertyString = GetString(myProperty.Value)
                        Catch ex As Exception
                        End Try
                    Case TagData.GpsLatitude
                        Try
                            Dim myLength As Integer = myProperty.Value.Length
                            Dim myCounter As Integer = 0
                            If (myLength / 4) Mod 2 = 0 Then myCounter = (myLength / 4) / 2
                            Dim bld As New System.Text.StringBuilder
                            Dim myArray As New ArrayList
                            ' Each 4 bytes become a little-endian UInt32; 16 bytes give 4 numbers,
                            ' and a partial word left at the end is ignored.
                            For j As Integer = 0 To myProperty.Value.Length - 4 Step 4
                                myArray.Add(BitConverter.ToUInt32(myProperty.Value, j))
                            Next
                            ' Numbers are written in pairs, so an odd final number is left out;
                            ' 35, 1, 20, 1 becomes "35 1 20 1".
                            For j As Integer = 0 To myArray.Count - 2 Step 2
                                bld.Append(Convert.ToString(myArray(j)))
                                bld.Append(" ")
                                bld.Append(Convert.ToString(myArray(j + 1)))
                                bld.Append(" ")
                            Next
                            myPropertyString = bld.ToString.Trim
                        Catch ex As Exception
                        End Try
                    Case TagData.GridSize
                        Try
                            ' 37510 is &H9286, ExifUserComment. The first 8 characters are dropped to skip the
                            ' prefix that SetPropertyRaw writes.
                            If myProperty.Id = 37510 Then 'Temporary fix for System Exception Bug
                                myPropertyString = GetString(myProperty.Value).Substring(8)
                            Else
                                ' Other undefined tags are read as ASCII with one NUL dropped, and
                                ' surrounding spaces are trimmed.
                                myPropertyString = GetString(myProperty.Value).Trim
                            End If
                        Catch ex As Exception
                        End Try
                End Select
            End If
        Next
        Return myPropertyString
    End Function

    ''' <summary>
    ''' Converts a TagName member name to its tag id, returning -1 for an unknown name.
    ''' </summary>
    Public Function GetExifConstant(ByVal TagNameString As String) As Integer
        Dim myTagName As TagName = TagName.Unknown
        ' IsDefined compares names case-sensitively, so "artist" gives -1 even though Parse would
        ' ignore case.
        If [Enum].IsDefined(GetType(TagName), TagNameString) Then
            myTagName = [Enum].Parse(GetType(TagName), TagNameString, True)
            Return myTagName
        End If
        Return myTagName
    End Function

    ''' <summary>
    ''' Converts a tag name to its PropertyItem type code, such as "Artist" to 2 or
    ''' "ExifUserComment" to 7, and returns -1 when the name does not match in exact case.
    ''' </summary>
    Public Function GetExifDataType(ByVal TagNameString As String) As Integer
        Dim myTagData As TagData = TagData.Unknown
        If [Enum].IsDefined(GetType(TagData), TagNameString) Then
            myTagData = [Enum].Parse(GetType(TagData), TagNameString, True)
            Return myTagData
        End If
        Return myTagData
    End Function

    ''' <summary>
    ''' Returns the raw bytes of the last item with this id, or Nothing when the image has none.
    ''' </summary>
    Public Function GetExifRawByte(ByVal TagName As TagName) As Byte()
        Dim myTagName As Integer = TagName
        Dim myByte As Byte() = Nothing
        For Each myProperty As Imaging.PropertyItem In _Image.PropertyItems
            If myProperty.Id = myTagName Then
                myByte = myProperty.Value
            End If
        Next
        Return myByte
    End Function

   ''' <summary>
   ''' Only one trailing NUL is removed: bytes 65, 66, 0 give "AB", while 65, 0, 0 keep one NUL
   ''' after the "A".
   ''' </summary>
   Private Function GetString(ByVal B As Byte()) As String
      Dim sTemp As String = System.Text.Encoding.ASCII.GetString(B)
      If (sTemp.EndsWith(Chr(0))) Then
         sTemp = sTemp.Substring(0, sTemp.Length - 1)
      End If
      Return sTemp
   End Function

   ''' <summary>
   ''' The last item with this id gives the text; a missing id or a failure such as an unloaded
   ''' _Image returns an empty string.
   ''' </summary>
   Private Function GetProperty(ByVal TagName As TagName) As String
      Dim myPropertyString As String = String.Empty
      Try
         For Each myProperty As Imaging.PropertyItem In _Image.PropertyItems
            If myProperty.Id = TagName Then
               myPropertyString = GetString(myProperty.Value)
            End If
         Next
      Catch ex As Exception
         Return myPropertyString
      End Try
      Return myPropertyString.ToString
   End Function

    ''' <summary>
    ''' Set on the first Dispose call, so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
   '' -- Internal \\
   Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
      If Not Me.disposedValue Then
         If disposing Then
            _Image?.Dispose()
            ' The temp copy is deleted only when Dispose is called from code, not on the disposing
            ' = False path.
            If System.IO.File.Exists(_TempFile) = True Then System.IO.File.Delete(_TempFile)
         End If
         _Image?.Dispose()
      End If
      Me.disposedValue = True
   End Sub
    ''' <summary>
    ''' Reads eight bytes as two little-endian Int32 values: bytes 0 to 3 become Numerator and bytes
    ''' 4 to 7 Denominator. Fewer than eight bytes make Array.Copy throw.
    ''' </summary>
    Private Function GetRational(ByVal B As Byte()) As Rational
        Dim myReturn As Rational
        Dim myByteDenominator(3) As Byte
        Dim myByteNumerator(3) As Byte
        Array.Copy(B, myByteDenominator, 4)
        Array.Copy(B, 4, myByteNumerator, 0, 4)
        myReturn.Denominator = GetInt32(myByteNumerator)
        myReturn.Numerator = GetInt32(myByteDenominator)
        Return myReturn
    End Function

    ''' <summary>
    ''' Little-endian assembly: bytes &amp;H2C, &amp;H01, 0, 0 give &amp;H12C = 300; a set high bit
    ''' in B(3) gives a negative result.
    ''' </summary>
    Private Function GetInt32(ByVal B As Byte()) As Int32
        If B.Length < 4 Then Throw New ArgumentException("Data too short (4 bytes expected)", "B")

        Return (CInt(B(0)) << (8 * 0)) Or _
               (CInt(B(1)) << (8 * 1)) Or _
               (CInt(B(2)) << (8 * 2)) Or _
               (CInt(B(3)) << (8 * 3))
    End Function
   '' -- Internal \\
   Public Overloads Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
      Dispose(True)
      ' Cleanup has already run, so the runtime is told not to finalize this object as well.
      GC.SuppressFinalize(Me)
   End Sub


End Class
