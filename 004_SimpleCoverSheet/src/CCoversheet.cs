using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Drawing.Design;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Security.Permissions;

using SimpleCoversheet;
using SimpleCoversheet.Controls;
using System.Runtime.Serialization;
using SimpleCoversheet.Controls.Utils;
using SimpleCoverSheet.Utils;
using System.Diagnostics;
using BarcodeConfigurator;
using Simple.FileFunctions;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet
{
    
    [
    System.Drawing.ToolboxBitmap(typeof(CCoversheet), "Resources.CCoversheet.bmp"),
    CCustomClassName("ClassName_CCoversheet"),
    Serializable()
    ]
    public class CCoversheet : System.Windows.Forms.Panel, ISerializable, IDeserializationCallback, IXmlSerializable, INotifyPropertyChanged, ICustomTypeDescriptor, SimpleCoversheet.Controls.IMeasureUnitsDependant
    {
        [DllImport("gdi32.dll")]
        static extern int GetDeviceCaps(IntPtr hdc, int nIndex);
        [DllImport("user32")]
        static extern IntPtr GetDC(IntPtr hwnd);
        [DllImport("user32")]
        static extern IntPtr ReleaseDC(IntPtr hwnd, IntPtr hdc);
        
        public enum EDeviceCap
        {
            DRIVERVERSION = 0,
            TECHNOLOGY = 2,
            HORZSIZE = 4,
            VERTSIZE = 6,
            HORZRES = 8,
            VERTRES = 10,
            BITSPIXEL = 12,
            PLANES = 14,
            NUMBRUSHES = 16,
            NUMPENS = 18,
            NUMMARKERS = 20,
            NUMFONTS = 22,
            NUMCOLORS = 24,
            PDEVICESIZE = 26,
            CURVECAPS = 28,
            LINECAPS = 30,
            POLYGONALCAPS = 32,
            TEXTCAPS = 34,
            CLIPCAPS = 36,
            RASTERCAPS = 38,
            ASPECTX = 40,
            ASPECTY = 42,
            ASPECTXY = 44,
            SHADEBLENDCAPS = 45,
            LOGPIXELSX = 88,
            LOGPIXELSY = 90,
            SIZEPALETTE = 104,
            NUMRESERVED = 106,
            COLORRES = 108,
            PHYSICALWIDTH = 110,
            PHYSICALHEIGHT = 111,
            PHYSICALOFFSETX = 112,
            PHYSICALOFFSETY = 113,
            SCALINGFACTORX = 114,
            SCALINGFACTORY = 115,
            VREFRESH = 116,
            DESKTOPVERTRES = 117,
            DESKTOPHORZRES = 118,
            BLTALIGNMENT = 119
        }

        #region Members

        private GraphicsUnit m_guMeasureUnits = GraphicsUnit.Millimeter;
        private bool m_bShowGrid = true;
        private bool m_bSnapToGrid = true;

        private CPaperSizeCollection m_PaperSizes = new CPaperSizeCollection();
        private List<IComponent> m_lstComponents = new List<IComponent>();
        private bool m_bPrintBackgroundImage = true;

        Brush m_brGridBrush;
        bool m_bInvertColor;

        SizeF m_szfUsedGridSize;
        SizeF m_szfMaxGridSize;
        SizeF m_szfMinGridSize;

        const bool BOOL_DEAFULT_SNAP_TO_GRID = true;
        const bool DEFAULT_SHOW_GRID = true;
        const bool BOOL_DEAFAULT_PRINT_BACKGROUNDIMAGE = true;
        
        ESCSOrientation m_oriPageOrientation;

        SizeF m_szfSize;

        SizeF m_szfGridSize;
        Size m_szGridSize;

        float m_fDpiX;
        float m_fDpiY;

        string m_password = string.Empty;

        CPaperSize m_pszCoversheetPaperSize;

        SerializationInfo m_siSerializationInfo;

        PropertyDescriptorCollection m_propsCollection;

        public event PropertyChangedEventHandler PropertyChanged;
        bool m_bMeasureUnitsDeserialized;
        Image m_backgroundImage;
        bool m_loggedin = false;
        int m_iPrecision;
        bool m_bSuppressErrors;


        /// <summary>
        /// Folder defaults are read from RegSettings once, when the sheet is created.
        /// </summary>
        string m_sOutputFolder = RegSettings.Instance.DefaultOutputFolder;
        string m_sOutputSeparator = " - ";
        string m_sInputFolder = RegSettings.Instance.DefaultInputFolder;
        
        private Configuration.FillOrder m_eFillOrder;
        private bool m_bKeepFilename;
        private bool m_bRemoveOriginal;
        private bool m_bRequireAllFields;

        private IContainer components;

        #endregion

        #region Public properties

        
            /// <summary>
            /// Defines what order to iterate the running index barcodes in the cover sheet.
            /// </summary>
            public SimpleCoverSheet.Configuration.FillOrder FillOrder
            {
                get { return m_eFillOrder; }
                set
                {
                    this.m_eFillOrder = value;
                    // Renumbering runs at once, against the fields and binding sources present
                    // when the value is set. Controls or components added later are not renumbered
                    // until ReorderIterationNumbers runs again.
                    this.ReorderIterationNumbers();
                    this.OnPropertyChanged(new PropertyChangedEventArgs("FillOrder"));
                }
            }
        

        /// <summary>
        /// Gets and sets the output folder
        /// </summary>
        [Browsable(true)]
        [Category("Indexing")]
        public string OutputFolder { get { return m_sOutputFolder; } set { m_sOutputFolder = value; OnPropertyChanged(new PropertyChangedEventArgs("OutputFolder")); } }

        /// <summary>
        /// Gets or sets the separator to use between the message in the barcode and the iteration number.
        /// </summary>
        [Browsable(true)]
        [Category("Indexing")]
        public string OutputSeparator { get { return m_sOutputSeparator; } set { m_sOutputSeparator = value; OnPropertyChanged(new PropertyChangedEventArgs("OutputSeparator")); } }

        /// <summary>
        /// Gets and sets the option to keep the input filename
        /// </summary>
        [Browsable(true)]
        [Category("Indexing")]
        public bool KeepFilename { get { return m_bKeepFilename; } set { m_bKeepFilename = value; OnPropertyChanged(new PropertyChangedEventArgs("KeepFilename")); } }

        /// <summary>
        /// Gets and sets a boolean determining if original document should be removed from input folder after sucessful processing or not
        /// </summary>
        [Browsable(true)]
        [Category("Indexing")]
        public bool RemoveOriginal { get { return m_bRemoveOriginal; } set { m_bRemoveOriginal = value; OnPropertyChanged(new PropertyChangedEventArgs("RemoveOriginal")); } }

        public bool RequireAllFields 
        { 
            get
            {
                return m_bRequireAllFields;
            }
            set
            {
                m_bRequireAllFields = value;
                OnPropertyChanged(new PropertyChangedEventArgs("RequireAllFields"));
            }
        }
        /// <summary>
        /// Gets and sets the input folder
        /// </summary>
        [Browsable(true)]
        [Category("Indexing")]
        public string InputFolder { get { return m_sInputFolder; } set { m_sInputFolder = value; OnPropertyChanged(new PropertyChangedEventArgs("InputFolder")); } }

        /// <summary>
        /// Gets or sets the image that is displayed on the cover sheet background.
        /// </summary>
        [TypeConverter(typeof(SimpleCoversheet.Controls.TypeConverters.ImageTypeConverter))]
        [Editor(typeof(SimpleCoversheet.Controls.CImageEditor), typeof(UITypeEditor))]
        [Category("Appearance")]
        [Browsable(true)]
        public override Image BackgroundImage
        {
            get
            {
                // Outside design mode, with PrintBackgroundImage off, the getter hides the image.
                // base.BackgroundImage and m_backgroundImage still hold it, so turning the option
                // back on shows it again.
                if ((base.DesignMode == false) && (this.PrintBackgroundImage == false))
                    return null;

                return base.BackgroundImage;
            }
            set
            {
                if (base.BackgroundImage != value)
                {
                    base.BackgroundImage = value;
                    // Kept separately so WriteXml can save the image even while the getter returns
                    // null at run time.
                    m_backgroundImage = value;
                    this.OnPropertyChanged(new PropertyChangedEventArgs("BackgroundImage"));
                }
            }
        }

        [TypeConverter(typeof(Converters.EnumTypeConverterEx))]
        [Category("Appearance")]
        [Browsable(true)]
        public override ImageLayout BackgroundImageLayout
        {
            get
            {
                return base.BackgroundImageLayout;
            }
            set
            {
                if (this.BackgroundImageLayout != value)
                {
                    base.BackgroundImageLayout = value;
                    this.OnPropertyChanged(new PropertyChangedEventArgs("BackgroundImageLayout"));
                }
            }
        }

        /// <summary>
        /// Gets or sets the value determining if background image should be visible when printing cover sheet
        /// or 'no background' (the way cover sheet is designed within designer) should be printed instead. 
        /// </summary>
        [Browsable(true)]
        [DefaultValue(BOOL_DEAFAULT_PRINT_BACKGROUNDIMAGE)]
        [TypeConverter(typeof(SimpleCoversheet.Controls.TypeConverters.BooleanTypeConverter))]
        [Category("Appearance")]
        public bool PrintBackgroundImage
        {
            get
            {
                return m_bPrintBackgroundImage;
            }
            set
            {
                if (m_bPrintBackgroundImage != value)
                {
                    m_bPrintBackgroundImage = value;
                    this.OnPropertyChanged(new PropertyChangedEventArgs("PrintBackgroundImage"));
                }
            }
        }

        /// <summary>
        /// Get the current measuring precision.
        /// </summary>
        [XmlIgnore()]
        [Browsable(false)]
        public int Precision
        {
            get
            {
                return this.m_iPrecision;
            }
        }

        /// <summary>
        /// Gets the DPI according to the X axis.
        /// </summary>
        [XmlIgnore()]
        [Browsable(false)]
        public float DpiX
        {
            get
            {
                return this.m_fDpiX;
            }
        }

        /// <summary>
        /// Gets the DPI according to the Y axis.
        /// </summary>
        [XmlIgnore()]
        [Browsable(false)]
        public float DpiY
        {
            get
            {
                return this.m_fDpiY;
            }
        }


        /// <summary>
        /// Gets or sets the page orientation.
        /// </summary>
        [Browsable(true)]
        [DefaultValue(ESCSOrientation.escsPortrait)]
        [Category("Layout")]
        public ESCSOrientation PageOrientation
        {
            get
            {
                return this.m_oriPageOrientation;
            }
            private set
            {
                // Is the old orientation different than the orientation we're setting?
                if (m_oriPageOrientation != value)
                {
                    // Setting the same orientation again does nothing. A real change exchanges the
                    // pixel width and height below.
                    this.m_oriPageOrientation = value;

                    // Swap width and height.
                    base.Size = new Size((int)this.Height, (int)this.Width);

                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// Gets or sets the site of the cover sheet.
        /// </summary>
        [XmlIgnore()]
        public override ISite Site
        {
            get
            {
                return base.Site;
            }
            set
            {
                base.Site = value;
            }
        }

        /// <summary>
        /// Gets or sets the size of the cover sheet.
        /// </summary>
        [Browsable(false)]
        [Category("Layout")]
        public SizeF Size
        {
            get
            {
                return m_szfSize;
            }
            // After the swap below, portrait always has width <= height and landscape width >=
            // height. For example, 297 x 210 in portrait is stored as 210 x 297. A square size is
            // stored as given.
            set
            {
                // Portrait
                if (this.PageOrientation == ESCSOrientation.escsPortrait)
                {
                    // Swap if width is greater than height
                    if (value.Width > value.Height)
                        m_szfSize = new SizeF(value.Height, value.Width);
                    else
                        m_szfSize = new SizeF(value.Width, value.Height);
                }
                // Landscape
                else
                {
                    // Swap if height is greater than width
                    if (value.Height > value.Width)
                        m_szfSize = new SizeF(value.Height, value.Width);
                    else
                        m_szfSize = new SizeF(value.Width, value.Height);
                }

                // The on-screen size is derived from the stored size in measure units, and the int
                // cast truncates it, e.g. 793.7 becomes 793 pixels.
                base.Size = new Size(
                            (int)ConvertY(this.m_guMeasureUnits, GraphicsUnit.Pixel, m_szfSize.Width),
                            (int)ConvertX(this.m_guMeasureUnits, GraphicsUnit.Pixel, m_szfSize.Height)
                            );
            }
        }

        /// <summary>
        /// Gets or sets the condition of the cover sheet being snapped to grid or not.\
        /// </summary>
        [Browsable(true)]
        [DefaultValue(BOOL_DEAFULT_SNAP_TO_GRID)]
        [TypeConverter(typeof(SimpleCoversheet.Controls.TypeConverters.BooleanTypeConverter))]
        [Category("Layout")]
        public bool SnapToGrid
        {
            get
            {
                return this.m_bSnapToGrid;
            }
            set
            {
                if (this.m_bSnapToGrid != value)
                {
                    this.m_bSnapToGrid = value;
                    this.OnPropertyChanged(new PropertyChangedEventArgs("SnapToGrid"));
                }
            }
        }

        /// <summary>
        /// Gets the size of the grid.s
        /// </summary>
        [Browsable(false)]
        [Category("Layout")]
        public Size GridSize
        {
            get
            {
                return this.m_szGridSize;
            }

        }

        /// <summary>
        /// Gets or sets the condition of the grid being visible or not.
        /// </summary>
        [Browsable(true)]
        [DefaultValue(DEFAULT_SHOW_GRID)]
        [TypeConverter(typeof(SimpleCoversheet.Controls.TypeConverters.BooleanTypeConverter))]
        [Category("Layout")]
        public bool ShowGrid
        {
            get
            {
                return this.m_bShowGrid;
            }
            set
            {
                if (this.m_bShowGrid != value)
                {
                    this.m_bShowGrid = value;
                    this.Invalidate();
                    this.OnPropertyChanged(new PropertyChangedEventArgs("ShowGrid"));
                }
            }
        }

        /// <summary>
        /// Gets or sets the password needed to open the cover sheet.
        /// </summary>
        [PasswordPropertyText(true),
            ReadOnly(true)]
        public string Password
        {
            get
            {
                return m_password;
            }
            set
            {
                if (m_password != value)
                {
                    m_password = value;
                    this.OnPropertyChanged(new PropertyChangedEventArgs("Password"));
                }
                else
                {
                    m_password = value;
                }
            }
        }

        /// <summary>
        /// Gets or sets the condition of logged in or not.
        /// </summary>
        [XmlIgnore()]
        [Browsable(false)]
        public bool LoggedIn
        {
            get
            {
                return m_loggedin;
            }
            set
            {
                m_loggedin = value;
            }
        }

        /// <summary>
        /// Gets a collection of all available paper sizes.
        /// </summary>
        [Browsable(false)]
        [Category("Layout")]
        public CPaperSizeCollection PaperSizes
        {
            get
            {
                return m_PaperSizes; 
            }
        }

        /// <summary>
        /// Gets or sets the paper size.
        /// </summary>
        [Browsable(true)]
        [Category("Layout")]
        public CPaperSize PaperSize
        {
            get
            {
                if (this.m_pszCoversheetPaperSize == null)
                    this.m_pszCoversheetPaperSize = this.m_PaperSizes["A4"];

                return this.m_pszCoversheetPaperSize;
            }
            private set
            {
                // Null is ignored and the page size is left unchanged.
                if (value == null)
                    return;

                this.m_pszCoversheetPaperSize = value;
                this.SetCoversheetPageSize(this.m_guMeasureUnits, this.m_pszCoversheetPaperSize, this.m_oriPageOrientation);
            }
        }

        /// <summary>
        /// Gets or sets the grid size as a SizeF structure.
        /// </summary>
        [Browsable(true)]
        [TypeConverter(typeof(SimpleCoversheet.Controls.TypeConverters.SizeFTypeConverter))]
        [Category("Layout")]
        public SizeF GridSizeF
        {
            get
            {
                return this.m_szfGridSize;
            }
            set
            {
                if (this.m_szfGridSize != value)
                {
                    this.SetGridSize(value);
                }
            }
        }

        /// <summary>
        /// Gets or sets the size of the cover sheet.
        /// </summary>
        [Browsable(false)]
        public Size OnScreenPageSize
        {
            get
            {
                return base.Size;
            }
            set
            {
                base.Size = value;
            }
        }

        #region Visual Studio overloaded properties

        /// <summary>
        /// Gets the parent control of the cover sheet.
        /// </summary>
        [XmlIgnore()]
        public new Control Parent
        {
            get
            {
                return base.Parent;
            }
        }

        /// <summary>
        /// Gets the top level control of the cover sheet.
        /// </summary>
        [XmlIgnore()]
        public new Control TopLevelControl
        {
            get
            {
                return base.TopLevelControl;
            }
        }

        /// <summary>
        /// Gets or sets the background color of the cover sheet.
        /// </summary>
        [TypeConverter(typeof(SimpleCoversheet.Controls.TypeConverters.ColorTypeConverter))]
        [Editor(typeof(SimpleCoversheet.Controls.TypeConverters.ColorUITypeEditor), typeof(UITypeEditor))]
        public new Color BackColor
        {
            get
            {
                return base.BackColor;
            }
            set
            {
                if (this.BackColor != value)
                {
                    base.BackColor = value;
                    this.OnPropertyChanged(new PropertyChangedEventArgs("BackColor"));
                }
            }
        }

        /// <summary>
        /// Gets or sets the font within a user-configurable text control.
        /// </summary>
        [TypeConverter(typeof(SimpleCoversheet.Controls.TypeConverters.FontTypeConverter))]
        public new Font Font
        {
            get
            {
                return base.Font;
            }
            set
            {
                if (base.Font != value)
                {
                    base.Font = value;
                    this.OnPropertyChanged(new PropertyChangedEventArgs("Font"));
                }
            }
        }

        /// <summary>
        /// Determines the fore color of the cover sheet.
        /// </summary>
        [TypeConverter(typeof(SimpleCoversheet.Controls.TypeConverters.ColorTypeConverter))]
        [Editor(typeof(SimpleCoversheet.Controls.TypeConverters.ColorUITypeEditor), typeof(UITypeEditor))]
        public new Color ForeColor
        {
            get
            {
                return base.ForeColor;
            }
            set
            {
                if (this.ForeColor != value)
                {
                    base.ForeColor = value;
                    this.OnPropertyChanged(new PropertyChangedEventArgs("ForeColor"));
                }
            }
        }
        #endregion

        /// <summary>
        /// Gets the components of the cover sheet.
        /// </summary>
        [Browsable(false)]
        internal List<IComponent> Components
        {
            get
            {
                return this.m_lstComponents;
            }
        }

        [Browsable(false)]
        [XmlIgnore()]
        public bool SuppressErrors
        {
            get
            {
                return this.m_bSuppressErrors;
            }
            set
            {
                this.m_bSuppressErrors = value;
            }
        }
        #region Visual Studio overloaded properties

        /// <summary>
        /// Gets or sets the Accessible Name property of the cover sheet.
        /// </summary>
        [XmlIgnore()]
        [Category("Accessibility")]
        [Browsable(false)]
        public new string AccessibleName
        {
            get
            {
                return base.AccessibleName;
            }
            set
            {
                if (this.AccessibleName != value)
                {
                    base.AccessibleName = value;
                    this.OnPropertyChanged(new PropertyChangedEventArgs("AccessibleName"));
                }
            }
        }

        /// <summary>
        /// Gets or sets the Accessible Name property of the cover sheet.
        /// </summary>
        [XmlIgnore()]
        [Category("Accessibility")]
        [Browsable(false)]
        public new string AccessibleDescription
        {
            get
            {
                return base.AccessibleDescription;
            }
            set
            {
                if (this.AccessibleDescription != value)
                {
                    base.AccessibleDescription = value;
                    this.OnPropertyChanged(new PropertyChangedEventArgs("AccessibleDescription"));
                }
            }
        }

        /// <summary>
        /// Gets or sets the Accessible Role of the cover sheet.
        /// </summary>
        [XmlIgnore()]
        [Category("Accessibility")]
        [Browsable(false)]
        public new AccessibleRole AccessibleRole
        {
            get
            {
                return base.AccessibleRole;
            }
            set
            {
                base.AccessibleRole = value;
            }
        }

        /// <summary>
        /// Gets or sets the cursor that is displayed when the mouse pointer is over the cover sheet.
        /// </summary>
        [XmlIgnore()]
        [Category("Appearance")]
        [Browsable(false)]
        public new Cursor Cursor
        {
            get
            {
                return base.Cursor;
            }
            set
            {
                base.Cursor = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether to display the alternate hour glass and arrow mouse pointer
        /// when the mouse pointer is over the cover sheet.
        /// </summary>
        [XmlIgnore()]
        [Category("Appearance")]
        [Browsable(false)]
        public new bool UseWaitCursor
        {
            get
            {
                return base.UseWaitCursor;
            }
            set
            {
                base.UseWaitCursor = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the cover sheet can accept data that the user drags and drops onto it.
        /// </summary>
        [XmlIgnore()]
        [Category("Behavior")]
        [Browsable(false)]
        public new bool AllowDrop
        {
            get
            {
                return base.AllowDrop;
            }
            set
            {
                base.AllowDrop = value;
            }
        }

        /// <summary>
        /// Gets or sets the context menu strip.
        /// </summary>
        [XmlIgnore()]
        [Category("Behavior")]
        [Browsable(false)]
        public new ContextMenuStrip ContextMenuStrip
        {
            get
            {
                return base.ContextMenuStrip;
            }
            set
            {
                base.ContextMenuStrip = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the cover sheet can respond to user interaction.
        /// </summary>
        [XmlIgnore()]
        [Category("Behavior")]
        [Browsable(false)]
        public new bool Enabled
        {
            get
            {
                return base.Enabled;
            }
            set
            {
                base.Enabled = value;
            }
        }

        /// <summary>
        /// Gets or sets the Input Method Editor (IME) mode of the cover sheet.
        /// </summary>
        [XmlIgnore()]
        [Category("Behavior")]
        [Browsable(false)]
        public new ImeMode ImeMode
        {
            get
            {
                return base.ImeMode;
            }
            set
            {
                base.ImeMode = value;
            }
        }

        /// <summary>
        /// Gets or sets the tab order of the cover sheet within its container.
        /// </summary>
        [XmlIgnore()]
        [Category("Behavior")]
        [Browsable(false)]
        public new int TabIndex
        {
            get
            {
                return base.TabIndex;
            }
            set
            {
                base.TabIndex = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the user can give the focus to this cover sheet using the TAB key.
        /// </summary>
        [XmlIgnore()]
        [Category("Behavior")]
        [Browsable(false)]
        public new bool TabStop
        {
            get
            {
                return base.TabStop;
            }
            set
            {
                base.TabStop = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the cover sheet and all its child controls are displayed.
        /// </summary>
        [XmlIgnore()]
        [Category("Behavior")]
        [Browsable(false)]
        public new bool Visible
        {
            get
            {
                return base.Visible;
            }
            set
            {
                base.Visible = value;
            }
        }

        /// <summary>
        /// Gets the data bindings for the cover sheet.
        /// </summary>
        [XmlIgnore()]
        [Category("Data")]
        [Browsable(false)]
        public new ControlBindingsCollection DataBindings
        {
            get
            {
                return base.DataBindings;
            }
        }

        /// <summary>
        /// Gets or sets the object that contains data about the control.
        /// </summary>
        [XmlIgnore()]
        [Category("Data")]
        [Browsable(false)]
        public new object Tag
        {
            get
            {
                return base.Tag;
            }
            set
            {
                base.Tag = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the cover sheet causes validation to be performed on any controls that requires
        /// validation when it receives focus.
        /// </summary>
        [XmlIgnore()]
        [Category("Behavior")]
        [Browsable(false)]
        public new bool CausesValidation
        {
            get
            {
                return base.CausesValidation;
            }
            set
            {
                base.CausesValidation = value;
            }
        }

        /// <summary>
        /// Gets or sets the coordinates of the upper-left corner of the cover sheet relative to the upper-left corner of its container.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(true)]
        public new Point Location
        {
            get
            {
                return base.Location;
            }
            set
            {
                base.Location = value;
            }
        }

        /// <summary>
        /// Gets or sets the maximum size the cover sheet can be resized to.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(false)]
        public new Size MaximumSize
        {
            get
            {
                return base.MaximumSize;
            }
            set
            {
                base.MaximumSize = value;
            }
        }

        /// <summary>
        /// Gets or sets the minimum size the cover sheet can be resized to.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(false)]
        public new Size MinimumSize
        {
            get
            {
                return base.MinimumSize;
            }
            set
            {
                base.MinimumSize = value;
            }
        }

        /// <summary>
        /// Gets or sets which edges of the cover sheet' parent container it is anchored to.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(false)]
        public new AnchorStyles Anchor
        {
            get
            {
                return base.Anchor;
            }
            set
            {
                base.Anchor = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the cover sheet enables auto-scrolling.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(false)]
        public new bool AutoScroll
        {
            get
            {
                return base.AutoScroll;
            }
            set
            {
                base.AutoScroll = value;
            }
        }

        /// <summary>
        /// Gets or sets the size of the auto-scroll margin.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(false)]
        public new Size AutoScrollMargin
        {
            get
            {
                return base.AutoScrollMargin;
            }
            set
            {
                base.AutoScrollMargin = value;
            }
        }

        /// <summary>
        /// Gets or sets the size of the auto-scroll minimum size.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(false)]
        public new Size AutoScrollMinSize
        {
            get
            {
                return base.AutoScrollMinSize;
            }
            set
            {
                base.AutoScrollMinSize = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the cover sheet is automatically resized to fit its contents.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(false)]
        public new bool AutoSize
        {
            get
            {
                return base.AutoSize;
            }
            set
            {
                base.AutoSize = value;
            }
        }

        /// <summary>
        /// Gets or sets the auto-size mode.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(false)]
        public new AutoSizeMode AutoSizeMode
        {
            get
            {
                return base.AutoSizeMode;
            }
            set
            {
                base.AutoSizeMode = value;
            }
        }

        /// <summary>
        /// Gets or sets which border of the cover sheet is bound to its container.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(false)]
        public new DockStyle Dock
        {
            get
            {
                return base.Dock;
            }
            set
            {
                base.Dock = value;
            }
        }

        /// <summary>
        /// Gets or sets the space between cover sheets.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(false)]
        public new Padding Margin
        {
            get
            {
                return base.Margin;
            }
            set
            {
                base.Margin = value;
            }
        }

        /// <summary>
        /// Gets or sets the padding of the cover sheet.
        /// </summary>
        [XmlIgnore()]
        [Category("Layout")]
        [Browsable(false)]
        public new Padding Padding
        {
            get
            {
                return base.Padding;
            }
            set
            {
                base.Padding = value;
            }
        }

        /// <summary>
        /// Gets the type of border to display a around the cover sheet.
        /// </summary>
        [XmlIgnore()]
        [Browsable(false)]
        public new BorderStyle BorderStyle
        {
            get
            {
                return base.BorderStyle;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the cover sheet's elements are aligned to support locales using right-to-left
        /// fonts.
        /// </summary>
        [XmlIgnore()]
        [Browsable(false)]
        public override RightToLeft RightToLeft
        {
            get
            {
                return base.RightToLeft;
            }
            set
            {
                base.RightToLeft = value;
            }
        }
        #endregion

        /// <summary>
        /// Gets the collection of component properties.
        /// </summary>
        [XmlIgnore()]
        [Browsable(false)]
        public PropertyDescriptorCollection PropertiesCollection
        {
            get
            {
                return this.m_propsCollection;
            }
        }

        #endregion

        #region Constructors

        public CCoversheet()
        {
            // Order matters. The DPI must be read before SetGridSize, because every
            // ConvertX/ConvertY call uses it. The descriptor snapshot comes last so it sees the
            // finished object.
            InitializeComponent();

            this.SetStyle(ControlStyles.UserPaint, true);
            this.SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            this.SetStyle(ControlStyles.DoubleBuffer, true);
            this.SetCoversheetName();

            // Determine DPI.
            this.GetFormDPI();

            // Set grid size.
            this.SetGridSize(this.m_szfGridSize);


            // Create custom property descriptors with overloaded properties in this class.
            this.CreatePropertyDescriptorCollection();
        }

        public CCoversheet(CCoversheetOptions options)
            : this()
        {
            // MeasureUnits is set first, because precision, grid limits and every conversion below
            // depend on it.
            MeasureUnits = options.MeasureUnits;
            // The orientation field is set directly, before the page size call, because the Size
            // setter reads it to choose the width/height order. Going through PageOrientation
            // would also swap the on-screen size.
            m_oriPageOrientation = options.PageOrientation;
            m_pszCoversheetPaperSize = options.PaperSize;
            m_bSnapToGrid = options.SnapToGrid;
            // options.PaperSize must not be null, since its Width and Height are read.
            SetCoversheetPageSize(this.m_guMeasureUnits, options.PaperSize, options.PageOrientation);
            // The grid is square: the single options value is used for both sides. Going through
            // GridSizeF skips the call when the value equals the current grid size.
            GridSizeF = new SizeF(options.GridSize, options.GridSize);
            AccessibleRole = AccessibleRole.Pane;

        }

        private CCoversheet(SerializationInfo si, StreamingContext context)
            : this()
        {
            // Only stores the info. Properties and children are restored in OnDeserialization,
            // once the whole object graph is built.
            this.m_siSerializationInfo = si;
        }

        /// <summary>
        /// Gets or sets the measure units.
        /// </summary>
        [Category("Layout")]
        [TypeConverter(typeof(SimpleCoversheet.Controls.TypeConverters.EnumTypeConverter))]
        [DefaultValue(GraphicsUnit.Millimeter)]
        public GraphicsUnit MeasureUnits
        {
            get
            {
                return this.m_guMeasureUnits;
            }
            private set
            {
                // Order matters. Precision comes first because SetGridLimits rounds with it, and
                // the limits come before SetGridSize because it validates against them.
                this.m_guMeasureUnits = value;

                // With no parent (while constructing or loading), this flag lets SetGridSize
                // convert the grid to pixels even though its parent check fails. Once set it stays
                // set until the next ReadXml.
                if (base.Parent == null)
                {
                    // Override all other settings, we needs us some pixels...
                    this.m_bMeasureUnitsDeserialized = true;
                }

                // Set the precision according the current measure units.
                this.SetPrecision();

                // Set the grid limits according the current measure units.
                this.SetGridLimits();

                // Set the grid size according the current measure units.
                this.SetGridSize(this.m_szfGridSize);
            }
        }

        #endregion

#region Public methods

        /// <summary>
        /// Removes a component from the cover sheet.
        /// </summary>
        /// <param name="component">The component to remove.</param>
        public void RemoveComponent(IComponent component)
        {
            // Removes only the first occurrence, and does nothing if the component is absent.
            this.m_lstComponents.Remove(component);
        }

        public CCoversheetFieldControl GetFieldControl(string FieldName)
        {
            CCoversheetFieldControl c;
            foreach (var o in this.Controls)
            {
                // Exact type match: subclasses of CCoversheetFieldControl are never returned. The
                // first control with that Name wins; the result is null if none matches.
                if (o.GetType() == typeof(CCoversheetFieldControl))
                {
                    c = o as CCoversheetFieldControl;
                    if (c.Name == FieldName) return c;
                }
            }
            return null;
        }
        /// <summary>
        /// Sorts the controls in the cover sheet based on their current Y coordinates on screen.
        /// </summary>
        private int CompareTop(Control c1, Control c2)
        {
            return c1.Top.CompareTo(c2.Top);
        }
        public void SortControls()
        {
            List<Control> lst = new List<Control>();

            foreach (Control ctm in this.Controls)
            {
                lst.Add(ctm);
            }

            lst.Sort(CompareTop);

            // Clearing and re-adding makes the Controls order follow Top, which also sets the
            // z-order. List.Sort is not stable, so controls with equal Top may swap places.
            this.Controls.Clear();


            foreach (Control ctm in lst)
            {
                this.Controls.Add(ctm);
            }
        }

        /// <summary>
        /// The sheet as printed and saved to PDF: Mono's Control.DrawToBitmap leaves out the child
        /// controls and its new bitmaps have no resolution, so the sheet and its fields are drawn
        /// back to front into a bitmap that takes the sheet's dpi.
        /// </summary>
        public new void DrawToBitmap(Bitmap bitmap, Rectangle targetBounds)
        {
            bitmap.SetResolution(this.DpiX, this.DpiY);
            using (Graphics g = Graphics.FromImage(bitmap))
                Designer.CControlRenderer.Render(this, g, targetBounds.Location);
        }

        public void ReorderIterationNumbers()
        {
            switch (this.FillOrder)
            {
                case SimpleCoverSheet.Configuration.FillOrder.PerPage:

                    foreach (IComponent comp in m_lstComponents)
                    {
                        // Only CBindingSource components are numbered. A field control bound to
                        // anything else, or to nothing, keeps its current IterationOrderValue.
                        if (comp is SimpleCoversheet.Controls.CBindingSource)
                        {
                            SimpleCoversheet.Controls.CBindingSource source = (SimpleCoversheet.Controls.CBindingSource)comp;

                            SortedDictionary<long, CCoversheetFieldControl> dictOrdered = new SortedDictionary<long, CCoversheetFieldControl>();

                            List<CCoversheetFieldControl> lstFieldControlsForSource = new List<CCoversheetFieldControl>();

                            // Starts at 0. If every field sits at Left 0, the multiplier is 1 and
                            // the key is just Top.
                            long lMaxLeft=0;

                            foreach (Control ctl in this.Controls)
                            {
                                if (ctl is CCoversheetFieldControl)
                                {
                                    CCoversheetFieldControl control = (CCoversheetFieldControl)ctl;
                                    //If control's DataSource is set to this binding source enlist that field 
                                    if (Object.ReferenceEquals( control.DataSource, source))
                                    {
                                        // Matching is by reference, so only fields bound to this
                                        // exact source instance are counted.
                                        lstFieldControlsForSource.Add(control);
                                        if (control.Left > lMaxLeft) lMaxLeft = ctl.Left; //Track the maximum distance from the left side of the page 

                                    }
                                }
                            }


                            //Enlist the fields in a sorted tree based on their positions on the page 
                            //The inline positions are converted to a single number to sort on.
                            //For the Left and Top coordinates the left is multiplied by a maxleft  
                            //The idea is to be able to number fields in relation to the Maximum left.
                            //However in some strange cases a larger number of fields to the left does 
                            //have an effect on the left coordinate therby skewing the sequence (offset,sequence)*step
                            foreach (CCoversheetFieldControl control in lstFieldControlsForSource)
                            {
                                // Flattens (Top, Left) into one sort key, row by row. No field's
                                // Left is larger than lMaxLeft, so Left always stays below the
                                // multiplier lMaxLeft + 1, and a higher Top always sorts later.
                                // Example with lMaxLeft 300: Top 10, Left 300 gives 10 * 301 + 300
                                // = 3310, and Top 11, Left 0 gives 3311, so all of row 10 comes
                                // before row 11. The position is scaled by the field count and the
                                // field's list index added, so two fields at the same Top and Left
                                // keep distinct keys in list order.
                                dictOrdered.Add((control.Top * (lMaxLeft + 1) + control.Left) * lstFieldControlsForSource.Count + lstFieldControlsForSource.IndexOf(control), control);
                            }

                            CCoversheetFieldControl currentControl = null;
                            //Iterate the fields and reset the IterationOrder property
                            //There will apparently only be a reset of iterationorders where this happens
                            int i = 0;
                            foreach (KeyValuePair<long, CCoversheetFieldControl> kvp in dictOrdered)
                            {
                                currentControl = kvp.Value;

                                // Numbers start at 1 and restart for each binding source, so every
                                // source gets its own 1..n sequence.
                                currentControl.IterationOrderValue = ++i;
                                currentControl.IterateOnDataAccess = false;
                            }

                            // In per-page order only the last field in reading order keeps
                            // IterateOnDataAccess set; the loop above cleared it on every earlier
                            // field. If the source has no fields, currentControl stays null and
                            // nothing is flagged.
                            if (currentControl != null)
                            {
                                currentControl.IterateOnDataAccess = true;
                            }

                        }

                    }
                    break;


                case SimpleCoverSheet.Configuration.FillOrder.PerElement:

                    foreach (IComponent comp in m_lstComponents)
                    {
                        if (comp is SimpleCoversheet.Controls.CBindingSource)
                        {
                            SimpleCoversheet.Controls.CBindingSource source = (SimpleCoversheet.Controls.CBindingSource)comp;

                            SortedDictionary<long, CCoversheetFieldControl> dictOrdered = new SortedDictionary<long, CCoversheetFieldControl>();

                            List<CCoversheetFieldControl> lstFieldControlsForSource = new List<CCoversheetFieldControl>();

                            long lMaxLeft = 0;

                            foreach (Control ctl in this.Controls)
                            {
                                if (ctl is CCoversheetFieldControl)
                                {
                                    CCoversheetFieldControl control = (CCoversheetFieldControl)ctl;
                                    //If control's DataSource is set to this binding source enlist that field 
                                    if (Object.ReferenceEquals(control.DataSource, source))
                                    {
                                        lstFieldControlsForSource.Add(control);
                                        if (control.Left > lMaxLeft) lMaxLeft = ctl.Left; //Track the maximum distance from the left side of the page 

                                    }
                                }
                            }


                            //Enlist the fields in a sorted tree based on their positions on the page 
                            //The inline positions are converted to a single number to sort on.
                            //For the Left and Top coordinates the left is multiplied by a maxleft  
                            //The idea is to be able to number fields in relation to the Maximum left.
                            //However in some strange cases a larger number of fields to the left does 
                            //have an effect on the left coordinate therby skewing the sequence (offset,sequence)*step
                            foreach (CCoversheetFieldControl control in lstFieldControlsForSource)
                            {
                                // Same key as in the per-page branch: Top * (lMaxLeft + 1) + Left
                                // orders by Top, then Left, with the list index separating fields
                                // at the same position.
                                dictOrdered.Add((control.Top * (lMaxLeft + 1) + control.Left) * lstFieldControlsForSource.Count + lstFieldControlsForSource.IndexOf(control), control);
                            }


                            //Iterate the fields and reset the IterationOrder property
                            //There will apparently only be a reset of iterationorders where this happens
                            int i = 0;
                            foreach (KeyValuePair<long,CCoversheetFieldControl> kvp in dictOrdered)
                            {
                                CCoversheetFieldControl currentControl = kvp.Value;
                                currentControl.IterationOrderValue = ++i;
                                // In per-element order every field of the source gets
                                // IterateOnDataAccess set. In per-page order only the last one
                                // does.
                                currentControl.IterateOnDataAccess = true;
                            }
                            

                        }
                    }
                    break;
            }
        }

#endregion

#region Protected methods

        /// <summary>
        /// Occurs whenever the cover sheet is resized.
        /// </summary>
        /// <param name="eventargs"></param>
        protected override void OnResize(EventArgs eventargs)
        {
            base.OnResize(eventargs);
        }

        [DebuggerStepThrough()]
        protected override void OnPaint(PaintEventArgs e)
        {
            // The grid is drawn only in design mode, and only when both pixel sides are non-zero.
            if (this.DesignMode && this.m_bShowGrid)
            {
                if (this.GridSize.Width != 0 && this.GridSize.Height != 0)
                {
                    DrawGrid(e.Graphics, new Rectangle(new Point(0, 0), base.Size), this.BackColor);
                }
            }

            base.OnPaint(e);
        }

        /// <summary>
        /// Occurs whenever the cover sheet location is changed.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnLocationChanged(EventArgs e)
        {
            base.OnLocationChanged(e);
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            if (this.PropertyChanged != null)
                this.PropertyChanged(this, e);
        }
#endregion
        #region Private methods
        protected virtual void CreatePropertyDescriptorCollection()
        {
            // Built once, in the constructor. GetProperties returns this same collection whatever
            // attribute filter is passed, so no filtering ever happens.
            this.m_propsCollection = new PropertyDescriptorCollection(null);

            PropertyDescriptorCollection col = TypeDescriptor.GetProperties(this, true);

            foreach(PropertyDescriptor pd in col)
            {
                PropertyDescriptor temp = pd;

                // Only browsable properties are wrapped to show display names; the rest are added
                // unchanged.
                if(pd.IsBrowsable)
                    temp = new Converters.DisplayNamePropertyDescriptorEx(pd);

                this.m_propsCollection.Add(temp);
            }
        }

        /// <summary>
        /// Sets the name of the cover sheet depending on the ClassName attribute 
        /// applied to this class.
        /// </summary>
        private void SetCoversheetName()
        {
            CCustomClassNameAttribute[] attCollection = null;

            try
            {
                // Attributes are looked up without inheritance, so a subclass without its own
                // attribute falls back to "CCoversheet". Any exception here, or more than one
                // attribute, also falls back.
                attCollection = (CCustomClassNameAttribute[])(this.GetType()).GetCustomAttributes(typeof(CCustomClassNameAttribute), false);
            }
            catch
            {
            }

            if (attCollection != null && attCollection.Length == 1 )
            {
                this.Name = attCollection[0].ClassName;
            }
            else
            {
                this.Name = "CCoversheet";
            }
        }

        /// <summary>
        /// Sets precision according to the measure units.
        /// </summary>
        private void SetPrecision()
        {
            switch (this.m_guMeasureUnits)
            {
                case GraphicsUnit.Inch:
                    // Decimal places used when rounding grid limits: 2 for inches, 0 for pixels, 1
                    // for millimetres and every other unit.
                    this.m_iPrecision = 2;
                    break;
                case GraphicsUnit.Pixel:
                    this.m_iPrecision = 0;
                    break;
                case GraphicsUnit.Millimeter:
                default:
                    this.m_iPrecision = 1;
                    break;
            }
        }

        /// <summary>
        /// Converts the maximum and minimum grid size to the current measured units.
        /// </summary>
        private void SetGridLimits()
        {
            // The limits are fixed in pixels by CCoversheetOptions and converted to the current
            // units, rounded to m_iPrecision decimals. SetGridSize compares against these rounded
            // values.
            this.m_szfMaxGridSize = new SizeF(
                (float)Math.Round(ConvertX(GraphicsUnit.Pixel, this.m_guMeasureUnits, CCoversheetOptions.SZ_GRIDSIZE_MAXIMUM.Width), this.m_iPrecision),
                (float)Math.Round(ConvertY(GraphicsUnit.Pixel, this.m_guMeasureUnits, CCoversheetOptions.SZ_GRIDSIZE_MAXIMUM.Height), this.m_iPrecision));

            this.m_szfMinGridSize = new SizeF(
                (float)Math.Round(ConvertX(GraphicsUnit.Pixel, this.m_guMeasureUnits, CCoversheetOptions.SZ_GRIDSIZE_MINIMUM.Width), this.m_iPrecision),
                (float)Math.Round(ConvertY(GraphicsUnit.Pixel, this.m_guMeasureUnits, CCoversheetOptions.SZ_GRIDSIZE_MINIMUM.Height), this.m_iPrecision));
        }

        /// <summary>
        /// Sets the specified grid size and converts its size.
        /// </summary>
        /// <param name="gridSize">Grid size to be set.</param>
        private void SetGridSize(SizeF gridSize)
        {
            // Range checks and message boxes apply only once the sheet has a parent. Before that
            // any value is stored as given, including an out-of-range one.
            if (base.Parent != null)
            {
                // If grid size is empty or equals 0,
                // disable grid and snapping.
                if ((gridSize.Width == 0 || gridSize.Height == 0.0) && (gridSize.Height == 0 && gridSize.Width == 0))
                {
                    this.m_bSnapToGrid = false;
                    this.m_bShowGrid = false;
                    this.m_szGridSize = System.Drawing.Size.Empty;

                    if (this.m_bShowGrid)
                    {
                        this.Invalidate();
                    }
                }

                // Check if width is within allowed limits.
                if (gridSize.Width != 0)
                {
                    if (gridSize.Width < this.m_szfMinGridSize.Width || gridSize.Width > this.m_szfMaxGridSize.Width)
                    {
                        MessageBox.Show(
                            string.Format(Localizer.GridShouldBe,
                            Localizer.GridWidth,
                            this.m_szfMinGridSize.Width,
                            this.m_szfMaxGridSize.Width),
                            Localizer.ApplicationCaption,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation
                            );

                        // An out-of-range side shows the message and returns. The old grid size is
                        // kept and no GridSize change is raised.
                        return;
                    }
                }

                // Check if height is within allowed limits.
                if (gridSize.Height != 0)
                {
                    if (gridSize.Height < this.m_szfMinGridSize.Height || gridSize.Height > this.m_szfMaxGridSize.Height)
                    {
                        MessageBox.Show(
                            string.Format(Localizer.GridShouldBe,
                            Localizer.GridHeight,
                            this.m_szfMinGridSize.Height,
                            this.m_szfMaxGridSize.Height),
                            Localizer.ApplicationCaption,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation
                            );

                        return;
                    }
                }
            }

            this.m_szfGridSize = gridSize;

            // Without a parent, and before MeasureUnits has set the flag, only m_szfGridSize
            // changes; the pixel grid keeps its previous value.
            if (base.Parent != null || m_bMeasureUnitsDeserialized)
            {
                // Rounded to whole pixels, e.g. 18.9 becomes 19, and a midpoint goes to the even
                // value. GridSize (pixels) and GridSizeF (measure units) can differ by up to half
                // a pixel.
                this.m_szGridSize = new Size(
                              (int)Math.Round(ConvertX(this.m_guMeasureUnits, GraphicsUnit.Pixel, this.m_szfGridSize.Width), 0),
                              (int)Math.Round(ConvertY(this.m_guMeasureUnits, GraphicsUnit.Pixel, this.m_szfGridSize.Height), 0)
                          );

            }


            // Raised as "GridSize" even when the change came through GridSizeF.
            this.OnPropertyChanged(new PropertyChangedEventArgs("GridSize"));

            if (this.m_bShowGrid)
            {
                this.Invalidate();
            }

        }

        private void SetCoversheetPageSize(GraphicsUnit formGraphicUnits, CPaperSize paperSize, ESCSOrientation pageOrientation)
        {
            // Convert width and height and format to update the form size. 
            float fWidth = this.ConvertX(GraphicsUnit.Inch, formGraphicUnits, (float)((float)paperSize.Width / 100));
            float fHeight = this.ConvertY(GraphicsUnit.Inch, formGraphicUnits, (float)((float)paperSize.Height / 100));

            // The width/height order is settled by the Size setter from the current
            // PageOrientation.
            Size = new SizeF(fWidth, fHeight);
        }

        private float ConvertX(GraphicsUnit unitsFrom, GraphicsUnit unitsTo, float fromValue)
        {
            return CUtils.Convert(unitsFrom, unitsTo, fromValue, this.m_fDpiX);
        }

        private float ConvertY(GraphicsUnit unitsFrom, GraphicsUnit unitsTo, float fromValue)
        {
            return CUtils.Convert(unitsFrom, unitsTo, fromValue, this.m_fDpiY);
        }

        private void GetFormDPI()
        {
            Graphics g;

            using (g = base.CreateGraphics())
            {
                // The DPI is read once at construction. Every later unit conversion uses these
                // values.
                this.m_fDpiX = g.DpiX;
                this.m_fDpiY = g.DpiY;
            }
        }

        /// <summary>
        /// Draws the grid of the cover sheet on the panel control.
        /// </summary>
        public void DrawGrid(Graphics graphics, Rectangle controlArea, Color backColor)
        {
            // A zero or negative grid returns before the null check, so a null Graphics is not
            // reported in that case.
            if (m_szfGridSize.Width <= 0 || m_szfGridSize.Height <= 0)
            {
                return;
            }

            if (graphics == null)
            {
                throw new ArgumentNullException(string.Format(Localizer.Error_InputParameterCouldNotBeNull, "graphics"));
            }

            // Check if we have to invert the color according the brightness of the backcolor.
            bool temp = (backColor.GetBrightness() < 0.5) ? true : false;

            // Check to see if we need to create a new one.
            if (this.m_brGridBrush == null || this.m_szfUsedGridSize != this.m_szfGridSize || temp != this.m_bInvertColor)
            {
                // Check if the brush is disposable.
                if (this.m_brGridBrush != null)
                {
                    // The brush is cached. It is rebuilt only when it is missing, the grid size
                    // changed, or the background crossed the brightness threshold. A brightness
                    // under 0.5 gives white points, otherwise black. The old brush is disposed
                    // first.
                    this.m_brGridBrush.Dispose();
                    this.m_brGridBrush = null;
                }

                // Brush isn't created or a member changed, so we need to recreate a new brush.
                m_bInvertColor = temp;
                // Remembered so the next call can tell whether the cached brush still matches.
                this.m_szfUsedGridSize = this.m_szfGridSize;

                // Create a new Bitmap structure.
                Bitmap bitmap = new Bitmap((int)(controlArea.Width + 1), (int)(controlArea.Height + 1));

                // Sets the grid point color.
                Color clr = (m_bInvertColor) ? Color.White : Color.Black;

                // First, draw grid lines on the specified bitmap.
                for (float x = 0; x < m_szfSize.Width; x += m_szfGridSize.Width)
                {
                    for (float y = 0; y < m_szfSize.Height; y += m_szfGridSize.Height)
                    {
                        // Points are stepped in measure units across m_szfSize and rounded to
                        // pixels one by one, so pixel rounding does not build up across the page.
                        int sx = (int)Math.Round(CUtils.Convert(this.m_guMeasureUnits, GraphicsUnit.Pixel, x, m_fDpiX), 0);
                        int sy = (int)Math.Round(CUtils.Convert(this.m_guMeasureUnits, GraphicsUnit.Pixel, y, m_fDpiX), 0);

                        // Points that land outside the bitmap are skipped. The bitmap is one pixel
                        // larger than the area, so a point on the far edge still fits.
                        if (sx >= bitmap.Width || sy >= bitmap.Height)
                        {
                            continue;
                        }
                        bitmap.SetPixel(sx, sy, clr);
                    }
                }

                // Create a texture with the bitmap created.
                m_brGridBrush = new TextureBrush(bitmap);
                bitmap.Dispose();
            }

            graphics.FillRectangle(m_brGridBrush, controlArea);
        }

        #endregion

        #region ISerializable members

        [SecurityPermissionAttribute(SecurityAction.Demand, SerializationFormatter = true)]
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            CCustomizedUserControl[] arrTemp = new CCustomizedUserControl[0];

            SimpleCoverSheet.Utils.CBinarySerializeHelper.GetObjectData(this, info);

            // Every child control must be a CCustomizedUserControl; CopyTo into this array throws
            // for any other type.
            if (this.Controls.Count > 0)
            {
                arrTemp = new CCustomizedUserControl[this.Controls.Count];
                this.Controls.CopyTo(arrTemp, 0);
            }

            // Always written, as an empty array when there are no children.
            // As object[]: BinaryFormatter refuses an array whose element type (a UserControl) isn't serializable.
            info.AddValue("Controls", Array.ConvertAll(arrTemp, c => (object)c));
        }

        #endregion

        #region IDeserializationCallback members

        void IDeserializationCallback.OnDeserialization(object sender)
        {
            SimpleCoverSheet.Utils.CBinarySerializeHelper.DeserializeObjectProperties(this, this.m_siSerializationInfo);
            

            // The page size is recalculated after the properties are restored, since units, paper
            // size and orientation come from them, and before the children are added.
            this.SetCoversheetPageSize(this.m_guMeasureUnits, this.PaperSize, m_oriPageOrientation);


            CCustomizedUserControl[] arrTemp2 = Array.ConvertAll((object[])this.m_siSerializationInfo.GetValue("Controls", typeof(object[])), c => (CCustomizedUserControl)c);

            for (int i = 0; i < arrTemp2.Length; i++)
            {
                this.Controls.Add(arrTemp2[i]);
            }

            // Dropped so the serialization info is not kept alive with the control.
            this.m_siSerializationInfo = null;
        }

        #endregion

        #region IXmlSerializable members

        public XmlSchema GetSchema()
        {
            return null;
        }

        
        /// <summary>
        /// Rebuild based on Xml serializing 
        /// </summary>
        /// <param name="reader"></param>
        public void ReadXml(XmlReader reader)
        {
            CultureInfo previuos = System.Windows.Forms.Application.CurrentCulture;

            // Cleared at the start of every read. Only the MeasureUnits setter sets it again, and
            // only while the sheet has no parent.
            this.m_bMeasureUnitsDeserialized = false;

            try
            {
                // The whole read runs under the invariant culture, so numbers and sizes parse the
                // same whatever the regional settings. The finally block restores the previous
                // culture even when the read throws.
                System.Windows.Forms.Application.CurrentCulture = CultureInfo.InvariantCulture;

                CBindingSource source = null;
                CDataSourceConnection connection = null;
                Dictionary<string, CDataSourceConnection> dconn = new Dictionary<string, CDataSourceConnection>();
                Dictionary<string, CBindingSource> sources = new Dictionary<string, CBindingSource>();

                SerializeHelper.DeserializeProperties(reader, this, "DataSourceConnections",new string[]{"MeasureUnits"});

                // Each section is optional. The checks only match the element the reader is on
                // now, so sections must come in this order: connections, then sources, then
                // controls.
                if (reader.LocalName == "DataSourceConnections")
                {
                    if (!reader.IsEmptyElement)
                    {
                        reader.ReadStartElement();
                        while (reader.NodeType != XmlNodeType.EndElement)
                        {
                            CDataSourceConnection dc = new CDataSourceConnection();
                            dc.ReadXml(reader);
                            // Connection names must be unique. Dictionary.Add throws on a
                            // duplicate and the whole read fails.
                            dconn.Add(dc.Name, dc);
                        }
                        reader.ReadEndElement();
                    }
                    else
                    {
                        reader.Skip();
                    }
                }

                if (reader.LocalName == "DataSources")
                {
                    if (!reader.IsEmptyElement)
                    {
                        reader.ReadStartElement();
                        while (reader.NodeType != XmlNodeType.EndElement)
                        {
                            source = new CBindingSource();
                            source.ReadXml(reader);

                            // A source whose ConnectionName matches no connection read above is
                            // dropped. Controls bound to it get their DataSource cleared below.
                            if (dconn.TryGetValue(source.ConnectionName, out connection))
                            {
                                string table = source.TableName;
                                string[] columns = source.DataSourceColumns;
                                source.SetDataSourceConfiguration(connection, table, columns);
                                // Source names must be unique for the same reason.
                                sources.Add(source.Name, source);
                            }
                        }
                        reader.ReadEndElement();
                    }
                    else
                    {
                        reader.Skip();
                    }
                }

                if (reader.LocalName == "Controls")
                {
                    if (!reader.IsEmptyElement)
                    {
                        reader.ReadStartElement();
                        while (reader.NodeType != XmlNodeType.EndElement && !reader.EOF)
                        {
                            string localName = reader.LocalName;
                            // The element name selects the control type from the loaded
                            // assemblies. If no type is found, the XmlSerializer constructor
                            // throws on the null type.
                            Type type = CTypeLocator.GetInstance().GetTypeFromLoadedAssembly(localName, null);
                            XmlSerializer ser = new XmlSerializer(type);
                            CCustomizedUserControl c = ser.Deserialize(reader) as CCustomizedUserControl;
                            if (c != null && c.DataSource != null)
                            {
                                string temp = c.DataSource as string;
                                // In the XML a control's DataSource is a source name. It is
                                // replaced by the loaded CBindingSource, or cleared when the name
                                // is empty or unknown.
                                if (!string.IsNullOrEmpty(temp) && sources.TryGetValue(temp, out source))
                                {
                                    c.DataSource = source;
                                }
                                else
                                {
                                    c.DataSource = null;
                                }
                            }

                            this.Controls.Add(c);
                            reader.Read();
                        }
                        reader.ReadEndElement();
                    }
                    else
                    {
                        reader.Skip();
                    }
                }

                // Consumes the sheet's own end element, so the reader is left after this object as
                // IXmlSerializable expects.
                reader.ReadEndElement();

                // The component list is replaced, not merged: connections first, then binding
                // sources.
                m_lstComponents.Clear();

                foreach (var item in dconn.Values)
                {
                    m_lstComponents.Add(item);
                }

                foreach (var item in sources.Values)
                {
                    m_lstComponents.Add(item);
                }
            }
            catch (Exception e)
            {
                // Logged, then rethrown with the original stack trace.
                Diag.Warn(e.Message);
                throw;
            }
            finally
            {
                System.Windows.Forms.Application.CurrentCulture = previuos;
            }
        }

        
        /// <summary>
        /// Write to the XML file
        /// </summary>
        /// <param name="writer">The XMLWriter object to write to the file</param>
        public void WriteXml(XmlWriter writer)
        {
            CultureInfo previuos = System.Windows.Forms.Application.CurrentCulture;
            try
            {
               // Writing also uses the invariant culture, so a file written under one regional
               // setting reads back under another.
               System.Windows.Forms.Application.CurrentCulture = CultureInfo.InvariantCulture;

               Dictionary<CDataSourceConnection, List<CBindingSource>> dictDS = new Dictionary<CDataSourceConnection, List<CBindingSource>>();

               foreach (IComponent c in this.Components)
               {
                   CDataSourceConnection cds = c as CDataSourceConnection;
                   if (cds != null)
                   {
                       dictDS.Add(cds, new List<CBindingSource>());
                   }
               }

               foreach (IComponent c in this.Components)
               {
                   CBindingSource cbs = c as CBindingSource;
                   if(cbs != null)
                   {
                       // Every binding source's Connection must be one of the connections in
                       // Components. Otherwise the indexer throws KeyNotFoundException before
                       // anything has been written.
                       dictDS[cbs.Connection].Add(cbs);
                   }
               }

               // properties 
               SerializeHelper.SerializeProperties(writer, this, "BackgroundImage");
               // BackgroundImage is left out of the generic pass above and written from
               // m_backgroundImage. A sheet saved outside design mode with PrintBackgroundImage
               // off therefore still keeps its image.
               SerializeHelper.Serialize(writer, "BackgroundImage", this.m_backgroundImage);
               writer.WriteStartElement("DataSourceConnections");
               foreach (CDataSourceConnection dc in dictDS.Keys)
               {
                   SerializeUtility.SerializeXML<CDataSourceConnection>(writer, dc);
               }
               writer.WriteEndElement();


               // Binding sources are written after all connections and grouped by connection,
               // because ReadXml resolves each source's ConnectionName against the connections it
               // has already read.
               writer.WriteStartElement("DataSources");
               foreach (var item in dictDS)
               {
                   foreach (var ds in item.Value)
                   {
                       SerializeUtility.SerializeXML<CBindingSource>(writer, ds);
                   }
               }
               writer.WriteEndElement();

               writer.WriteStartElement("Controls");
               foreach (Control c in this.Controls)
               {
                   XmlSerializer ser = new XmlSerializer(c.GetType());
                   ser.Serialize(writer, c);
               }
               writer.WriteEndElement();
            }
            catch (Exception e)
            {
                Diag.Warn(e.Message);
                throw;
            }
            finally
            {
                System.Windows.Forms.Application.CurrentCulture = previuos;
            }
        }

        #endregion

        #region ICustomTypeDescriptor members

        /// <summary>
        /// Retrieves the attribute of the cover sheet.
        /// </summary>
        /// <returns>Attribute collection</returns>
        public AttributeCollection GetAttributes()
        {
            return TypeDescriptor.GetAttributes(this, true);
        }

        /// <summary>
        /// Retrieves the class name of the cover sheet.
        /// </summary>
        /// <returns>Class name</returns>
        public string GetClassName()
        {
            return TypeDescriptor.GetClassName(this, true);
        }

        /// <summary>
        /// Retrieves the component name of the cover sheet.
        /// </summary>
        /// <returns>Component name</returns>
        public string GetComponentName()
        {
            return TypeDescriptor.GetComponentName(this, true);
        }

        /// <summary>
        /// Retrieves the converter of the cover sheet.
        /// </summary>
        /// <returns>Converter</returns>
        public TypeConverter GetConverter()
        {
            return TypeDescriptor.GetConverter(this, true);
        }

        /// <summary>
        /// Retrieves the default event of the cover sheet.
        /// </summary>
        /// <returns>Default event descriptor</returns>
        public EventDescriptor GetDefaultEvent()
        {
            return TypeDescriptor.GetDefaultEvent(this, true);
        }

        /// <summary>
        /// Retrieves the default properties of the cover sheet.
        /// </summary>
        /// <returns>Default property descriptor</returns>
        public PropertyDescriptor GetDefaultProperty()
        {
            return TypeDescriptor.GetDefaultProperty(this, true);
        }

        /// <summary>
        /// Retrieves the editor of the cover sheet.
        /// </summary>
        /// <param name="editorBaseType">Editor base type</param>
        /// <returns>Return the editor of the specified type of the cover sheet.</returns>
        public object GetEditor(Type editorBaseType)
        {
            return TypeDescriptor.GetEditor(this, editorBaseType, true);
        }

        /// <summary>
        /// Retrieves all the events of the cover sheet.
        /// </summary>
        /// <returns>Event descriptor collection</returns>
        public EventDescriptorCollection GetEvents(Attribute[] attributes)
        {
            return TypeDescriptor.GetEvents(this, attributes, true);
        }

        /// <summary>
        /// Retrieves all the events of the cover sheet.
        /// </summary>
        /// <returns>Event descriptor collection</returns>
        public EventDescriptorCollection GetEvents()
        {
            return TypeDescriptor.GetEvents(this, true);
        }

        /// <summary>
        /// Retrieves the properties of the cover sheet
        /// </summary>
        /// <param name="attributes">Attribute array</param>
        /// <returns>Property descriptor collection</returns>
        public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
        {
            return this.m_propsCollection;
        }

        /// <summary>
        /// Retrieves all the properties of this cover sheet.
        /// </summary>
        /// <returns>A collection of properties descriptors.</returns>
        public PropertyDescriptorCollection GetProperties()
        {
            return this.m_propsCollection;
        }

        /// <summary>
        /// Retrieves the property owner of the specified property descriptor.
        /// </summary>
        /// <param name="pd">Property descriptor</param>
        /// <returns>Property owner</returns>
        public object GetPropertyOwner(PropertyDescriptor pd)
        {
            return this;
        }
        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            //
            // CCoverSheet
            //
            this.BackColor = SystemColors.Window;
            this.Name = "CCoverSheet";
            this.Size = new Size(442, 455);
            this.ResumeLayout(false);
        }
    }

}
