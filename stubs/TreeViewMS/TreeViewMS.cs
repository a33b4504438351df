// Stand-in for the TreeViewMS control: a TreeView whose SelectedNodes holds several nodes.
// A click selects one node; Ctrl+click adds or removes a node; Shift+click selects the nodes
// between the last clicked node and this one among its siblings. Selected nodes are highlighted.
using System.Collections;
using System.Drawing;
using System.Windows.Forms;

namespace TreeViewMS
{
    public class TreeViewMS : TreeView
    {
        private ArrayList m_coll = new ArrayList();
        private TreeNode m_lastNode;

        public ArrayList SelectedNodes
        {
            get { return m_coll; }
            set
            {
                RemovePaint();
                m_coll.Clear();
                if (value != null) m_coll.AddRange(value);
                PaintSelected();
            }
        }

        protected override void OnBeforeSelect(TreeViewCancelEventArgs e)
        {
            base.OnBeforeSelect(e);
            bool control = (ModifierKeys & Keys.Control) == Keys.Control;
            if (control && m_coll.Contains(e.Node))
            {
                e.Cancel = true;
                RemoveNode(e.Node);
            }
        }

        protected override void OnAfterSelect(TreeViewEventArgs e)
        {
            base.OnAfterSelect(e);
            bool control = (ModifierKeys & Keys.Control) == Keys.Control;
            bool shift = (ModifierKeys & Keys.Shift) == Keys.Shift;
            if (control)
            {
                if (!m_coll.Contains(e.Node)) m_coll.Add(e.Node);
            }
            else if (shift && m_lastNode != null && m_lastNode.Parent == e.Node.Parent && m_lastNode != e.Node)
            {
                int from = System.Math.Min(m_lastNode.Index, e.Node.Index);
                int to = System.Math.Max(m_lastNode.Index, e.Node.Index);
                TreeNodeCollection nodes = e.Node.Parent == null ? Nodes : e.Node.Parent.Nodes;
                for (int i = from; i <= to; i++)
                    if (!m_coll.Contains(nodes[i])) m_coll.Add(nodes[i]);
            }
            else
            {
                RemovePaint();
                m_coll.Clear();
                m_coll.Add(e.Node);
            }
            m_lastNode = e.Node;
            PaintSelected();
        }

        private void RemoveNode(TreeNode node)
        {
            m_coll.Remove(node);
            node.BackColor = BackColor;
            node.ForeColor = ForeColor;
        }

        private void PaintSelected()
        {
            foreach (TreeNode n in m_coll)
            {
                n.BackColor = SystemColors.Highlight;
                n.ForeColor = SystemColors.HighlightText;
            }
        }

        private void RemovePaint()
        {
            foreach (TreeNode n in m_coll)
            {
                n.BackColor = BackColor;
                n.ForeColor = ForeColor;
            }
        }
    }
}
