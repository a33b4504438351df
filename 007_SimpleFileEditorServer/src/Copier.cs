/*
 * Works in one pass: it reads the source's shape and coding tags, resolves each override against
 * them, writes the output tags, then copies the decoded rows. Rows pass unchanged from LibTiff's
 * decoder to its encoder, so any colour conversion comes only from the JPEG colour-mode settings.
 * Rows per strip is set after the other layout tags, because LibTiff's default strip size is
 * worked out from them.
 */
using System;
using BitMiracle.LibTiff.Classic;

namespace Simple.FileEditor.Server
{
    /// <summary>
    /// Copies the current directory (tags and pixel rows) of one TIFF into the current directory
    /// of another, re-encoding it with m_compression. A value of -1 (or 0 for the planar config,
    /// fill order and rows per strip) keeps the source's setting. Tiled or stripped pages are
    /// read; the output is always stripped, so the tile sizes are not used.
    /// </summary>
    internal class Copier
    {
        public Compression m_compression = (Compression)(-1);
        public PlanarConfig m_config = 0;
        public Predictor m_defpredictor = (Predictor)(-1);
        public Predictor m_predictor = (Predictor)(-1);
        public FillOrder m_fillorder = 0;
        public int m_rowsperstrip = 0;
        public int m_tilewidth = -1;
        public int m_tilelength = -1;
        public Group3Opt m_defg3opts = (Group3Opt)(-1);
        public Group3Opt m_g3opts = (Group3Opt)(-1);

        private static readonly TiffTag[] s_tags =
        {
            TiffTag.SUBFILETYPE, TiffTag.THRESHHOLDING, TiffTag.DOCUMENTNAME, TiffTag.IMAGEDESCRIPTION,
            TiffTag.MAKE, TiffTag.MODEL, TiffTag.ORIENTATION, TiffTag.MINSAMPLEVALUE, TiffTag.MAXSAMPLEVALUE,
            TiffTag.XRESOLUTION, TiffTag.YRESOLUTION, TiffTag.RESOLUTIONUNIT, TiffTag.PAGENAME,
            TiffTag.SOFTWARE, TiffTag.DATETIME, TiffTag.ARTIST, TiffTag.HOSTCOMPUTER, TiffTag.COLORMAP,
            TiffTag.EXTRASAMPLES, TiffTag.SAMPLEFORMAT
        };

