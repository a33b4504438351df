/*
 * Builds user mode's input area: a navigator docked at the top, a top-down scrolling flow of field
 * inputs filling the rest, and an optional Reset button at the bottom. Controls reach the panel
 * only through Items.Add, which records them in the collection's list and then asks the panel to
 * place them at its current width; whenever the flow panel resizes, every placed control is
 * rewidened. Each CUserModeControl wraps one coversheet field and raises ValueChanged and
 * PropertyChanged("Value") on every text change. It can be marked as a verifier whose value must
 * equal its partner's before CanPrint returns true.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SimpleCoverSheet.CustomizedControls;

namespace SimpleCoverSheet.UserMode.Controls
{
    /// <summary>
    /// User mode's navigation area: a navigator over the pages of data and one input control per
    /// user field, stacked top to bottom, with a Reset button when asked for.
    /// </summary>
    public class CUserModePanel : Panel
    {
        private readonly BindingNavigator m_bnNavigator = new BindingNavigator(true);
        private readonly FlowLayoutPanel m_flpItems = new FlowLayoutPanel();
        private readonly CUserModeControlCollection m_Items;

        public CUserModePanel() : this(false)
        {
        }

        public CUserModePanel(bool showResetBinding)
        {
            m_flpItems.Dock = DockStyle.Fill;
            m_flpItems.FlowDirection = FlowDirection.TopDown;
            m_flpItems.WrapContents = false;
            m_flpItems.AutoScroll = true;
            // Keeps each input as wide as the flow panel when the panel resizes, using the same
            // rule as AddItem.
            m_flpItems.SizeChanged += (s, e) => FitItems();
            m_bnNavigator.Dock = DockStyle.Top;
            // The fill panel is added before the navigator and the Reset button, so it is docked
            // last and gets only the space they leave.
            Controls.Add(m_flpItems);
            Controls.Add(m_bnNavigator);
            if (showResetBinding)
            {
                Button reset = new Button();
                reset.Text = "Reset";
                reset.Dock = DockStyle.Bottom;
                reset.Click += (s, e) => Reset();
                Controls.Add(reset);
            }
            // The collection keeps this panel so that its Add can hand each new control to
            // AddItem.
            m_Items = new CUserModeControlCollection(this);
        }

        public BindingNavigator BindingNavigator
        {
            get { return m_bnNavigator; }
        }

        public CUserModeControlCollection Items
        {
            get { return m_Items; }
        }

        /// <summary>Clears every entered value, ready for the next sheet.</summary>
        public void Reset()
        {
            // Verifiers are cleared too; each item whose text actually changes raises ValueChanged
            // and PropertyChanged.
            foreach (CUserModeControl item in m_Items)
                item.Value = String.Empty;
        }

        internal void AddItem(CUserModeControl item)
        {
            // Leaves 8 px of the client width free, with a floor of 100: a 300 px client gives
            // 292, while a 60 px client still gives 100 and the flow panel scrolls.
            item.Width = Math.Max(100, m_flpItems.ClientSize.Width - 8);
            m_flpItems.Controls.Add(item);
        }

        private void FitItems()
        {
            foreach (Control c in m_flpItems.Controls)
                c.Width = Math.Max(100, m_flpItems.ClientSize.Width - 8);
        }
    }

    /// <summary>The panel's input controls; the indexer finds a field's control (not its verifier) by name.</summary>
    public class CUserModeControlCollection : IEnumerable
    {
        private readonly CUserModePanel m_Owner;
        private readonly List<CUserModeControl> m_lstItems = new List<CUserModeControl>();

        internal CUserModeControlCollection(CUserModePanel owner)
        {
            m_Owner = owner;
        }

        public int Count
        {
            get { return m_lstItems.Count; }
        }

        public CUserModeControl this[string name]
        {
            // Returns the first non-verifier with that name, or null when none matches; a verifier
            // built for the same field carries the same Name, so it is skipped.
            get { return m_lstItems.Find(i => !i.IsVerifier && i.Name == name); }
        }

        public void Add(CUserModeControl item)
        {
            m_lstItems.Add(item);
            // The list is updated before the control is placed, so enumeration and Count already
            // include it.
            m_Owner.AddItem(item);
        }

        public IEnumerator GetEnumerator()
        {
            return m_lstItems.GetEnumerator();
        }
    }

    /// <summary>
    /// The input of one user field in user mode: a caption and a box that takes typed text or
    /// offers the field's values. A verifier asks for the same value a second time.
    /// </summary>
    public class CUserModeControl : UserControl, ISupportInitialize, INotifyPropertyChanged
    {
        private readonly Label m_lblCaption = new Label();
        private readonly CFillTypeComboBox m_cboValue = new CFillTypeComboBox();
        private bool m_bIsVerifier;

        public event EventHandler ValueChanged;
        public event PropertyChangedEventHandler PropertyChanged;

        public CUserModeControl(CCoversheetFieldControl field)
        {
            if (field == null)
                throw new ArgumentNullException("field");
            Field = field;
            // The Name is the field's name, which the collection's indexer searches by.
            Name = field.Name;
            m_lblCaption.Text = field.Name;
            m_lblCaption.Dock = DockStyle.Top;
            m_lblCaption.AutoSize = false;
            m_lblCaption.Height = 18;
            m_cboValue.Dock = DockStyle.Top;
            // The fill type and starting text must be in place before the TextChanged handler is
            // attached below.
            m_cboValue.FillType = field.FillType;
            // Starts from the field's value (a command-line value), which the binding then keeps.
            m_cboValue.Text = field.Value ?? String.Empty;
            // Fires for typed text, for a value chosen from the list and for assignments through
            // Value.
            m_cboValue.TextChanged += (s, e) => OnValueChanged(EventArgs.Empty);
            // The caption is added after the box, so it is docked first and sits above it; the
            // height is the caption's 18 px plus the box plus 6 px.
            Controls.Add(m_cboValue);
            Controls.Add(m_lblCaption);
            Height = m_lblCaption.Height + m_cboValue.Height + 6;
        }

        public CCoversheetFieldControl Field { get; private set; }

        public bool IsVerifier
        {
            get { return m_bIsVerifier; }
            set
            {
                m_bIsVerifier = value;
                // Relies on Field, which the constructor guarantees is not null.
                m_lblCaption.Text = value ? Field.Name + " (again)" : Field.Name;
            }
        }

        public CUserModeControl VerifierPartner { get; set; }

        [Bindable(true)]
        public string Value
        {
            get { return m_cboValue.Text; }
            set { m_cboValue.Text = value ?? String.Empty; }
        }

        public object DataSource
        {
            get { return m_cboValue.DataSource; }
            set { m_cboValue.DataSource = value; }
        }

        public string DisplayMember
        {
            get { return m_cboValue.DisplayMember; }
            set { m_cboValue.DisplayMember = value; }
        }

        /// <summary>A verifier must repeat its partner's value exactly.</summary>
        public bool CanPrint()
        {
            // An exact, case-sensitive comparison; a verifier without a partner, and any
            // non-verifier, can always print.
            if (IsVerifier && VerifierPartner != null)
                return VerifierPartner.Value == Value;
            return true;
        }

        public void BeginInit()
        {
            // Suspends the box's repainting until EndInit, so the two calls must come in pairs.
            m_cboValue.BeginUpdate();
        }

        public void EndInit()
        {
            m_cboValue.EndUpdate();
        }

        protected virtual void OnValueChanged(EventArgs e)
        {
            ValueChanged?.Invoke(this, e);
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Value"));
        }
    }
}
