using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Xml.Serialization;

using SimpleCoversheet.Controls;
using SimpleCoverSheet.Converters;

namespace SimpleCoverSheet
{
    /// <summary>
    /// Base of the field controls of a cover sheet (labels and barcodes): a value, where it comes
    /// from (static, user input, text file or database), the list of values it can take, and how
    /// it iterates through them when sheets are filled. Properties that do not apply to the
    /// current field type are shown read-only in the property grid.
    /// </summary>
    [ToolboxItem(false)]
    public abstract class CCoversheetFieldControl : CCustomizedUserControl, ICustomTypeDescriptor
    {
        private string m_sValue;
        private string m_sDesignValue = string.Empty;
        private string m_sExtraInfo;
        private bool m_bIsCycled;
        private string m_sDisplayMember;
        private bool m_bIterateOnDataAccess;
        private int m_iIterationOrderValue = -1;
        private string m_sFormatString;
        private string m_sFilterField;
        private bool m_bFilterUnique;
        private string m_sMultipleFields;
        private string m_sDelimiter;
        private bool m_bSynchronizeOnFill;
        private bool m_bUseVerifier;
        private ESCSFillType m_eFillType;
        private List<string> m_lstValues = new List<string>();
        private readonly Dictionary<string, bool> m_dicReadOnly = new Dictionary<string, bool>();
        private bool m_bLayoutAllowed = true;

        public event EventHandler DataSourceChanging;
        public event EventHandler DataSourceChanged;
        public event EventHandler ValueChanged;

        protected CCoversheetFieldControl()
        {
        }

        #region Properties

        [Category("CoversheetFieldData"), Browsable(true), XmlIgnore]
        public abstract ESCSFieldsTypes FieldType { get; }

        /// <summary>The caption shown before the value; shown in the property grid and saved.</summary>
        [Category("Appearance"), Browsable(true)]
        public override string Text
        {
            get { return base.Text; }
            set { base.Text = value; }
        }

        /// <summary>The value the field shows when the sheet is filled and printed.</summary>
        [Category("CoversheetFieldData"), Browsable(true)]
        public virtual string Value
        {
            get { return m_sValue; }
            set
            {
                if (m_sValue != value)
                {
                    m_sValue = value;
                    OnValueChanged(EventArgs.Empty);
                }
            }
        }

        /// <summary>The sample value shown while the sheet is designed.</summary>
        [Browsable(false)]
        public string DesignValue
        {
            get { return m_sDesignValue; }
            set
            {
                if (m_sDesignValue != value)
                {
                    m_sDesignValue = value;
                    OnDesignValueChanged();
                }
            }
        }

        /// <summary>Extra source information: the text file of file-fed fields.</summary>
        [Category("CoversheetFieldData"), Browsable(true)]
        public string ExtraInfo
        {
            get { return m_sExtraInfo; }
            set
            {
                if (m_sExtraInfo != value)
                {
                    m_sExtraInfo = value;
                    OnExtraInfoChanged();
                    OnPropertyChanged(new PropertyChangedEventArgs("ExtraInfo"));
                }
            }
        }

        /// <summary>Starts again from the first value when the values run out.</summary>
        [Category("CoversheetFieldData"), Browsable(true), DefaultValue(false)]
        public bool IsCycled
        {
            get { return m_bIsCycled; }
            set { if (m_bIsCycled != value) { m_bIsCycled = value; OnPropertyChanged(new PropertyChangedEventArgs("IsCycled")); } }
        }