        public bool Copy(Tiff inImage, Tiff outImage)
        {
            int width = inImage.GetField(TiffTag.IMAGEWIDTH)[0].ToInt();
            int length = inImage.GetField(TiffTag.IMAGELENGTH)[0].ToInt();
            // GetFieldDefaulted gives the TIFF default when the tag is missing, which is 1 bit per
            // sample and 1 sample per pixel, so a bare bilevel page still copies.
            short bps = inImage.GetFieldDefaulted(TiffTag.BITSPERSAMPLE)[0].ToShort();
            short spp = inImage.GetFieldDefaulted(TiffTag.SAMPLESPERPIXEL)[0].ToShort();
            Compression inCompression = (Compression)inImage.GetField(TiffTag.COMPRESSION)[0].ToInt();
            Photometric photometric = (Photometric)inImage.GetField(TiffTag.PHOTOMETRIC)[0].ToInt();
            PlanarConfig config = m_config != 0 ? m_config :
                (PlanarConfig)inImage.GetFieldDefaulted(TiffTag.PLANARCONFIG)[0].ToInt();
            Compression compression = (int)m_compression != -1 ? m_compression : inCompression;

            outImage.SetField(TiffTag.IMAGEWIDTH, width);
            outImage.SetField(TiffTag.IMAGELENGTH, length);
            outImage.SetField(TiffTag.BITSPERSAMPLE, bps);
            outImage.SetField(TiffTag.SAMPLESPERPIXEL, spp);
            outImage.SetField(TiffTag.PLANARCONFIG, config);
            outImage.SetField(TiffTag.COMPRESSION, compression);

            // JPEG pages are read as RGB; a JPEG output takes RGB rows and stores them as YCbCr.
            if (inCompression == Compression.JPEG && photometric == Photometric.YCBCR)
            {
                // With JPEGCOLORMODE RGB, LibTiff's JPEG codec turns the stored YCbCr into RGB as
                // it decodes. This must come before ScanlineSize is asked below, so the row sizes
                // match the RGB rows.
                inImage.SetField(TiffTag.JPEGCOLORMODE, JpegColorMode.RGB);
                photometric = Photometric.RGB;
            }
            if (compression == Compression.JPEG && photometric == Photometric.RGB)
            {
                // The encoder takes RGB rows and stores them as YCbCr, so a YCbCr JPEG source
                // re-encoded as JPEG passes both branches and stays YCbCr.
                outImage.SetField(TiffTag.PHOTOMETRIC, Photometric.YCBCR);
                outImage.SetField(TiffTag.JPEGCOLORMODE, JpegColorMode.RGB);
            }
            else
            {
                outImage.SetField(TiffTag.PHOTOMETRIC, photometric);
            }

            FieldValue[] value = inImage.GetField(TiffTag.FILLORDER);
            // A value of 0 keeps the source's fill order; when the source has none, the tag is
            // left out and the output keeps LibTiff's default.
            if (m_fillorder != 0)
            {
                outImage.SetField(TiffTag.FILLORDER, m_fillorder);
            }
            else if (value != null)
            {
                outImage.SetField(TiffTag.FILLORDER, value[0].ToInt());
            }

            // A predictor is copied only for LZW and Deflate, and Group 3 options only for CCITT
            // Fax 3; for other compressions neither tag is written.
            if (compression == Compression.LZW || compression == Compression.DEFLATE || compression == Compression.ADOBE_DEFLATE)
            {
                value = inImage.GetField(TiffTag.PREDICTOR);
                if ((int)m_predictor != -1)
                {
                    outImage.SetField(TiffTag.PREDICTOR, m_predictor);
                }
                else if (value != null)
                {
                    outImage.SetField(TiffTag.PREDICTOR, value[0].ToInt());
                }
            }
            else if (compression == Compression.CCITTFAX3)
            {
                value = inImage.GetField(TiffTag.GROUP3OPTIONS);
                if ((int)m_g3opts != -1)
                {
                    outImage.SetField(TiffTag.GROUP3OPTIONS, m_g3opts);
                }
                else if (value != null)
                {
                    outImage.SetField(TiffTag.GROUP3OPTIONS, value[0].ToInt());
                }
            }

            foreach (TiffTag tag in s_tags)
            {
                value = inImage.GetField(tag);
                if (value != null)
                {
                    // All values of the tag are passed, since some tags, such as COLORMAP with its
                    // three arrays, hold more than one.
                    outImage.SetField(tag, Array.ConvertAll(value, v => v.Value));
                }
            }

            outImage.SetField(TiffTag.ROWSPERSTRIP, m_rowsperstrip > 0 ? m_rowsperstrip : outImage.DefaultStripSize(0));

            int planes = config == PlanarConfig.SEPARATE ? spp : 1;
            // One buffer is both read into and written from, so it takes the larger of the two row
            // sizes.
            int rowSize = Math.Max(inImage.ScanlineSize(), outImage.ScanlineSize());
            if (!inImage.IsTiled())
            {
                byte[] buf = new byte[rowSize];
                for (short s = 0; s < planes; s++)
                {
                    for (int row = 0; row < length; row++)
                    {
                        // The first failing row ends the copy, and the rows already written stay
                        // in the output.
                        if (!inImage.ReadScanline(buf, row, s) || !outImage.WriteScanline(buf, row, s))
                        {
                            return false;
                        }
                    }
                }
                return true;
            }

            // A tiled page is read one row of tiles at a time into a band of whole rows.
            int tw = inImage.GetField(TiffTag.TILEWIDTH)[0].ToInt();
            int tl = inImage.GetField(TiffTag.TILELENGTH)[0].ToInt();
            int tileRow = inImage.TileRowSize();
            // This is the number of bits per pixel within one plane: for example, 24 for
            // contiguous 8-bit RGB and 8 when the samples are separate.
            int pixelBits = bps * (config == PlanarConfig.SEPARATE ? 1 : spp);
            byte[] tile = new byte[inImage.TileSize()];
            byte[] band = new byte[rowSize * tl];
            for (short s = 0; s < planes; s++)
            {
                for (int y = 0; y < length; y += tl)
                {
                    for (int x = 0; x < width; x += tw)
                    {
                        // ReadTile returns the byte count read, or -1 on failure; the tile is
                        // chosen by a pixel inside it, here its top-left corner.
                        if (inImage.ReadTile(tile, 0, x, y, 0, s) < 0)
                        {
                            return false;
                        }
                        // This is the byte offset of the tile's left edge in a band row; for
                        // example, x = 256 at 24 bits gives 768.
                        int offset = x * pixelBits / 8;
                        for (int r = 0; r < tl; r++)
                        {
                            // Math.Min clips a tile that runs past the right edge. With width 300,
                            // tiles 256 wide and 24-bit RGB, rowSize is 900 and tileRow is 768, so
                            // the second tile copies only 900 - 768 = 132 bytes per row.
                            Buffer.BlockCopy(tile, r * tileRow, band, r * rowSize + offset, Math.Min(tileRow, rowSize - offset));
                        }
                    }
                    // The bottom band may overhang the page: with length 600 and tiles 256 high,
                    // the band at y = 512 writes only its first 88 rows.
                    for (int r = 0; r < tl && y + r < length; r++)
                    {
                        if (!outImage.WriteScanline(band, r * rowSize, y + r, s))
                        {
                            return false;
                        }
                    }
                }
            }
            return true;
        }
    }
}
