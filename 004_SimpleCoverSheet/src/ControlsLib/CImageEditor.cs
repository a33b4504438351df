using System.Drawing.Design;

namespace SimpleCoversheet.Controls
{
    /// <summary>Property-grid editor that picks an image file for an Image property.</summary>
    public class CImageEditor : ImageEditor
    {
    }
}
