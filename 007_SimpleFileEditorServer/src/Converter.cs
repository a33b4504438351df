/*
 * Decodes the whole input page into one packed-pixel raster with its origin at the top left, so
 * any bit depth, palette or colour model arrives as plain red, green, blue and alpha values. That
 * raster is then written out as rows of three bytes. The public fields are set before tiffcvt
 * runs, and every output tag is set before the first WriteScanline. Apart from size and colour
 * layout, only the two resolutions and their unit carry over.
 */
using System;
using BitMiracle.LibTiff.Classic;

namespace Simple.FileEditor.Server
{
    /// <summary>
    /// Writes the current directory of one TIFF into another as an 8-bit RGB page, whatever its
    /// source colour model, compressed with m_compression (JPEG pages are stored as YCbCr, at m_jpegquality).
    /// </summary>
    internal class Converter
    {
        public Compression m_compression = Compression.NONE;
        public int m_jpegquality = 75;

        public bool tiffcvt(Tiff inImage, Tiff outImage)
        {
            int width = inImage.GetField(TiffTag.IMAGEWIDTH)[0].ToInt();
            int height = inImage.GetField(TiffTag.IMAGELENGTH)[0].ToInt();

            int[] raster = new int[width * height];
            // Passing false as stopOnError lets the read carry on past errors in the source data
            // instead of stopping at the first one.
            if (!inImage.ReadRGBAImageOriented(width, height, raster, Orientation.TOPLEFT, false))
            {
                return false;
            }

            outImage.SetField(TiffTag.IMAGEWIDTH, width);
            outImage.SetField(TiffTag.IMAGELENGTH, height);
            outImage.SetField(TiffTag.BITSPERSAMPLE, 8);
            outImage.SetField(TiffTag.SAMPLESPERPIXEL, 3);
            outImage.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG);
            outImage.SetField(TiffTag.ORIENTATION, Orientation.TOPLEFT);
            outImage.SetField(TiffTag.COMPRESSION, m_compression);
            if (m_compression == Compression.JPEG)
            {
                outImage.SetField(TiffTag.PHOTOMETRIC, Photometric.YCBCR);
                outImage.SetField(TiffTag.JPEGCOLORMODE, JpegColorMode.RGB);
                outImage.SetField(TiffTag.JPEGQUALITY, m_jpegquality);
            }
            else
            {
                outImage.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB);
            }
            foreach (TiffTag tag in new[] { TiffTag.XRESOLUTION, TiffTag.YRESOLUTION, TiffTag.RESOLUTIONUNIT })
            {
                FieldValue[] value = inImage.GetField(tag);
                if (value != null)
                {
                    outImage.SetField(tag, value[0].Value);
                }
            }
            // DefaultStripSize is worked out from the row size, so it is asked only after width,
            // samples and bit depth are set; 0 lets LibTiff pick its own strip height.
            outImage.SetField(TiffTag.ROWSPERSTRIP, outImage.DefaultStripSize(0));

            byte[] line = new byte[width * 3];
            for (int row = 0; row < height; row++)
            {
                for (int x = 0; x < width; x++)
                {
                    int pixel = raster[row * width + x];
                    // Each raster int packs one pixel and its alpha byte is dropped, so pixel x
                    // fills bytes 3x to 3x+2; for example, x = 2 fills bytes 6, 7 and 8.
                    line[x * 3] = (byte)Tiff.GetR(pixel);
                    line[x * 3 + 1] = (byte)Tiff.GetG(pixel);
                    line[x * 3 + 2] = (byte)Tiff.GetB(pixel);
                }
                if (!outImage.WriteScanline(line, row))
                {
                    return false;
                }
            }
            return true;
        }
    }
}
