using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace SimpleCoversheet.Controls
{
    /// <summary>
    /// Base of the controls placed on a cover sheet: a named user control that reports property
    /// changes, carries a data source and gives its bounds in the sheet's measure units.
    /// </summary>
    [ToolboxItem(false)]
    public class CCustomizedUserControl : UserControl, INameableComponent, INotifyPropertyChanged
    {
        private object m_oDataSource;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>Name of the control and of its designer site; saved with it, and a change runs OnRename.</summary>
        [Browsable(false)]
        [CIncludeIntoSerialization]
        public new string Name
        {
            get { return base.Name; }
            set
            {
                if (base.Name != value)
                {
                    base.Name = value;
                    if (Site != null && Site.Name != value)
                        Site.Name = value;
                    OnRename();
                }
            }
        }

        /// <summary>
        /// The data the control is bound to. While a sheet is loaded this holds the source's name
        /// until the loader puts the source object in its place.
        /// </summary>
        [Browsable(false)]
        [XmlIgnore]
        public virtual object DataSource
        {
            get { return m_oDataSource; }
            set
            {
                if (!Equals(m_oDataSource, value))
                {
                    m_oDataSource = value;
                    OnPropertyChanged(new PropertyChangedEventArgs("DataSource"));
                }
            }
        }

        /// <summary>Measure units of the sheet the control is on (pixels when it is on none).</summary>
        [Browsable(false)]
        [XmlIgnore]
        public GraphicsUnit MeasureUnits
        {
            get
            {
                IMeasureUnitsDependant owner = Parent as IMeasureUnitsDependant;
                return owner != null ? owner.MeasureUnits : GraphicsUnit.Pixel;
            }
        }

        /// <summary>Location in the sheet's measure units.</summary>
        [Browsable(false)]
        [XmlIgnore]
        public PointF Position
        {
            get { return new PointF(FromPixels(Left, true), FromPixels(Top, false)); }
        }

        /// <summary>Size in the sheet's measure units.</summary>
        [Browsable(false)]
        [XmlIgnore]
        public SizeF SizeF
        {
            get { return new SizeF(FromPixels(Width, true), FromPixels(Height, false)); }
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
                handler(this, e);
        }

        protected virtual void OnRename()
        {
            OnPropertyChanged(new PropertyChangedEventArgs("Name"));
        }

        private float FromPixels(int pixels, bool horizontal)
        {
            IMeasureUnitsDependant owner = Parent as IMeasureUnitsDependant;
            if (owner == null)
                return pixels;
            float dpi = horizontal ? owner.DpiX : owner.DpiY;
            if (dpi <= 0)
                dpi = 96f;
            float inches = pixels / dpi;
            switch (owner.MeasureUnits)
            {
                case GraphicsUnit.Inch: return inches;
                case GraphicsUnit.Millimeter: return inches * 25.4f;
                case GraphicsUnit.Point: return inches * 72f;
                case GraphicsUnit.Document: return inches * 300f;
                case GraphicsUnit.Display: return inches * 100f;
                default: return pixels;
            }
        }
    }
}
