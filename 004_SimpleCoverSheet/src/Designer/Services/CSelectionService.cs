/*
 * Keeps the designer's selection as an ordered list whose first element is the primary selection.
 * SetSelectedComponents cleans the incoming collection and resolves Auto and Click into a concrete
 * mode from the modifier keys. It then builds the new selection on a copy of the current list and
 * hands it to Apply. Remove, for components leaving the designer, also goes through Apply. Apply
 * swaps the list in and raises SelectionChanging before the swap and SelectionChanged after it,
 * but only when the order or the content really differs.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;

namespace SimpleCoverSheet.Designer.Services
{
    /// <summary>
    /// The selected components of the designer. A plain selection replaces the old one; with Ctrl
    /// held it toggles the given components and with Shift it adds them.
    /// </summary>
    public class CSelectionService : ISelectionService
    {
        private readonly IDesignerHost m_Host;
        private readonly List<object> m_lstSelection = new List<object>();

        public event EventHandler SelectionChanging;
        public event EventHandler SelectionChanged;

        public CSelectionService(IDesignerHost host)
        {
            m_Host = host;
        }

        public object PrimarySelection
        {
            get { return m_lstSelection.Count > 0 ? m_lstSelection[0] : null; }
        }

        public int SelectionCount
        {
            get { return m_lstSelection.Count; }
        }

        public bool GetComponentSelected(object component)
        {
            return component != null && m_lstSelection.Contains(component);
        }

        public ICollection GetSelectedComponents()
        {
            // Returns a fresh array, so a caller that changes the result does not change the
            // selection.
            return m_lstSelection.ToArray();
        }

        public void SetSelectedComponents(ICollection components)
        {
            SetSelectedComponents(components, SelectionTypes.Auto);
        }

        public void SetSelectedComponents(ICollection components, SelectionTypes selectionType)
        {
            // Nulls and repeated components are dropped here. A null or empty collection gives an
            // empty list, which under Replace clears the selection.
            List<object> given = new List<object>();
            if (components != null)
                foreach (object component in components)
                    if (component != null && !given.Contains(component))
                        given.Add(component);

            // Ctrl turns the call into Toggle and Shift into Add. A click on one component that is
            // already selected only makes it primary, so the rest of a multi-selection is kept.
            // Anything else becomes Replace.
            if ((selectionType & (SelectionTypes.Auto | SelectionTypes.Click)) != 0)
            {
                Keys modifiers = CDesignerInput.ModifierKeys();
                if ((modifiers & Keys.Control) != 0)
                    selectionType = SelectionTypes.Toggle;
                else if ((modifiers & Keys.Shift) != 0)
                    selectionType = SelectionTypes.Add;
                else if ((selectionType & SelectionTypes.Click) != 0 && given.Count == 1 && m_lstSelection.Contains(given[0]))
                    selectionType = SelectionTypes.Primary;
                else
                    selectionType = SelectionTypes.Replace;
            }

            // Works on a copy so that Apply can compare the new list with the old one.
            List<object> selection = new List<object>(m_lstSelection);
            if ((selectionType & SelectionTypes.Replace) != 0)
            {
                selection = given;
            }
            else if ((selectionType & SelectionTypes.Remove) != 0)
            {
                selection.RemoveAll(given.Contains);
            }
            else if ((selectionType & SelectionTypes.Toggle) != 0)
            {
                // A component that is already selected is removed, and any other is inserted at
                // the front. For example, [A,B] toggled with [C,A] becomes [C,A,B] and then [C,B].
                foreach (object component in given)
                    if (!selection.Remove(component))
                        selection.Insert(0, component);
            }
            else
            {
                // Add and Primary: the given components come first, the first one is primary.
                selection.RemoveAll(given.Contains);
                // For example, [A,B,C] with C given becomes [C,A,B], so C is now primary.
                selection.InsertRange(0, given);
            }
            Apply(selection);
        }

        /// <summary>Takes a component that leaves the designer out of the selection.</summary>
        internal void Remove(IComponent component)
        {
            // A component that isn't selected changes nothing and raises no events.
            if (m_lstSelection.Contains(component))
            {
                List<object> selection = new List<object>(m_lstSelection);
                selection.Remove(component);
                Apply(selection);
            }
        }

        private void Apply(List<object> selection)
        {
            // Compares position by position by reference. A new order, such as a different
            // primary, counts as a change, while an identical list raises no events.
            bool same = selection.Count == m_lstSelection.Count;
            for (int i = 0; same && i < selection.Count; i++)
                same = selection[i] == m_lstSelection[i];
            if (same)
                return;

            // Raised before the list changes, so handlers still see the old selection.
            if (SelectionChanging != null)
                SelectionChanging(this, EventArgs.Empty);
            m_lstSelection.Clear();
            m_lstSelection.AddRange(selection);
            if (SelectionChanged != null)
                SelectionChanged(this, EventArgs.Empty);
        }
    }
}
