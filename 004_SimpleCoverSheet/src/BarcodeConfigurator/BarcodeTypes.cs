/*
 * Each class ties one symbology to a sample value through its two attributes and takes its
 * defaults from CBarcodeTypeBase, whose SetDefaultValuesForBarcode sets bar height 50, bar width 2
 * and the readable text on. Only the QR Code and Data Matrix classes change a default, and they
 * change only the width.
 */
using Neodynamic.WinControls.BarcodeProfessional;

namespace BarcodeConfigurator.BarcodeTypes
{
    // Defaults of each symbology; the sample values are valid codes of that symbology.

    [CBarcodeType(Symbology.Code128), CBarcodeTypeDummyValue("12345")]
    public class CCode128BarcodeType : CBarcodeTypeBase { }

    [CBarcodeType(Symbology.Code39), CBarcodeTypeDummyValue("12345")]
    public class CCode39BarcodeType : CBarcodeTypeBase { }

    [CBarcodeType(Symbology.Code93), CBarcodeTypeDummyValue("12345")]
    public class CCode93BarcodeType : CBarcodeTypeBase { }

    [CBarcodeType(Symbology.Codabar), CBarcodeTypeDummyValue("A12345B")]
    public class CCodabarBarcodeType : CBarcodeTypeBase { }

    [CBarcodeType(Symbology.Ean13), CBarcodeTypeDummyValue("590123412345")]
    public class CEan13BarcodeType : CBarcodeTypeBase { }

    [CBarcodeType(Symbology.Ean8), CBarcodeTypeDummyValue("9638507")]
    public class CEan8BarcodeType : CBarcodeTypeBase { }

    [CBarcodeType(Symbology.UpcA), CBarcodeTypeDummyValue("01234567890")]
    public class CUpcABarcodeType : CBarcodeTypeBase { }

    [CBarcodeType(Symbology.Interleaved2of5), CBarcodeTypeDummyValue("123456")]
    public class CInterleaved2of5BarcodeType : CBarcodeTypeBase { }

    [CBarcodeType(Symbology.QRCode), CBarcodeTypeDummyValue("12345")]
    public class CQRCodeBarcodeType : CBarcodeTypeBase
    {
        /// <summary>
        /// Width 3 instead of the base 2; height and readable text keep the base values, so this
        /// type's defaults come out as 50, 3 and true.
        /// </summary>
        protected override int BarWidth { get { return 3; } }
    }

    [CBarcodeType(Symbology.Pdf417), CBarcodeTypeDummyValue("12345")]
    public class CPdf417BarcodeType : CBarcodeTypeBase { }

    [CBarcodeType(Symbology.DataMatrix), CBarcodeTypeDummyValue("12345")]
    public class CDataMatrixBarcodeType : CBarcodeTypeBase
    {
        /// <summary>
        /// Same width of 3 as the QR Code type; the base height and text setting still apply.
        /// </summary>
        protected override int BarWidth { get { return 3; } }
    }
}
