/*
 * Provides a modal editor for a coversheet template, shown as a tree of template elements.
 * Selecting a node fills the right panel with configuration controls for that element. The Up and
 * Down buttons and drag-and-drop reorder sibling nodes by swapping the template elements first and
 * then the tree nodes, and Group moves the selected sibling nodes under a new group node. Closing
 * with OK validates the template and serializes it to XML, asking for a file name when none is
 * set. Element lookups go through the template by node Text, and m_bHandleEvents mutes selection
 * handling while code rearranges nodes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using SimpleCoverSheetShared;

using SimpleCoverSheet.Configuration;
using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Templates;
using SimpleCoverSheet.Utils;

namespace SimpleCoverSheet.Forms
{
    public sealed class frmTemplateEditor : System.Windows.Forms.Form
    {
        /// <summary>
        /// Template being edited. Handlers look up its elements with TryGetValue(node.Text), so
        /// each node's text must equal its element's name. Most handlers dereference it, so it must
        /// be assigned before the user interacts with the form.
        /// </summary>
        CCoversheetTemplate m_cstTemplate;
        /// <summary>
        /// Current valid drop target during a drag. DragOver sets it, DragDrop consumes and clears
        /// it, and DrawNode reads it to paint the hot-track highlight.
        /// </summary>
        TreeNode m_tnNodeBeneath = null;

        /// <summary>
        /// Created on first use by the getter below, so no GDI objects exist until a node is
        /// actually owner-drawn.
        /// </summary>
        hotTrackNodeAppearance m_aprHotTrackAppearance = null;
        hotTrackNodeAppearance HotTrackNodeAppearance
        {
            get
            {
                if (m_aprHotTrackAppearance == null)
                {
                    m_aprHotTrackAppearance = new hotTrackNodeAppearance();
                }
                return m_aprHotTrackAppearance;
            }
        }

        selectedNodeAppearance m_aprSelectedNodeAppearance = null;
        selectedNodeAppearance SelectedNodeAppearance
        {
            get
            {
                if (m_aprSelectedNodeAppearance == null)
                {
                    m_aprSelectedNodeAppearance = new selectedNodeAppearance();
                }
                return m_aprSelectedNodeAppearance;
            }
        }

        /// <summary>
        /// Target path for saving. Empty or null makes SaveTemplate ask for a file with a dialog.
        /// </summary>
        string m_sFileName;

        #region Constructors

        /// <summary>
        /// Uses the first of the two icon files that exists beside the executable; if neither
        /// exists, the icon from the designer resources is kept.
        /// </summary>
        public frmTemplateEditor()
        {
            InitializeComponent();
            if (File.Exists(Application.StartupPath + "\\logocs.ico"))
            {
                this.Icon = new Icon(Application.StartupPath + "\\logocs.ico");
            }
            else if (File.Exists(Application.StartupPath + "\\Logo.ico"))
            {
                this.Icon = new Icon(Application.StartupPath + "\\Logo.ico");
            }

        }

        #endregion

        #region Events
        /// <summary>
        /// Swaps the selected node with its previous sibling; at the first position there is
        /// nothing to swap, so nothing happens.
        /// </summary>
        private void btnUp_Click(object sender, System.EventArgs e)
        {
            if (tvTemplateItems.SelectedNode != null && tvTemplateItems.SelectedNode.PrevNode != null)
            {
                this.SwapNodes(tvTemplateItems.SelectedNode, tvTemplateItems.SelectedNode.PrevNode);
            }
        }

        /// <summary>
        /// Mirror of btnUp_Click: swaps with the next sibling, doing nothing at the last position.
        /// </summary>
        private void btnDown_Click(object sender, System.EventArgs e)
        {
            if (tvTemplateItems.SelectedNode != null && tvTemplateItems.SelectedNode.NextNode != null)
            {
                this.SwapNodes(tvTemplateItems.SelectedNode, tvTemplateItems.SelectedNode.NextNode);
            }
        }
        
        /// <summary>
        /// Groups the multi-selected nodes under one new node, but only when they share a parent. A
        /// top-level node has no parent, so a selection in which no parent is found is rejected
        /// with the same error as a mixed-level one.
        /// </summary>
        private void btnGroup_Click(object sender, EventArgs e)
        {
            TreeNode tnParent = null, tnTempParent =null;
            bool bLevel = true;

            //Check whether all the nodes are on the same level.
            //perform this before proceeding to group.
            foreach (TreeNode tnNode in this.tvTemplateItems.SelectedNodes)
            {
                if (tnParent == null)
                {
                    tnParent = tnNode.Parent;
                    tnTempParent = tnParent; //set tmp parent
                }
                else if (tnParent != tnNode.Parent)
                {
                    bLevel = false; //set level to false
                }
            }

            if (bLevel == false || tnTempParent == null)
            {
                MessageBox.Show(Localizer.TemplateEditor_GroupError, COEMLocalizer.ApplicationCaption, MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            // Elements are collected by node text in the order of the selection collection.
            CTemplateElementCollection aTempCTemplateElementCollection = new CTemplateElementCollection();
            CTemplateElement tTempCTemplateElement = null;
            foreach (TreeNode tnNode in this.tvTemplateItems.SelectedNodes)
            {
                this.m_cstTemplate.TryGetValue(tnNode.Text,out tTempCTemplateElement);
                aTempCTemplateElementCollection.Add(tTempCTemplateElement);
            }
            try
            {
                // The model builds the group element. If it throws, the message is shown and the
                // tree is left unchanged.
                CTemplateElement group = this.m_cstTemplate.GroupTemplateElements(aTempCTemplateElementCollection);
                // Lookups elsewhere go by node Text, so the node takes the group element's name.
                TreeNode newNode = new TreeNode(group.Name);
                List<TreeNode> nodesToProcess = new List<TreeNode>();
                // The new group node is appended as the last child of the common parent.
                tnTempParent.Nodes.Add(newNode);

                this.tvTemplateItems.BeginUpdate();
                // Muted so that AfterSelect does not rebuild the edit panel for every intermediate
                // selection while nodes move.
                this.m_bHandleEvents = false;

                // Copied first so the loop below does not enumerate the selection collection while
                // nodes are being moved out from under it.
                foreach (TreeNode tnNode in this.tvTemplateItems.SelectedNodes)
                {
                    nodesToProcess.Add(tnNode);
                }

                foreach (TreeNode tnNode in nodesToProcess)
                {
                    // Index is read fresh on each pass because every removal shifts the indexes of
                    // the siblings after it.
                    tnTempParent.Nodes.RemoveAt(tnNode.Index);
                    newNode.Nodes.Add(tnNode);
                }
                this.m_bHandleEvents = true;
                this.tvTemplateItems.EndUpdate();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message);
            }
        }

        /// <summary>
        /// Selects the dragged node before starting the drag, because DragDrop swaps the selected
        /// node with the drop target.
        /// </summary>
        private void tvTemplateItems_ItemDrag(object sender, ItemDragEventArgs e)
        {
            // Set the drag node and initiate the DragDrop.
            TreeNode tnItem = e.Item as TreeNode;
            if (tnItem != null)
            {
                this.tvTemplateItems.SelectedNode = tnItem;
                this.tvTemplateItems.DoDragDrop(e.Item, DragDropEffects.Move);
            }
        }

        /// <summary>
        /// Clears the highlight on the target and swaps. If DragOver found no valid target, the
        /// drop does nothing.
        /// </summary>
        private void tvTemplateItems_DragDrop(object sender, DragEventArgs e)
        {
            if (m_tnNodeBeneath != null)
            {
                this.tvTemplateItems.Invalidate(m_tnNodeBeneath.Bounds);
                this.SwapNodes(tvTemplateItems.SelectedNode, m_tnNodeBeneath);
                // Drop the node onto the new location.
                m_tnNodeBeneath = null;
            }
        }

        /// <summary>
        /// Only a sibling of the dragged node, other than itself, counts as a target, so every drop
        /// is a swap within one parent. The event gives screen coordinates, hence PointToClient
        /// before GetNodeAt.
        /// </summary>
        private void tvTemplateItems_DragOver(object sender, DragEventArgs e)
        {
            //Check whether the node is being dragged within the same TreeView.
            TreeNode tnNode = e.Data.GetData(typeof(TreeNode)) as TreeNode;
            TreeNode tnNodeBeneath = null;

            if (tnNode != null && tnNode.TreeView == this.tvTemplateItems)
            {
                tnNodeBeneath = this.tvTemplateItems.GetNodeAt(this.tvTemplateItems.PointToClient(new Point(e.X, e.Y)));

                if (tnNodeBeneath != null)
                {
                    if (tnNode == tnNodeBeneath || tnNodeBeneath.Parent != tnNode.Parent)
                    {
                        // Do not allow drop nodes on top.
                        //Do not allow drop nodes top of its siblings and not possible to swap.
                        tnNodeBeneath = null;
                    }
                }

            }

            // Repaints only when the target changes: the old target's bounds lose the highlight
            // and the new target's bounds gain it through DrawNode.
            if (tnNodeBeneath != m_tnNodeBeneath)
            {
                if (m_tnNodeBeneath != null) //Invalidate the rectangle of the last invalid node.
                {
                    this.tvTemplateItems.Invalidate(m_tnNodeBeneath.Bounds);
                }
                if (tnNodeBeneath != null) //Invalidate the rectangle of the new node beneath.
                {
                    this.tvTemplateItems.Invalidate(tnNodeBeneath.Bounds);
                }

                m_tnNodeBeneath = tnNodeBeneath;
            }

            if (tnNodeBeneath == null)
            {
                // Cursor should be the default cursor, because you cannot drag a node over the TreeView.                
                e.Effect = DragDropEffects.None;
            }
            else
            {
                // Set the drop effect to highlight the node beneath, and allow the drop operation.
                e.Effect = DragDropEffects.Move;
            }
        }

        /// <summary>
        /// In OwnerDrawText mode, the selected look takes precedence over the hot-track look. Any
        /// other node, and every node in other draw modes, is drawn by the control itself.
        /// </summary>
        private void tvTemplateItems_DrawNode(object sender, DrawTreeNodeEventArgs e)
        {
            if (tvTemplateItems.DrawMode == TreeViewDrawMode.OwnerDrawText)
            {
                if ((e.State & TreeNodeStates.Selected) != 0)
                {
                    DrawNode(e, SelectedNodeAppearance);
                }
                else if (e.Node == m_tnNodeBeneath)
                {
                    DrawNode(e, HotTrackNodeAppearance);
                }
                else
                {
                    e.DrawDefault = true;
                }
            }
            else
            {
                e.DrawDefault = true;
            }
        }
        /// <summary>
        /// False while code rearranges the tree; AfterSelect returns at once while it is false.
        /// </summary>
        private bool m_bHandleEvents = true;
        /// <summary>
        /// Rebuilds the edit panel for the selected element. The root element gets one control
        /// built from the whole template; any other element gets one control per wizard header,
        /// stacked top to bottom.
        /// </summary>
        private void tvTemplateItems_AfterSelect(object sender, TreeViewEventArgs e)
        {
            if (!m_bHandleEvents)
            {
                return;
            }
            // Runs before the null check so that both buttons are disabled when the selection is
            // cleared.
            this.SetStateOfUpDownButtons(e.Node);

            if (e.Node == null)
            {
                return;
            }

            CTemplateElement element = null;
            // A node whose text matches no element leaves the panel showing whatever it showed
            // before.
            if (!string.IsNullOrEmpty(e.Node.Text) && this.m_cstTemplate.TryGetValue(e.Node.Text, out element))
            {
                this.pnlEditControls.Controls.Clear();

                int iTopDistance = 0;
                if (element != m_cstTemplate.CoversheetTemplateElement)
                {
                    foreach (CWizardPageHeader pgHeader in element.WizardHeaders)
                    {
                        AddConfigControl(new CWizardPageConfigControl(pgHeader), ref iTopDistance);
                    }
                }
                else
                {
                    AddConfigControl(new CWizardPageConfigControl(m_cstTemplate), ref iTopDistance);
                }
            }
        }
        /// <summary>
        /// Clearing FileName makes SaveTemplate prompt for a new path. Setting DialogResult closes
        /// the modal form, which runs FormClosing.
        /// </summary>
        private void btnSaveAs_Click(object sender, EventArgs e)
        {
            this.FileName = string.Empty;
            this.DialogResult = DialogResult.OK;
        }
        /// <summary>
        /// Only an OK close validates and saves; a failure in either step cancels the close so the
        /// dialog stays open. A Cancel close saves nothing.
        /// </summary>
        private void frmTemplateEditor_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (this.DialogResult == DialogResult.OK)
            {
                e.Cancel = !ValidateTemplate();
                if (!e.Cancel)
                {
                    e.Cancel = !SaveTemplate();
                }
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// The tree is rebuilt only when a different template reference is assigned; assigning null
        /// empties the tree.
        /// </summary>
        public CCoversheetTemplate Template
        {
            get
            {
                return m_cstTemplate;
            }
            set
            {
                if (m_cstTemplate != value)
                {
                    m_cstTemplate = value;
                    InitializeTemplateItemsTreeview(value);
                }
            }
        }

        /// <summary>
        /// The Save As button is enabled only while a file name is set, since without one an OK
        /// save already prompts for a path.
        /// </summary>
        public string FileName
        {
            get
            {
                return m_sFileName;
            }
            set
            {
                if (m_sFileName != value)
                {
                    m_sFileName = value;
                    this.btnSaveAs.Enabled = !string.IsNullOrEmpty(m_sFileName);
                }
            }
        }
        #endregion

        #region Public Methods

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Builds the whole tree in one recursive pass from the template's root element.
        /// </summary>
        private void InitializeTemplateItemsTreeview(CCoversheetTemplate template)
        {
            this.tvTemplateItems.Nodes.Clear();

            if (template != null)
            {
                this.tvTemplateItems.Nodes.Add(CreateNodeFromTemplateElement(template.CoversheetTemplateElement));
            }
        }

        /// <summary>
        /// Recursively mirrors the element hierarchy. The image key is the component type's string,
        /// or "Default" when there is none. An image is added only for a key that is not yet
        /// present, so the first element built for a type decides the icon that every later element
        /// of that type shows.
        /// </summary>
        private TreeNode CreateNodeFromTemplateElement(CTemplateElement templateElement)
        {
            if (templateElement == null)
            {
                throw new ArgumentNullException("templateElement");
            }

            TreeNode retVal = new TreeNode(templateElement.Name);
            string sImageKey = "Default";

            //Image requirements
            if (templateElement.ComponentType != null)
            {
                sImageKey = templateElement.ComponentType.ToString();
            }

            if (tvTemplateItems.ImageList == null) tvTemplateItems.ImageList = new ImageList();

            if (!tvTemplateItems.ImageList.Images.ContainsKey(sImageKey))
            {
                tvTemplateItems.ImageList.Images.Add(sImageKey, templateElement.TypeImage);
            }

            retVal.ImageKey = retVal.SelectedImageKey = sImageKey;

            //Node creation.
            if (templateElement.ChildElements != null)
            {
                for (int i = 0; i < templateElement.ChildElements.Count; i++)
                {
                    retVal.Nodes.Add(CreateNodeFromTemplateElement(templateElement.ChildElements[i]));
                }
            }

            // Return node.
            return retVal;
        }

        /// <summary>
        /// The root node has no parent and cannot move. Example: among three siblings, the first
        /// can only go down, the middle can go both ways, and the last can only go up; an only
        /// child can go neither way.
        /// </summary>
        private void SetStateOfUpDownButtons(TreeNode selectedNode)
        {
            //Set the properties of up and down buttons.
            bool bUpEnabled = false;
            bool bDownEnabled = false;

            if (selectedNode != null && selectedNode.Parent != null)
            {
                if (selectedNode.PrevNode != null)
                {
                    bUpEnabled = true;
                }
                if (selectedNode.NextNode != null)
                {
                    bDownEnabled = true;
                }
            }
            this.btnUp.Enabled = bUpEnabled;
            this.btnDown.Enabled = bDownEnabled;
        }

        /// <summary>
        /// Stacks controls vertically with a 5 px gap. Example: topDistance 0 and a control 100 px
        /// high puts the control at y=5 and leaves topDistance at 105, so the next control goes at
        /// y=110.
        /// </summary>
        private void AddConfigControl(CWizardPageConfigControl configControl, ref int topDistance)
        {
            topDistance += 5;
            configControl.Width = this.pnlEditControls.Width - 25;
            configControl.Location = new System.Drawing.Point(5, topDistance);
            this.pnlEditControls.Controls.Add(configControl);
            topDistance += configControl.Height;
        }
        /// <summary>
        /// On success the chosen path is stored in FileName, so later saves reuse it without
        /// prompting. Any serialization error is reported and false is returned, which keeps the
        /// form open.
        /// </summary>
        private bool SaveTemplate()
        {
            string fileName = FileName;


            try
            {
                if (string.IsNullOrEmpty(fileName))
                {
                    if (!GetFileName(ref fileName))// SHOW File Dialog.
                    {
                        return false;
                    }
                }

                SerializeUtility.SerializeXML<CCoversheetTemplate>(fileName, m_cstTemplate);

                FileName = fileName;

                return true;
            }
            catch (Exception exp)
            {
                ExceptionProcessor.Process(new ApplicationException(string.Format(Localizer.Error_IOErrorOccured, fileName), exp));
            }

            return false;
        }
        /// <summary>
        /// Returns true with fileName set for any dialog result other than Cancel. On cancel or
        /// error, fileName is left unchanged and false is returned.
        /// </summary>
        private bool GetFileName(ref string fileName)
        {
            try
            {
                SaveFileDialog sfd = new SaveFileDialog();
                // Builds "{0}(*.*)|*.*|{1}(*.cst)|*.cst"; FilterIndex is 1-based, so 2 preselects
                // the template-file entry.
                sfd.Filter = string.Format("{0}(*.*)|*.*|{1}(*{2})|*{2}", Localizer.Common_Message_AllFiles, Localizer.Common_Message_TemplateFiles, ".cst");
                sfd.FilterIndex = 2;
                sfd.RestoreDirectory = true;
                sfd.InitialDirectory = CConfiguration.Instance.TemplatesFolder;
                sfd.OverwritePrompt = true;
                sfd.CheckPathExists = true;

                if (sfd.ShowDialog() != DialogResult.Cancel)
                {
                    fileName = sfd.FileName;

                    return true;
                }
            }
            catch (Exception exp)
            {
                ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, exp));
            }

            return false;
        }
        /// <summary>
        /// Swaps in the model first. If either lookup fails or the model swap throws, the tree is
        /// left as it was, so the view never shows an order the model does not have.
        /// </summary>
        private void SwapNodes(TreeNode node1, TreeNode node2)
        {
            if (node1 == null || node2 == null || node1 == node2)
            {
                return;
            }

            CTemplateElement element1 = null;
            CTemplateElement element2 = null;

            if (!m_cstTemplate.TryGetValue(node1.Text, out element1) ||
                !m_cstTemplate.TryGetValue(node2.Text, out element2))
            {
                return;
            }

            // Swap the elements
            try
            {
                m_cstTemplate.SwapTemplateElements(element1, element2);
            }
            catch (Exception exp)
            {
                ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, exp));
                return;
            }

            bool bTempHandleEvents = m_bHandleEvents;

            this.tvTemplateItems.BeginUpdate();

            try
            {
                m_bHandleEvents = false;

                // Swap the nodes
                TreeNode oParentNode = node1.Parent;
                TreeNode oSelectedNode = this.tvTemplateItems.SelectedNode;

                // Example with siblings A,B,C,D, node1=B and node2=D: RemoveAt(1) gives A,C,D and
                // Insert(3,B) gives A,C,D,B; D is now at index 2, not 1, so it is moved to index
                // 1, giving A,D,C,B. For adjacent nodes the first move already completes the swap,
                // and the check skips the second.
                if (oParentNode != null)
                {
                    int index1 = node1.Index;
                    int index2 = node2.Index;

                    oParentNode.Nodes.RemoveAt(index1);
                    oParentNode.Nodes.Insert(index2, node1);

                    if (node2.Index != index1)
                    {
                        oParentNode.Nodes.RemoveAt(node2.Index);
                        oParentNode.Nodes.Insert(index1, node2);
                    }
                }

                // Reset selection.
                this.tvTemplateItems.SelectedNode = oSelectedNode;
                SetStateOfUpDownButtons(this.tvTemplateItems.SelectedNode);
            }
            catch (Exception exp)
            {
                ExceptionProcessor.Process(new ApplicationException("Could not swap nodes.", exp));
            }
            finally
            {
                // Restores the earlier value rather than forcing true, so a caller that had
                // already muted events keeps them muted.
                m_bHandleEvents = bTempHandleEvents;
                this.tvTemplateItems.EndUpdate();
            }
        }

        /// <summary>
        /// Fills the node's bounds with the appearance's brush, then draws the text in white in
        /// bounds widened by 2 px on each side; the other pens and colors of the appearance are not
        /// used here.
        /// </summary>
        private void DrawNode(DrawTreeNodeEventArgs e, NodeAppearance appearance)
        {
            e.Graphics.FillRectangle(appearance.BackgroundBrush, e.Bounds);

            Font font = e.Node.NodeFont ?? this.tvTemplateItems.Font;
            e.Graphics.DrawString(e.Node.Text, font, Brushes.White, Rectangle.Inflate(e.Bounds, 2, 0));
        }
        /// <summary>
        /// Only the template name is checked. When it is empty, the root node is selected, which
        /// through AfterSelect shows the root's configuration control, and a warning is shown.
        /// </summary>
        private bool ValidateTemplate()
        {
            bool retVal = false;

            try
            {
                if (string.IsNullOrEmpty( m_cstTemplate.Name))
                {
                    this.tvTemplateItems.SelectedNode = this.tvTemplateItems.Nodes[0];
                    MessageBox.Show(Localizer.TemplateEditor_PleaseEnterANameForTheTemplate,Localizer.ApplicationCaption, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                else
                {
                    retVal = true;
                }
            }
            catch (Exception ex)
            {
                ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
            }
            return retVal;
        }
        #endregion

        #region Windows Form Designer generated code

        /// <summary>
        /// Holds designer-created components; Dispose releases it.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.SplitContainer splMainContainer;
        private System.Windows.Forms.Panel pnlEditControls;
        private System.Windows.Forms.Button btnSaveAs;
        private System.Windows.Forms.Button btnDown;
        private System.Windows.Forms.Button btnUp;
        private System.Windows.Forms.Button btnUngroup;
        private System.Windows.Forms.Button btnGroup;
        private TreeViewMS.TreeViewMS tvTemplateItems;

        /// <summary>
        /// Applies layout and text from the form's resources and wires the tree and button events.
        /// btnOk carries DialogResult.OK, so clicking it closes the form through the FormClosing
        /// save path.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmTemplateEditor));
            this.splMainContainer = new System.Windows.Forms.SplitContainer();
            this.tvTemplateItems = new TreeViewMS.TreeViewMS();
            this.btnUngroup = new System.Windows.Forms.Button();
            this.btnGroup = new System.Windows.Forms.Button();
            this.btnDown = new System.Windows.Forms.Button();
            this.btnUp = new System.Windows.Forms.Button();
            this.btnSaveAs = new System.Windows.Forms.Button();
            this.pnlEditControls = new System.Windows.Forms.Panel();
            this.btnOk = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.splMainContainer.Panel1.SuspendLayout();
            this.splMainContainer.Panel2.SuspendLayout();
            this.splMainContainer.SuspendLayout();
            this.SuspendLayout();
            // 
            // splMainContainer
            // 
            resources.ApplyResources(this.splMainContainer, "splMainContainer");
            this.splMainContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.splMainContainer.Name = "splMainContainer";
            // 
            // splMainContainer.Panel1
            // 
            this.splMainContainer.Panel1.Controls.Add(this.tvTemplateItems);
            this.splMainContainer.Panel1.Controls.Add(this.btnUngroup);
            this.splMainContainer.Panel1.Controls.Add(this.btnGroup);
            this.splMainContainer.Panel1.Controls.Add(this.btnDown);
            this.splMainContainer.Panel1.Controls.Add(this.btnUp);
            // 
            // splMainContainer.Panel2
            // 
            this.splMainContainer.Panel2.Controls.Add(this.btnSaveAs);
            this.splMainContainer.Panel2.Controls.Add(this.pnlEditControls);
            this.splMainContainer.Panel2.Controls.Add(this.btnOk);
            this.splMainContainer.Panel2.Controls.Add(this.btnCancel);
            // 
            // tvTemplateItems
            // 
            resources.ApplyResources(this.tvTemplateItems, "tvTemplateItems");
            this.tvTemplateItems.Name = "tvTemplateItems";
            this.tvTemplateItems.SelectedNodes = ((System.Collections.ArrayList)(resources.GetObject("tvTemplateItems.SelectedNodes")));
            this.tvTemplateItems.DrawNode += new System.Windows.Forms.DrawTreeNodeEventHandler(this.tvTemplateItems_DrawNode);
            this.tvTemplateItems.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.tvTemplateItems_AfterSelect);
            this.tvTemplateItems.ItemDrag += new System.Windows.Forms.ItemDragEventHandler(this.tvTemplateItems_ItemDrag);
            this.tvTemplateItems.DragOver += new System.Windows.Forms.DragEventHandler(this.tvTemplateItems_DragOver);
            this.tvTemplateItems.DragDrop += new System.Windows.Forms.DragEventHandler(this.tvTemplateItems_DragDrop);
            // 
            // btnUngroup
            // 
            resources.ApplyResources(this.btnUngroup, "btnUngroup");
            this.btnUngroup.Name = "btnUngroup";
            this.btnUngroup.UseVisualStyleBackColor = true;
            // 
            // btnGroup
            // 
            resources.ApplyResources(this.btnGroup, "btnGroup");
            this.btnGroup.Name = "btnGroup";
            this.btnGroup.UseVisualStyleBackColor = true;
            this.btnGroup.Click += new System.EventHandler(this.btnGroup_Click);
            // 
            // btnDown
            // 
            resources.ApplyResources(this.btnDown, "btnDown");
            this.btnDown.Name = "btnDown";
            this.btnDown.UseVisualStyleBackColor = true;
            this.btnDown.Click += new System.EventHandler(this.btnDown_Click);
            // 
            // btnUp
            // 
            resources.ApplyResources(this.btnUp, "btnUp");
            this.btnUp.Name = "btnUp";
            this.btnUp.UseVisualStyleBackColor = true;
            this.btnUp.Click += new System.EventHandler(this.btnUp_Click);
            // 
            // btnSaveAs
            // 
            resources.ApplyResources(this.btnSaveAs, "btnSaveAs");
            this.btnSaveAs.Name = "btnSaveAs";
            this.btnSaveAs.UseVisualStyleBackColor = true;
            this.btnSaveAs.Click += new System.EventHandler(this.btnSaveAs_Click);
            // 
            // pnlEditControls
            // 
            resources.ApplyResources(this.pnlEditControls, "pnlEditControls");
            this.pnlEditControls.Name = "pnlEditControls";
            // 
            // btnOk
            // 
            resources.ApplyResources(this.btnOk, "btnOk");
            this.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOk.Name = "btnOk";
            this.btnOk.UseVisualStyleBackColor = true;
            // 
            // btnCancel
            // 
            resources.ApplyResources(this.btnCancel, "btnCancel");
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            // 
            // frmTemplateEditor
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.Controls.Add(this.splMainContainer);
            this.DoubleBuffered = true;
            this.Name = "frmTemplateEditor";
            this.ShowInTaskbar = false;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmTemplateEditor_FormClosing);
            this.splMainContainer.Panel1.ResumeLayout(false);
            this.splMainContainer.Panel2.ResumeLayout(false);
            this.splMainContainer.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        #region inner classes

        /// <summary>
        /// Colors, pens and a brush for owner-drawn nodes. Each subclass creates its GDI objects in
        /// its constructor and frees them in Dispose.
        /// </summary>
        private abstract class NodeAppearance : IDisposable
        {
            public abstract Color BackColor { get;}
            public abstract Color ForeColor {get;}
            public abstract Pen TextPen { get; }
            public abstract Pen BorderPen { get;}
            public abstract Brush BackgroundBrush { get;}
            public abstract void Dispose();
        }
        /// <summary>
        /// Appearance for the current drop target. It creates no border pen, so BorderPen returns
        /// null.
        /// </summary>
        private class hotTrackNodeAppearance : NodeAppearance 
        {
            #region member variables
            private Color m_clrBackColor;
            private Color m_clrForeColor;
            private Pen m_penTextPen;
            private Pen m_penBorderPen;
            private Brush m_brBackgroundBrush;

            #endregion

            #region Properties
            public override Color BackColor 
            {
                get
                {
                    return m_clrBackColor;
                }
            }
            public override Color ForeColor 
            {
                get
                {
                    return m_clrForeColor;
                }
            }

            public override Pen TextPen 
            {
                get
                {
                    return m_penTextPen;
                }
            }

            public override Pen BorderPen 
            {
                get
                {
                    return m_penBorderPen;
                }
            }

            public override Brush BackgroundBrush 
            {
                get
                {
                    return m_brBackgroundBrush;
                }
            }
            #endregion

            /// <summary>
            /// Uses the system hot-track color for the background and the highlight-text color for
            /// text.
            /// </summary>
            public hotTrackNodeAppearance()
            {
                m_clrBackColor = SystemColors.HotTrack;
                m_clrForeColor = SystemColors.HighlightText;

                m_penTextPen = new Pen(m_clrForeColor, 1);
                m_brBackgroundBrush = new SolidBrush(m_clrBackColor);
            }

            #region implemented IDisposable

            /// <summary>
            /// The border pen is checked for null because this appearance never creates one.
            /// </summary>
            public override void Dispose()
            {
                if (m_penBorderPen != null)
                {
                    m_penBorderPen.Dispose();
                }
                m_penTextPen.Dispose();
                m_brBackgroundBrush.Dispose();
            }
            #endregion
        }
        /// <summary>
        /// Appearance for selected nodes, which also carries a dotted border pen.
        /// </summary>
        private class selectedNodeAppearance : NodeAppearance
        {
            #region member variables
            private Color m_clrBackColor;
            private Color m_clrForeColor;
            private Pen m_penTextPen;
            private Pen m_penBorderPen;
            private Brush m_brBackgroundBrush;

            #endregion

            #region Properties
            public override Color BackColor 
            {
                get
                {
                    return m_clrBackColor;
                }
            }
            public override Color ForeColor 
            {
                get
                {
                    return m_clrForeColor;
                }
            }

            public override Pen TextPen 
            {
                get
                {
                    return m_penTextPen;
                }
            }

            public override Pen BorderPen 
            {
                get
                {
                    return m_penBorderPen;
                }
            }

            public override Brush BackgroundBrush 
            {
                get
                {
                    return m_brBackgroundBrush;
                }
            }
            #endregion

            /// <summary>
            /// Uses the system highlight colors, with a one-pixel dotted pen in the active-border
            /// color.
            /// </summary>
            public selectedNodeAppearance()
            {
                m_clrBackColor = SystemColors.Highlight;
                m_clrForeColor = SystemColors.HighlightText;
                m_penBorderPen = new Pen(SystemColors.ActiveBorder, 1);
                m_penBorderPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot;
                m_penTextPen = new Pen(m_clrForeColor, 1);
                m_brBackgroundBrush = new SolidBrush(m_clrBackColor);
            }

            #region implemented IDisposable

            public override void Dispose()
            {
                m_penBorderPen.Dispose();
                m_penTextPen.Dispose();
                m_brBackgroundBrush.Dispose();
            }
            #endregion
        }
        #endregion

    }
}