        /// <summary>The data source the field reads (a binding source); saved by its name.</summary>
        [Category("CoversheetFieldData"), Browsable(true), CIncludeIntoSerialization]
        public override object DataSource
        {
            get { return base.DataSource; }
            set
            {
                if (!Equals(base.DataSource, value))
                {
                    EventHandler changing = DataSourceChanging;
                    if (changing != null)
                        changing(this, EventArgs.Empty);
                    base.DataSource = value;
                    SetDataCategoryState();
                    EventHandler changed = DataSourceChanged;
                    if (changed != null)
                        changed(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>Column of the data source that gives the values.</summary>
        [Category("CoversheetFieldData"), Browsable(true)]
        public string DisplayMember
        {
            get { return m_sDisplayMember; }
            set { if (m_sDisplayMember != value) { m_sDisplayMember = value; OnPropertyChanged(new PropertyChangedEventArgs("DisplayMember")); } }
        }

        /// <summary>Moves the data source to its next record when this field has been filled.</summary>
        [Category("CoversheetFieldData"), Browsable(true), DefaultValue(false)]
        public bool IterateOnDataAccess
        {
            get { return m_bIterateOnDataAccess; }
            set { if (m_bIterateOnDataAccess != value) { m_bIterateOnDataAccess = value; OnPropertyChanged(new PropertyChangedEventArgs("IterateOnDataAccess")); } }
        }

        /// <summary>Place of the field in its data source's fill order; -1 while unnumbered.</summary>
        [Category("CoversheetFieldData"), Browsable(true), DefaultValue(-1)]
        public int IterationOrderValue
        {
            get { return m_iIterationOrderValue; }
            set { if (m_iIterationOrderValue != value) { m_iIterationOrderValue = value; OnPropertyChanged(new PropertyChangedEventArgs("IterationOrderValue")); } }
        }

        /// <summary>Format applied to database values (String.Format pattern).</summary>
        [Category("CoversheetFieldData"), Browsable(true)]
        public string FormatString
        {
            get { return m_sFormatString; }
            set { if (m_sFormatString != value) { m_sFormatString = value; OnPropertyChanged(new PropertyChangedEventArgs("FormatString")); } }
        }

        /// <summary>Name of the field whose choice filters this field's list.</summary>
        [Category("CoversheetFieldData"), Browsable(true)]
        public string FilterField
        {
            get { return m_sFilterField; }
            set { if (m_sFilterField != value) { m_sFilterField = value; OnPropertyChanged(new PropertyChangedEventArgs("FilterField")); } }
        }

        /// <summary>Offer each value once.</summary>
        [Category("CoversheetFieldData"), Browsable(true), DefaultValue(false)]
        public bool FilterUnique
        {
            get { return m_bFilterUnique; }
            set { if (m_bFilterUnique != value) { m_bFilterUnique = value; OnPropertyChanged(new PropertyChangedEventArgs("FilterUnique")); } }
        }

        /// <summary>Columns joined into one value, separated by Delimiter.</summary>
        [Category("CoversheetFieldData"), Browsable(true)]
        public string MultipleFields
        {
            get { return m_sMultipleFields; }
            set { if (m_sMultipleFields != value) { m_sMultipleFields = value; OnPropertyChanged(new PropertyChangedEventArgs("MultipleFields")); } }
        }

        [Category("CoversheetFieldData"), Browsable(true)]
        public string Delimiter
        {
            get { return m_sDelimiter; }
            set { if (m_sDelimiter != value) { m_sDelimiter = value; OnPropertyChanged(new PropertyChangedEventArgs("Delimiter")); } }
        }

        /// <summary>A user-selected database field moves the shared record position.</summary>
        [Category("CoversheetFieldData"), Browsable(true), DefaultValue(false)]
        public bool SynchronizeOnFill
        {
            get { return m_bSynchronizeOnFill; }
            set { if (m_bSynchronizeOnFill != value) { m_bSynchronizeOnFill = value; OnPropertyChanged(new PropertyChangedEventArgs("SynchronizeOnFill")); } }
        }

        /// <summary>User mode asks for the value twice.</summary>
        [Category("CoversheetFieldData"), Browsable(true), DefaultValue(false)]
        public bool UseVerifier
        {
            get { return m_bUseVerifier; }
            set { if (m_bUseVerifier != value) { m_bUseVerifier = value; OnPropertyChanged(new PropertyChangedEventArgs("UseVerifier")); } }
        }

        [Category("CoversheetFieldData"), Browsable(true), DefaultValue(ESCSFillType.scsComboBox)]
        public ESCSFillType FillType
        {
            get { return m_eFillType; }
            set { if (m_eFillType != value) { m_eFillType = value; OnPropertyChanged(new PropertyChangedEventArgs("FillType")); } }
        }

        /// <summary>The values read by the last GetValues.</summary>
        [Browsable(false), XmlIgnore]
        public List<string> Values
        {
            get { return m_lstValues; }
        }

        /// <summary>Whether the control may resize itself to its content.</summary>
        [Browsable(false), XmlIgnore]
        public bool LayoutAllowed
        {
            get { return m_bLayoutAllowed; }
            set { m_bLayoutAllowed = value; }
        }

        /// <summary>Whether the field can take part in iterating through a data source.</summary>
        internal virtual bool CanPerformIteration
        {
            get { return false; }
        }

        #endregion

        #region Values

        /// <summary>
        /// Completes a fetch: the derived class has filled Values from its source.
        /// </summary>
        public virtual void GetValues()
        {
            OnPropertyChanged(new PropertyChangedEventArgs("Values"));
        }

        /// <summary>Values from the DisplayMember column (or columns, MultipleFields) of DataSource.</summary>
        protected void FillFromDatabase()
        {
            List<string> items = new List<string>();
            object source = DataSource;
            IList list = source is IListSource ? ((IListSource)source).GetList() : source as IList;
            if (list != null && !string.IsNullOrEmpty(DisplayMember))
            {
                string[] columns = string.IsNullOrEmpty(MultipleFields) ? new string[] { DisplayMember }
                    : MultipleFields.Split(new string[] { string.IsNullOrEmpty(Delimiter) ? "|" : Delimiter }, StringSplitOptions.RemoveEmptyEntries);
                foreach (object row in list)
                {
                    PropertyDescriptorCollection props = TypeDescriptor.GetProperties(row);
                    List<string> parts = new List<string>();
                    foreach (string column in columns)
                    {
                        PropertyDescriptor pd = props.Find(column, true);
                        object value = pd != null ? pd.GetValue(row) : null;
                        parts.Add(FormatValue(value));
                    }
                    items.Add(string.Join(Delimiter ?? string.Empty, parts.ToArray()));
                }
            }
            SetItemsList(items);
        }

        /// <summary>Values from the text file named in ExtraInfo, one per non-empty line.</summary>
        protected void FillFromFile()
        {
            List<string> items = new List<string>();
            if (!string.IsNullOrEmpty(ExtraInfo) && File.Exists(ExtraInfo))
            {
                foreach (string line in File.ReadAllLines(ExtraInfo))
                {
                    if (line.Trim().Length > 0)
                        items.Add(line);
                }
            }
            SetItemsList(items);
        }

        /// <summary>The field's own value is its only value.</summary>
        protected void SetSingleValue()
        {
            SetItemsList(new string[] { Value ?? string.Empty });
        }

        protected virtual void SetItemsList(IList items)
        {
            m_lstValues = new List<string>();
            if (items != null)
            {
                foreach (object item in items)
                    m_lstValues.Add(item == null ? string.Empty : item.ToString());
            }
        }

        private string FormatValue(object value)
        {
            if (value == null || value == DBNull.Value)
                return string.Empty;
            if (!string.IsNullOrEmpty(FormatString))
            {
                try { return string.Format(FormatString.Contains("{") ? FormatString : "{0:" + FormatString + "}", value); }
                catch (FormatException) { }
            }
            return value.ToString();
        }

        /// <summary>A field that cannot iterate has no place in a fill order.</summary>
        protected void SetIterationOrderValue()
        {
            if (!CanPerformIteration)
            {
                IterateOnDataAccess = false;
                IterationOrderValue = -1;
            }
        }

        #endregion

        #region Overridables

        protected virtual void OnValueChanged(EventArgs e)
        {
            Invalidate();
            EventHandler handler = ValueChanged;
            if (handler != null)
                handler(this, e);
            OnPropertyChanged(new PropertyChangedEventArgs("Value"));
        }

        protected virtual void OnDesignValueChanged()
        {
            Invalidate();
        }

        protected virtual void OnExtraInfoChanged()
        {
        }

        /// <summary>Sets which data properties are read-only for the current field type.</summary>
        protected virtual void SetDataCategoryState()
        {
        }

        /// <summary>Shows a property read-only (or editable again) in the property grid.</summary>
        protected void SetPropertyReadOnlyState(string propertyName, bool readOnly)
        {
            m_dicReadOnly[propertyName] = readOnly;
        }

        #endregion

        #region ICustomTypeDescriptor

        private sealed class FieldPropertyDescriptor : DisplayNamePropertyDescriptorEx
        {
            private readonly CCoversheetFieldControl m_owner;

            public FieldPropertyDescriptor(PropertyDescriptor pd, CCoversheetFieldControl owner) : base(pd)
            {
                m_owner = owner;
            }

            public override bool IsReadOnly
            {
                get
                {
                    bool readOnly;
                    if (m_owner.m_dicReadOnly.TryGetValue(Name, out readOnly) && readOnly)
                        return true;
                    return base.IsReadOnly;
                }
            }
        }

        PropertyDescriptorCollection ICustomTypeDescriptor.GetProperties(Attribute[] attributes)
        {
            PropertyDescriptorCollection col = attributes == null ? TypeDescriptor.GetProperties(this, true) : TypeDescriptor.GetProperties(this, attributes, true);
            PropertyDescriptorCollection result = new PropertyDescriptorCollection(null);
            foreach (PropertyDescriptor pd in col)
                result.Add(pd.IsBrowsable ? new FieldPropertyDescriptor(pd, this) : pd);
            return result;
        }

        PropertyDescriptorCollection ICustomTypeDescriptor.GetProperties()
        {
            return ((ICustomTypeDescriptor)this).GetProperties(null);
        }

        AttributeCollection ICustomTypeDescriptor.GetAttributes() { return TypeDescriptor.GetAttributes(this, true); }
        string ICustomTypeDescriptor.GetClassName() { return TypeDescriptor.GetClassName(this, true); }
        string ICustomTypeDescriptor.GetComponentName() { return TypeDescriptor.GetComponentName(this, true); }
        TypeConverter ICustomTypeDescriptor.GetConverter() { return TypeDescriptor.GetConverter(this, true); }
        EventDescriptor ICustomTypeDescriptor.GetDefaultEvent() { return TypeDescriptor.GetDefaultEvent(this, true); }
        PropertyDescriptor ICustomTypeDescriptor.GetDefaultProperty() { return TypeDescriptor.GetDefaultProperty(this, true); }
        object ICustomTypeDescriptor.GetEditor(Type editorBaseType) { return TypeDescriptor.GetEditor(this, editorBaseType, true); }
        EventDescriptorCollection ICustomTypeDescriptor.GetEvents() { return TypeDescriptor.GetEvents(this, true); }
        EventDescriptorCollection ICustomTypeDescriptor.GetEvents(Attribute[] attributes) { return TypeDescriptor.GetEvents(this, attributes, true); }
        object ICustomTypeDescriptor.GetPropertyOwner(PropertyDescriptor pd) { return this; }

        #endregion
    }
}
