/*
 * Converts images to TIFF and JPEG files through GDI+ and LibTiff.Net. A source image is loaded as
 * a Bitmap, and GetImageBytes copies its pixel rows out through LockBits, going through a 1-bit
 * conversion or a 32-bit copy where needed. GetImageTiffBytes writes those rows into an in-memory
 * TIFF, which ConvertToTiff then saves to disk. The bitonal path thresholds 32-bit ARGB pixels
 * into packed 1-bit rows, while the color path swaps each pixel's blue and red bytes before
 * writing RGB scanlines. ConvertToJpeg instead saves through the GDI+ JPEG encoder with a quality
 * parameter.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using BitMiracle.LibTiff.Classic;

namespace Simple.FileEditor.Server
{
    public static class Bitmaps
    {
        /// <summary>
        /// Convert from any type of image to a tiff file
        /// </summary>
        /// <param name="SourceFile"></param>
        /// <param name="DestFile"></param>
        public static void ConvertToTiff(string SourceFile, string DestFile)
        {

            // The bitmap is disposed once the TIFF bytes are on disk, so the source file is held
            // only while it is converted.
            using (Bitmap OriginalImage = new System.Drawing.Bitmap(SourceFile))
            {
                // BlackAndWhite is left false, so the 24-bit color branch is used; that branch
                // writes row by row whatever byScanlines says.
                byte[] tifByteArr = GetImageTiffBytes(OriginalImage, false);

                System.IO.File.WriteAllBytes(DestFile, tifByteArr);
            }
        }

        /// <summary>
        /// Quality is passed to the GDI+ JPEG encoder as a long and is expected to be in the range
        /// 0 to 100. PageNumber (1-based; 0 means 1) chooses the page of a TIFF source.
        /// </summary>
        public static void ConvertToJpeg(string SourceFile, string DestFile, int Quality = 90, int PageNumber = 1)
        {

            using (Bitmap img = new Bitmap(SourceFile))
            {
                // Only a TIFF source with a page above 1 changes frame, and frames are zero-based,
                // so page 3 selects frame 2; page 0 or 1, or a non-TIFF source, stays on the first
                // frame.
                if (PageNumber > 1 && img.RawFormat.Equals(ImageFormat.Tiff))
                {
                    img.SelectActiveFrame(FrameDimension.Page, PageNumber - 1);
                }
                // GetEncoder returns null when no codec matches JPEG.
                ImageCodecInfo jpegEncoder = GetEncoder(ImageFormat.Jpeg);
                System.Drawing.Imaging.Encoder myEncoder = System.Drawing.Imaging.Encoder.Quality;
                EncoderParameters myEncoderParameters = new EncoderParameters(1);
                // The value is cast to long before it is wrapped, so 90 becomes 90L.
                EncoderParameter myEncoderParameter = new EncoderParameter(myEncoder, (long)Quality);
                myEncoderParameters.Param[0] = myEncoderParameter;

                img.Save(DestFile, jpegEncoder, myEncoderParameters);
            }
        }

        /// <summary>
        /// Get a byte array of the image (with tiff headr) suitable for decoding by libtiff
        /// </summary>
        /// <param name="img"></param>
        /// <param name="byScanlines"> if TRUE image will be writed to tiff scanline by scanline, otherwise - all image at once </param>
        /// <returns></returns>
        public static byte[] GetImageTiffBytes(Bitmap img, bool byScanlines, bool BlackAndWhite = false)
        {
            // Any exception thrown during the conversion, like any failed write below, makes the
            // method return null instead of bytes.
            try
            {
                byte[] img_bits = null;
                if (BlackAndWhite)
                {
                    img_bits = GetImageBytes(img, PixelFormat.Format1bppIndexed);
                }
                else
                {
                    img_bits = GetImageBytes(img, PixelFormat.Format24bppRgb);
                }

                // The TIFF is built in memory, and only the final byte array leaves this method.
                using (MemoryStream stream = new MemoryStream())
                {
                    using (Tiff tif = Tiff.ClientOpen("InMemory", "w", stream, new TiffStream()))
                    {
                        if (tif == null)
                        {
                            return null;
                        }

                        tif.SetField(TiffTag.IMAGEWIDTH, img.Width);
                        tif.SetField(TiffTag.IMAGELENGTH, img.Height);
                        // Rows per strip equals the height, so the whole image is one strip, which
                        // is why the whole-image writes below target strip 0.
                        tif.SetField(TiffTag.ROWSPERSTRIP, img.Height);
                        tif.SetField(TiffTag.XRESOLUTION, img.HorizontalResolution);
                        tif.SetField(TiffTag.YRESOLUTION, img.VerticalResolution);
                        tif.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH);
                        tif.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG);


                        // The division is exact because GetImageBytes returns Stride times Height
                        // bytes; for a 24-bit image 5 pixels wide, 15 bytes per row are padded to
                        // a stride of 16.
                        int stride = img_bits.Length / img.Height;

                        if (BlackAndWhite)
                        {
                            tif.SetField(TiffTag.SUBFILETYPE, 0);
                            tif.SetField(TiffTag.BITSPERSAMPLE, 1);
                            tif.SetField(TiffTag.FILLORDER, FillOrder.MSB2LSB);
                            tif.SetField(TiffTag.ORIENTATION, Orientation.TOPLEFT);
                            tif.SetField(TiffTag.SAMPLESPERPIXEL, 1);
                            tif.SetField(TiffTag.T6OPTIONS, 0);

                            // cols is LibTiff's unpadded row size; for a 1-bit image 100 pixels
                            // wide it is 13 bytes.
                            int cols = tif.ScanlineSize();
                            if (byScanlines)
                            {
                                int m = 0;
                                for (int i = 0; i < img.Height; i++)
                                {
                                    // m advances by the GDI+ stride, so each call starts at its
                                    // own row and the padding bytes that follow it are not counted
                                    // as pixels.
                                    if (!tif.WriteScanline(img_bits, m, i, 0))
                                    {
                                        return null;
                                    }

                                    m = m + stride;
                                }
                            }
                            else
                            {
                                // With width 100, the GDI+ stride is 16 but cols is 13, so each
                                // row's first 13 bytes are packed into a buffer of 13 times height
                                // bytes.
                                if (cols < stride)
                                {
                                    byte[] scanline = new byte[cols * img.Height];

                                    int k = 0, m = 0;
                                    for (int i = 0; i < img.Height; i++)
                                    {
                                        Buffer.BlockCopy(img_bits, k, scanline, m, cols);
                                        k = k + stride;
                                        m = m + cols;
                                    }

                                    // The packed buffer is written as the single strip; a result
                                    // of zero or less counts as failure and returns null.
                                    int num = tif.WriteEncodedStrip(0, scanline, scanline.Length);

                                    if (num <= 0)
                                    {
                                        return null;
                                    }
                                }
                                else
                                {
                                    // When rows carry no padding beyond cols, the locked bytes
                                    // already match LibTiff's layout and are written unchanged.
                                    int num = tif.WriteEncodedStrip(0, img_bits, img_bits.Length);

                                    if (num <= 0)
                                    {
                                        return null;
                                    }
                                }
                            }

                        }
                        else 
                        {
                            // color image
                            tif.SetField(TiffTag.COMPRESSION, Compression.LZW);
                            tif.SetField(TiffTag.PHOTOMETRIC, new object[] { Photometric.RGB });
                            tif.SetField(TiffTag.BITSPERSAMPLE, 8);
                            tif.SetField(TiffTag.SAMPLESPERPIXEL, 3);

                            // GDI+ keeps 24-bit pixels in blue, green, red order, while
                            // PHOTOMETRIC RGB expects red first, so the bytes are swapped in place
                            // before writing.
                            convertSamples(img_bits, img.Width, img.Height);

                            int m = 0;
                            for (int i = 0; i < img.Height; i++)
                            {
                                tif.WriteScanline(img_bits, m, i, 0);
                                m = m + stride;
                            }
                            
                        }
                    }
                    // This runs after the Tiff is disposed, so everything LibTiff writes when it
                    // closes is in the stream; ToArray still works on a closed MemoryStream.
                    return stream.ToArray(); // return byte array
                }
            }
            catch (System.Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the locked pixel rows including their padding, stride times height bytes. Any
        /// temporary bitonal or 32-bit copy is disposed here; the caller's bitmap is not.
        /// </summary>
        public static byte[] GetImageBytes(Bitmap img, PixelFormat format)
        {
            Rectangle rect = new Rectangle(0, 0, img.Width, img.Height);
            Bitmap tmpImage = img;
            byte[] retval = null;
            try
            {

                BitmapData bmpdata = null;

                if (format == PixelFormat.Format1bppIndexed)
                {
                    // A bitmap that is already 1-bit indexed is locked as it is, with no
                    // conversion.
                    if (img.PixelFormat != PixelFormat.Format1bppIndexed)
                    {
                        tmpImage = convertToBitonal(img);
                    }
                    bmpdata = tmpImage.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format1bppIndexed);
                }
                else
                {
                    // libgdiplus cannot lock a palette (indexed) bitmap as 24-bit, so such a bitmap
                    // is read through a 32-bit copy.
                    if ((img.PixelFormat & PixelFormat.Indexed) != 0)
                    {
                        // The copy made by the Bitmap copy constructor is not indexed, so it can
                        // be locked in the requested format.
                        tmpImage = new Bitmap(img);
                    }
                    bmpdata = tmpImage.LockBits(rect, ImageLockMode.ReadWrite, format);
                }
                // The buffer includes the padding at the end of each row, which callers skip by
                // using the stride.
                retval = new byte[bmpdata.Stride * bmpdata.Height];
                Marshal.Copy(bmpdata.Scan0, retval, 0, retval.Length);

                tmpImage.UnlockBits(bmpdata);

            }
            finally
            {
                // Only the temporary bitonal or copied bitmap is disposed, never the caller's.
                if (tmpImage != img)
                {
                    tmpImage.Dispose();
                }
            }

            return retval;
        }

        /// <summary>
        /// Builds a new 1-bit indexed bitmap with the source's resolution, thresholding each pixel
        /// of the 32-bit bytes from extractBytes.
        /// </summary>
        private static Bitmap convertToBitonal(Bitmap original)
        {
            int stride;
            byte[] sourcePixels = extractBytes(original, out stride);

            Bitmap destination = new Bitmap(original.Width, original.Height, PixelFormat.Format1bppIndexed);
            destination.SetResolution(original.HorizontalResolution, original.VerticalResolution);

            BitmapData bmData = destination.LockBits(new Rectangle(0, 0, destination.Width, destination.Height), ImageLockMode.WriteOnly, PixelFormat.Format1bppIndexed);
            int size = bmData.Stride * bmData.Height;
            byte[] pixels = new byte[size];

            int xx = 0;
            int destPos = 0;
            int srcPos = 0;
            int pixelTotal = 0;

            byte destByte = 0;
            // destBit is the mask for the next pixel's bit, starting at the most significant bit.
            int destBit = 0x80;
            int height = destination.Height;
            int width = destination.Width;
            // Each pixel sums the three bytes at offsets 0 to 2 of its 4-byte pixel, giving 0 to
            // 765. Totals above 500 set the bit.
            int cutoff = 500;

            for (int y = 0; y < (height); y++)
            {
                // Both positions are recomputed from their own strides each row, so padding in
                // either buffer is skipped and each output row starts on a fresh byte.
                srcPos = y * stride;
                destPos = y * bmData.Stride;
                destBit = 0x80;
                destByte = 0;
                for (xx = 0; xx < width; xx++)
                {
                    // For bytes 200, 180 and 150 the total is 530, so the bit is set; for 170, 170
                    // and 160 the total is exactly 500, so it stays clear.
                    pixelTotal = sourcePixels[srcPos] + sourcePixels[srcPos + 1] + sourcePixels[srcPos + 2];
                    if (pixelTotal > cutoff)
                    {
                        destByte += (byte)destBit;

                    }
                    // The mask reaches 0x1 on the eighth pixel, and the full byte is then stored.
                    if (destBit == 0x1)
                    {
                        pixels[destPos] = destByte;
                        destPos++;
                        destBit = 0x80;
                        destByte = 0;
                    }
                    else
                        destBit >>= 1;
                    // Each 32-bit pixel takes 4 bytes, and the fourth byte is not part of the
                    // total.
                    srcPos += 4;
                }
                // With width 10, eight pixels fill one byte and two more leave the mask at 0x20,
                // so this stores a byte whose low six bits are zero.
                if (destBit != 0x80)
                    pixels[destPos] = destByte;
            }

            // The whole buffer is copied, padding included, which leaves the padding bytes at
            // zero.
            Marshal.Copy(pixels, 0, bmData.Scan0, size);
            destination.UnlockBits(bmData);

            return destination;
        }

        /// <summary>
        /// Returns the pixels as 32-bit ARGB rows, stride times height bytes, and sets stride to
        /// the row length in bytes.
        /// </summary>
        private static byte[] extractBytes(Bitmap original, out int stride)
        {
            Bitmap convertedBitmap = null;

            try
            {
                if (original.PixelFormat != PixelFormat.Format32bppArgb)
                {
                    convertedBitmap = new Bitmap(original.Width, original.Height, PixelFormat.Format32bppArgb);
                    // Matching the resolution keeps DrawImageUnscaled at one source pixel per
                    // destination pixel.
                    convertedBitmap.SetResolution(original.HorizontalResolution, original.VerticalResolution);
                    using (Graphics graphics = Graphics.FromImage(convertedBitmap))
                    {
                        graphics.DrawImageUnscaled(original, 0, 0);
                    }
                }
                else
                {
                    convertedBitmap = original;
                }

                BitmapData bmpdata = convertedBitmap.LockBits(new Rectangle(0, 0, convertedBitmap.Width, convertedBitmap.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
                int size = bmpdata.Stride * bmpdata.Height;
                byte[] pixels = new byte[size];
                Marshal.Copy(bmpdata.Scan0, pixels, 0, size);

                convertedBitmap.UnlockBits(bmpdata);

                stride = bmpdata.Stride;
                return pixels;
            }
            finally
            {
                // Disposes only a converted copy, never the bitmap that was passed in.
                if (convertedBitmap != original)
                {
                    convertedBitmap.Dispose();
                }
            }
        }

        /// <summary>
        /// Swaps the first and third byte of every 3-byte pixel in place, so 10, 20, 30 becomes 30,
        /// 20, 10.
        /// </summary>
        private static void convertSamples(byte[] data, int width, int height)
        {
            int stride = data.Length / height;
            for (int y = 0; y < height; y++)
            {
                int offset = stride * y;
                // The loop stops at width times 3, so the padding bytes of a row are left
                // untouched.
                int strideEnd = offset + width * 3;
                for (int i = offset; i < strideEnd; i += 3)
                {
                    byte temp = data[i + 2];
                    data[i + 2] = data[i];
                    data[i] = temp;
                }
            }
        }

        /// <summary>
        /// Searches the codecs returned by GetImageDecoders for one whose FormatID equals the
        /// format's Guid, and returns null if none does.
        /// </summary>
        private static ImageCodecInfo GetEncoder(ImageFormat format)
        {
            ImageCodecInfo[] codecs = ImageCodecInfo.GetImageDecoders();
            foreach (ImageCodecInfo codec in codecs)
            {
                if (codec.FormatID == format.Guid)
                {
                    return codec;
                }
            }
            return null;
        }




    }



}
