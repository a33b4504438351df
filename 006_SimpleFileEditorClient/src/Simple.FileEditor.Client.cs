/*
 * Provides two imaging helpers: a file-system image source that yields only a window of frames,
 * and a PDF decoder that returns a page's single embedded image directly or rasterizes the page
 * through an inner PdfDecoder. Before rasterizing, the decoder raises PreRaster with a suggested
 * resolution. Whatever value the handlers leave in the event args is applied to the inner decoder.
 */
using System;
using System.IO;

using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Codec.Pdf;

namespace Simple.FileEditor.Client {
  public class RangedFileSystemImageSource : FileSystemImageSource {
    int start;
    public int Start {
      get { return start; }
      set { start = value; this.Reset(); }
    }
    
    int finish;
    public int Finish {
      get { return finish; }
      set { finish = value; this.Reset(); }
    }

    /// <summary>
    /// Counts frames acquired since the last reset. With Start 2 and Finish 4, indexes 0, 1 and 2
    /// map to frames 2, 3 and 4. After that count is 3, which is greater than 2, so the range is
    /// inclusive.
    /// </summary>
    int count;

    public RangedFileSystemImageSource(String[] FileNames, Boolean doAllFrames, int Start, int Finish)
      : base(FileNames, doAllFrames) {
      count = 0;
      start = Start;
      finish = Finish;
      ImmediateUnload = true;
    }

    protected override void LowLevelReset() {
      count = 0;
      // Clearing count restarts the window, which is why the Start and Finish setters call Reset.
      Flush();
      base.LowLevelReset();
    }

    protected override ImageSourceNode LowLevelAcquire(int index) {
      count++;
      // Callers use zero-based indexes that are shifted by start to reach the real frame.
      return base.LowLevelAcquire(index + start);
    }

    protected override bool LowLevelHasMoreImages() {
      if (count > (finish - start)) { return false; }
      return base.LowLevelHasMoreImages();
    }
  }

  public class AdvancedPdfDecoder : MultiFramedImageDecoder {
    PdfDecoder decoder;
    int resolution;

    public int Resolution {
      get { return resolution; }
      set { resolution = value; decoder.Resolution = value; }
    }

    public AdvancedPdfDecoder()
      : base() {
      decoder = new PdfDecoder();
      // This goes through the property setter, so the inner decoder also starts at 300.
      Resolution = 300;
    }

    public override ImageInfo GetImageInfo(Stream stream) {
      return decoder.GetImageInfo(stream);
    }

    public override bool IsValidFormat(Stream stream) {
      return decoder.IsValidFormat(stream);
    }

    public override AtalaImage Read(System.IO.Stream stream, ProgressEventHandler progress) {
      return OpenFrame(stream, 0);
    }

    public override AtalaImage Read(Stream stream, int index, ProgressEventHandler progress) {
      return OpenFrame(stream, index);
    }

    public ImageCollection LoadAllIntoMemory(Stream s) {
      ImageCollection IMC = new ImageCollection();
      using (Document doc = new Document(s)) {
        int index = 0;
        AtalaImage inMemImage;
        foreach (Page p in doc.Pages) {
          // Each page is opened again from the same stream through the page-based overload.
          inMemImage = OpenFrame(s, p, index);
          IMC.Add(inMemImage);
          index++;
        }
      }
      return IMC;
    }

    /// <summary>
    /// Returns null for a document with no pages. Otherwise frame indexes doc.Pages directly.
    /// </summary>
    AtalaImage OpenFrame(Stream s, int frame) {
      AtalaImage thisI;
      using (Document doc = new Document(s)) {
        if (doc.Pages.Count > 0) {
          thisI = OpenFrame(s, doc.Pages[frame], frame);
        } else {
          thisI = null;
        }
      }
      return thisI;
    }

    AtalaImage OpenFrame(Stream stream, Page page, int frame) {
      if (page.SingleImageOnly) {
        // no point in using the rasterizer for a 1 image file.
        ExtractedImageInfo[] infos = page.ExtractImages();

        // calculate the resolution manually here.
        infos[0].Image.Resolution = new Dpi(infos[0].Image.Width / (page.Width / 72),
          infos[0].Image.Height / (page.Height / 72),
          ResolutionUnit.DotsPerInch);

        // Page sizes are in points, at 72 per inch. A 2550-pixel-wide image on a 612-point page
        // gives 2550 / 8.5 = 300 dpi.
        return infos[0].Image;
      }

      int thisRes = Resolution;
      ExtractedImageInfo[] theseImgs = page.ExtractImages();
      if (theseImgs.Length > 0) {
        // Only the first embedded image's vertical resolution is used. A value of 96 falls back to
        // the configured Resolution.
        thisRes = (int)theseImgs[0].Image.Resolution.Y;
        if (thisRes == 96) {
          thisRes = this.Resolution;
        }
      }
      foreach (ExtractedImageInfo info in theseImgs) {
        // The images were extracted only to read their resolution, so they are disposed before
        // rasterizing.
        info.Image.Dispose();
      }

      // The detected flag is true whenever any image was extracted, even when the 96 fallback
      // applied.
      PreRasterEventArgs eargs = new PreRasterEventArgs(thisRes, page.Height, page.Width, (theseImgs.Length != 0));
      try {
        // Handler exceptions are swallowed. eargs keeps any value a handler set before throwing.
        EventHandler<PreRasterEventArgs> handler = PreRaster;
        if (handler != null) {
          handler(this, eargs);
        }
      } catch {
      }

      // Writes to the shared decoder only; Resolution keeps the configured value for later pages.
      decoder.Resolution = eargs.Resolution;
      return decoder.Read(stream, frame, null);
    }

    public override int GetFrameCount(Stream stream) {
      return decoder.GetFrameCount(stream);
    }

    public override Atalasoft.Imaging.Codec.ImageInfo GetImageInfo(Stream stream, int frameIndex) {
      return decoder.GetImageInfo(stream, frameIndex);
    }

    public event EventHandler<PreRasterEventArgs> PreRaster;
  }

  /// <summary>
  /// The fields are mutable so that PreRaster handlers can overwrite Resolution before
  /// rasterization.
  /// </summary>
  public class PreRasterEventArgs : EventArgs {
    public int Resolution;
    public double PdfHeight;
    public double PdfWidth;
    public bool ResolutionDetected;

    public PreRasterEventArgs(int resolution, double height, double width, bool Intel) {
      Resolution = resolution;
      PdfHeight = height;
      PdfWidth = width;
      ResolutionDetected = Intel;
    }
  }
}
