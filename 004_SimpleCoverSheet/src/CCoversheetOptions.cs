/*
 * Holds the layout settings for a coversheet: measurement units, paper size, snap-to-grid flag,
 * grid size, horizontal and vertical DPI and page orientation. The constructor assigns every
 * instance field, and the class exposes them only through get-only properties. Static grid-size
 * bounds and default constants (A4, millimetres, portrait) are published for use by other code.
 */
using System.Drawing;
using SimpleCoversheet;

namespace SimpleCoverSheet
{
    public class CCoversheetOptions
    {
        /// <summary>
        /// Width and height bounds for the grid size; nothing in this class checks GridSize against
        /// them.
        /// </summary>
        public static Size SZ_GRIDSIZE_MAXIMUM = new Size(30, 30);
        public static Size SZ_GRIDSIZE_MINIMUM = new Size(10, 10);

        public const string STR_DEFAULT_PAPERSIZE_NAME = "A4";
        public const GraphicsUnit GU_DEFAULT_MEASURE_UNITS = GraphicsUnit.Millimeter;
        public const ESCSOrientation DEFAULT_ORIENTATION = ESCSOrientation.escsPortrait;

        #region properties

        private ESCSOrientation m_epoPageOrientation;

        private GraphicsUnit m_guMeasureUnits;
        public GraphicsUnit MeasureUnits
        {
            get { return m_guMeasureUnits; }
        }

        private CPaperSize m_pszPaperSize;
        public CPaperSize PaperSize
        {
            get{return m_pszPaperSize;}
        }

        private bool m_bSanpToGrid;
        public bool SnapToGrid
        {
            get { return m_bSanpToGrid; }
        }

        private float m_fGridSize;
        public float GridSize
        {
            get { return m_fGridSize; }
        }

        private float m_fDPI_X;
        public float DPI_X
        {
            get { return m_fDPI_X; }
        }

        private float m_fDPI_Y;
        public float DPI_Y
        {
            get { return m_fDPI_Y; }
        }

        public ESCSOrientation PageOrientation
        {
            get { return m_epoPageOrientation; }
        }
        #endregion

        /// <summary>
        /// Stores each argument exactly as given, so a null paperSize or a zero DPI is kept
        /// unchanged.
        /// </summary>
        public CCoversheetOptions(GraphicsUnit measureUnits, CPaperSize paperSize, bool snapToGrid, float gridSize, float dpiX, float dpiY, ESCSOrientation pageOrientation)
        {
            m_guMeasureUnits = measureUnits;
            m_pszPaperSize = paperSize;
            m_bSanpToGrid = snapToGrid;
            m_fGridSize = gridSize;
            m_fDPI_X = dpiX;
            m_fDPI_Y = dpiY;
            m_epoPageOrientation = pageOrientation;
        }
    }
}
