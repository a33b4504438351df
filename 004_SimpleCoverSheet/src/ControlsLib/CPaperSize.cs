/*
 * Builds a fixed table of paper sizes, filters it by series and converts sizes to and from text.
 * CPaperSizeCollection fills its list in the constructor, generating the ISO-style series by
 * repeated halving. It converts millimetres to hundredths of an inch through
 * CPaperSize.FromMillimetres. CPaperSizesFilter decides per series which sizes GetFiltered keeps.
 * CPaperSizeConverter writes a size as three fields and reads either that form or a short name
 * looked up in a new collection.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;

namespace SimpleCoversheet
{
    /// <summary>The paper series that the paper list can show or hide.</summary>
    public enum EPaperSeries
    {
        /// <summary>
        /// Custom is the series of sizes made without one; the filter has no switch for it and
        /// always shows it.
        /// </summary>
        ISO216_A, ISO216_B, ISO217_SRA, ISO269_C, D0, American, EnglishPaper, EnglishBook, Custom
    }

    /// <summary>A paper size; Width and Height are in hundredths of an inch (portrait).</summary>
    [Serializable]
    [TypeConverter(typeof(CPaperSizeConverter))]
    public class CPaperSize
    {
        /// <summary>
        /// Sizes made this way are in the Custom series, as are those the converter reads from its
        /// three-field form.
        /// </summary>
        public CPaperSize(string shortPaperName, int width, int height)
            : this(shortPaperName, width, height, EPaperSeries.Custom)
        {
        }

        public CPaperSize(string shortPaperName, int width, int height, EPaperSeries series)
        {
            ShortPaperName = shortPaperName;
            Width = width;
            Height = height;
            Series = series;
        }

        public string ShortPaperName { get; private set; }
        public int Width { get; private set; }
        public int Height { get; private set; }
        public EPaperSeries Series { get; private set; }

        /// <summary>A size given in millimetres, rounded to hundredths of an inch.</summary>
        internal static CPaperSize FromMillimetres(string name, double width, double height, EPaperSeries series)
        {
            // Converts millimetres to inches, times 100, rounded: 210 x 297 mm gives 826.77 x
            // 1169.29, so 827 x 1169.
            return new CPaperSize(name, (int)Math.Round(width / 25.4 * 100), (int)Math.Round(height / 25.4 * 100), series);
        }

        public override string ToString()
        {
            // Uses invariant culture with up to two decimals, e.g. "A4 (8.27 x 11.69 in)".
            return String.Format(CultureInfo.InvariantCulture, "{0} ({1:0.##} x {2:0.##} in)", ShortPaperName, Width / 100.0, Height / 100.0);
        }
    }

    /// <summary>The known paper sizes, found by short name.</summary>
    public class CPaperSizeCollection : IEnumerable<CPaperSize>
    {
        private readonly List<CPaperSize> m_lstSizes = new List<CPaperSize>();

        public CPaperSizeCollection()
        {
            // ISO 216 A and B, ISO 269 C: each size halves the one before it.
            AddHalvingSeries("A", 841, 1189, EPaperSeries.ISO216_A, 10);
            AddHalvingSeries("B", 1000, 1414, EPaperSeries.ISO216_B, 10);
            AddHalvingSeries("C", 917, 1297, EPaperSeries.ISO269_C, 10);
            // The last argument is the highest index, so A, B and C give 11 sizes each, SRA gives
            // 5 and D gives 7.
            AddHalvingSeries("SRA", 900, 1280, EPaperSeries.ISO217_SRA, 4);
            AddHalvingSeries("D", 771, 1091, EPaperSeries.D0, 6);
            // The other series are fixed sizes, already given in hundredths of an inch.
            m_lstSizes.Add(new CPaperSize("Letter", 850, 1100, EPaperSeries.American));
            m_lstSizes.Add(new CPaperSize("Legal", 850, 1400, EPaperSeries.American));
            m_lstSizes.Add(new CPaperSize("Executive", 725, 1050, EPaperSeries.American));
            m_lstSizes.Add(new CPaperSize("Ledger", 1100, 1700, EPaperSeries.American));
            m_lstSizes.Add(new CPaperSize("Statement", 550, 850, EPaperSeries.American));
            m_lstSizes.Add(new CPaperSize("Foolscap", 1350, 1700, EPaperSeries.EnglishPaper));
            m_lstSizes.Add(new CPaperSize("Crown", 1500, 2000, EPaperSeries.EnglishPaper));
            m_lstSizes.Add(new CPaperSize("Demy", 1750, 2250, EPaperSeries.EnglishPaper));
            m_lstSizes.Add(new CPaperSize("Royal", 2000, 2500, EPaperSeries.EnglishPaper));
            m_lstSizes.Add(new CPaperSize("Crown Octavo", 500, 750, EPaperSeries.EnglishBook));
            m_lstSizes.Add(new CPaperSize("Demy Octavo", 563, 875, EPaperSeries.EnglishBook));
            m_lstSizes.Add(new CPaperSize("Royal Octavo", 625, 1000, EPaperSeries.EnglishBook));
        }

        private void AddHalvingSeries(string prefix, double width, double height, EPaperSeries series, int last)
        {
            // Each step keeps the unrounded halves and floors only what it adds. From 841 x 1189
            // come 594.5 x 841, then 420.5 x 594.5, 297.25 x 420.5 and 210.25 x 297.25, added as
            // 594 x 841 up to 210 x 297 at index 4. The new width is half the old height and the
            // new height is the old width, so each size stays portrait.
            for (int i = 0; i <= last; i++)
            {
                m_lstSizes.Add(CPaperSize.FromMillimetres(prefix + i, Math.Floor(width), Math.Floor(height), series));
                double half = height / 2;
                height = width;
                width = half;
            }
        }

        public int Count
        {
            get { return m_lstSizes.Count; }
        }

        /// <summary>The size of that short name (not case-sensitive), or null.</summary>
        public CPaperSize this[string shortPaperName]
        {
            // Find returns the first match in list order, or null when there is none.
            get { return m_lstSizes.Find(p => String.Equals(p.ShortPaperName, shortPaperName, StringComparison.OrdinalIgnoreCase)); }
        }

        /// <summary>The sizes of the series the filter shows.</summary>
        public List<CPaperSize> GetFiltered(CPaperSizesFilter filter)
        {
            // A null filter keeps every size.
            return m_lstSizes.FindAll(p => filter == null || filter.Shows(p.Series));
        }

        public IEnumerator<CPaperSize> GetEnumerator()
        {
            return m_lstSizes.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>Which paper series the paper list shows.</summary>
    public class CPaperSizesFilter
    {
        /// <summary>
        /// By default only ISO 216 A and American sizes are shown.
        /// </summary>
        public CPaperSizesFilter()
            : this(true, false, false, false, false, true, false, false)
        {
        }

        public CPaperSizesFilter(bool showISO216_A, bool showISO216_B, bool showISO217_SRA, bool showISO269_C,
            bool showD0, bool showAmerican, bool showEnglishPaper, bool showEnglishBook)
        {
            ShowISO216_A = showISO216_A;
            ShowISO216_B = showISO216_B;
            ShowISO217_SRA = showISO217_SRA;
            ShowISO269_C = showISO269_C;
            ShowD0 = showD0;
            ShowAmerican = showAmerican;
            ShowEnglishPaper = showEnglishPaper;
            ShowEnglishBook = showEnglishBook;
        }

        public bool ShowISO216_A { get; private set; }
        public bool ShowISO216_B { get; private set; }
        public bool ShowISO217_SRA { get; private set; }
        public bool ShowISO269_C { get; private set; }
        public bool ShowD0 { get; private set; }
        public bool ShowAmerican { get; private set; }
        public bool ShowEnglishPaper { get; private set; }
        public bool ShowEnglishBook { get; private set; }

        public bool Shows(EPaperSeries series)
        {
            switch (series)
            {
                case EPaperSeries.ISO216_A: return ShowISO216_A;
                case EPaperSeries.ISO216_B: return ShowISO216_B;
                case EPaperSeries.ISO217_SRA: return ShowISO217_SRA;
                case EPaperSeries.ISO269_C: return ShowISO269_C;
                case EPaperSeries.D0: return ShowD0;
                case EPaperSeries.American: return ShowAmerican;
                case EPaperSeries.EnglishPaper: return ShowEnglishPaper;
                case EPaperSeries.EnglishBook: return ShowEnglishBook;
                // Any series without a switch, Custom included, is shown.
                default: return true;
            }
        }
    }

    /// <summary>
    /// Writes a paper size as "name;width;height" (hundredths of an inch) and reads it back; a bare
    /// known name is read too.
    /// </summary>
    public class CPaperSizeConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            return sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);
        }

        public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
        {
            return destinationType == typeof(string) || base.CanConvertTo(context, destinationType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            string text = value as string;
            if (text == null)
                return base.ConvertFrom(context, culture, value);
            // Text with exactly three fields is read as a name and two numbers. Int32.Parse throws
            // FormatException on a field that isn't a whole number.
            string[] parts = text.Split(';');
            if (parts.Length == 3)
                return new CPaperSize(parts[0], Int32.Parse(parts[1], CultureInfo.InvariantCulture), Int32.Parse(parts[2], CultureInfo.InvariantCulture));
            // Any other text is taken as a whole short name, matched without regard to case in a
            // freshly built table, so "a4" gives A4 with its series.
            CPaperSize known = new CPaperSizeCollection()[text];
            if (known == null)
                throw new FormatException("Unknown paper size: " + text);
            return known;
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            CPaperSize size = value as CPaperSize;
            if (destinationType == typeof(string) && size != null)
                return String.Format(CultureInfo.InvariantCulture, "{0};{1};{2}", size.ShortPaperName, size.Width, size.Height);
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }
}
