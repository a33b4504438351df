/*
 * Hosts a visual editor for a coversheet. It is a split container with the toolbox in the left
 * pane and, in the right pane, a design surface with rulers where a CCoversheet and its child
 * controls are arranged through a designer host and its services. SetCoversheetData installs a
 * sheet: it builds a CDefaultDesignerHost and a command set, subscribes to selection,
 * component-change and overlay key events, and docks a selection overlay control over the document
 * panel. SetUserMode and CloseCoversheet take those links down again. Presses on the overlay
 * become selection, rubber-band selection, dragging or, when a toolbox item is armed, creation of
 * a new component sized to the dragged rectangle. Added controls are hooked so their moves and
 * resizes pass through grid snapping, and sheets load from and save to binary or XML files.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Design;
using System.Diagnostics;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Windows.Forms;
using System.Windows.Forms.Design;

using SimpleCoversheet;
using SimpleCoversheet.ControlsDesigners;
using SimpleCoversheet.Controls;
using SimpleCoversheet.Controls.Toolbox;
using SimpleCoverSheet.Utils;
using SimpleCoverSheet.Localization;
using SimpleCoverSheet.Configuration;
using SimpleCoverSheet.Designer.Services;

namespace SimpleCoverSheet.Designer
{
    /// <summary>
    /// Designer's host control component.
    /// </summary>
    public class CDesignerHostControl : SplitContainer, IServiceProvider, INotifyPropertyChanged
    {
        //----------------Private fields-------------------------------------
        private WorkMode m_wmCurrentWorkMode;
        /// <summary>
        /// Overlay control that draws selection frames and raises the selection and context-menu
        /// events handled below. InitializeOverlay sets it from the host's
        /// ISelectionUIOverlayService. It stays null until a sheet has been put into design mode,
        /// which is why RedrawSelectionRectangleIfRequired checks it before invalidating.
        /// </summary>
        private CSelectionUIOverlay m_SelectionOverlay = null;
        /// <summary>
        /// The sheet being edited, or null when no sheet is open. The CoverSheet property returns
        /// this same field, so both names refer to one object throughout the class.
        /// </summary>
        private CCoversheet pnlList = null; ///Represents panel for designing action
        /// <summary>
        /// Rebuilt for every new designer host in SetDesignMode. Right after construction its
        /// clipboard command status is refreshed.
        /// </summary>
        private CDesignerCommandSet m_dcsCommandSet; //set of designer's commands

        /// <summary>
        /// True only while a toolbox item's CreateComponents call runs in CreateNewComponent. The
        /// ComponentAdded handler reads it to decide whether the new control takes the rubber-band
        /// rectangle as its location and size.
        /// </summary>
        private bool m_bCreatingComponent = false; ///This fileld determines does some designer's component is creating

        /// <summary>
        /// Set and cleared by Toolbox_SelectedItemChanged as a toolbox item is selected or
        /// deselected. While it is true, a press on the overlay draws a rectangle for a new control
        /// instead of selecting existing ones.
        /// </summary>
        private bool m_bControlAddingState = false; ///Indicates is some component is selected in the toolbox and ready for adding onto Coversheet

        /// <summary>
        /// Designer host for the current sheet. It is replaced on each SetDesignMode call and set
        /// to null when the sheet is cleared, after which GetService returns null.
        /// </summary>
        private CDefaultDesignerHost m_DesignerHost = null;
       
        private Padding m_pdngMainPanelPadding = new Padding(15, 15, 15, 15); ///Padding in which the coversheetPanel should be placed on the CDesignSurfaceControl

        private Color m_clrPanelBackColor = SystemColors.Window; //Default backcolor in CDesignSurfaceControl
        
        /// <summary>
        /// Created in InitializeComponent and docked into Panel2. Its DocumentHostPanel holds both
        /// the sheet and the selection overlay.
        /// </summary>
        private CDesignSurfaceControl m_dscDesignSurface = null; //panel with rulers and design panel

        private int m_iSystemMouseDelta = SystemInformation.MouseWheelScrollDelta; //set mouse delta

        private Padding m_pdngPanelsPadding = new Padding(5, 5, 5, 5); ///Padding that determines interval between panes and tabcontrol

        private Point m_ptAutoScrollPosition = new Point(); ///Keep last auto-scroll position

        /// <summary>
        /// Last item reported by the toolbox service. Toolbox_SelectedItemChanged refreshes it, and
        /// SelectedToolboxItem exposes it.
        /// </summary>
        private System.Drawing.Design.ToolboxItem m_tbiSelectedTolboxItem = null;

        //----------------Properties-----------------------------------------
        /// <summary>
        /// Get or set fill order for fields
        /// </summary>
        public FillOrder FillOrder
        {
            get { return pnlList.FillOrder; }
            set 
            { 
                // The value is written to two places: the sheet and the static
                // CFillOrder.FillOrder, so code that reads either one sees the same order. Both
                // the getter and the setter dereference pnlList, so they need an open sheet.
                pnlList.FillOrder = value;
                CFillOrder.FillOrder = value;
            }
        }


        /// <summary>
        /// Gets list of components onto Coversheet
        /// </summary>
        public IList Components
        {
            get
            {
                // A new list is built on each call from the host container, keeping only
                // IComponent items. Sorting or changing it does not reorder the container.
                List<IComponent> lstComponents = new List<IComponent>();
                foreach (object obj in m_DesignerHost.Container.Components)
                {
                    if (obj is IComponent)
                        lstComponents.Add(obj as IComponent);
                }

                ///Sort collection
                lstComponents.Sort(new Comparison<IComponent>((cmpnt1, cmpnt2) =>
                    {
                        // A component without a site has no name to compare. For such a pair the
                        // comparison returns -1 instead of comparing names.
                        if  ((cmpnt1.Site==null)||(cmpnt2.Site==null))
                            return -1;

                        // Sited components are ordered by Site.Name with current-culture
                        // comparison. For "Field10" and "Field2" the character '1' sorts before
                        // '2', so Field10 comes first; names are not compared as numbers.
                        return StringComparer.CurrentCulture.Compare(cmpnt1.Site.Name, cmpnt2.Site.Name);
                    }));

                return lstComponents;
            }
        }
                
        /// <summary>
        /// Gets does designer host component is in adding control state
        /// </summary>
        public bool ControlAddingState
        {
            get { return m_bControlAddingState; }
        }

        /// <summary>
        /// Gets special control that contains all other user controls(for designing)
        /// </summary>
        public CCoversheet CoverSheet
        {
            get { return pnlList; }
        }

        /// <summary>
        /// Gets current work mode
        /// </summary>
        public WorkMode CoversheetMode
        {
            get { return m_wmCurrentWorkMode; }
        }
        
        /// <summary>
        /// Gets currently selected toolbox item
        /// </summary>
        public ToolboxItem SelectedToolboxItem
        {
            get { return m_tbiSelectedTolboxItem; }
        }

        //----------------Constructor, destructor----------------------------
        
        /// <summary>
        /// Create new instance of CDesignerHostControl class
        /// </summary>
        public CDesignerHostControl()
        {
            InitializeComponent();

            // The splitter position starts from the stored toolbox width, and
            // CDesignerHostControl_SplitterMoved writes it back on every move. The width therefore
            // carries over between instances through CConfiguration.
            this.SplitterDistance = CConfiguration.Instance.ToolboxAreaWidth;
        }
        
        //----------------Methods---------------------------------------------


        /// <summary>
        /// Set work mode of designer host
        /// </summary>
        /// <param name="workMode">Work mode to set</param>
        public void SetMode(WorkMode workMode)
        {
            // Nothing happens and no event fires when the requested mode equals the current one.
            // Otherwise WorkModeChanging fires before the switch. WorkModeChanged fires only after
            // m_wmCurrentWorkMode is updated, so its handlers read the new mode.
            if (m_wmCurrentWorkMode != workMode)
            {
                if (WorkModeChanging != null)
                    WorkModeChanging(this, EventArgs.Empty);

                // Any value other than DesignMode is handled as user mode.
                if (workMode == WorkMode.DesignMode)
                {
                    SetDesignMode(pnlList);
                }
                else
                {
                    SetUserMode();
                }
                m_wmCurrentWorkMode = workMode;

                if (WorkModeChanged != null)
                    WorkModeChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Create new component onto the host
        /// </summary>
        public void CreateNewComponent(Rectangle controlRectangle)
        {
            // Creates the component for whichever item the toolbox service reports as selected.
            // Placement reaches the new control through the overlay tracker's CreatedRectangle,
            // which svcComponentChangeService_ComponentAdded reads while m_bCreatingComponent is
            // true.
            IToolboxService tbx = m_DesignerHost.GetService(typeof(IToolboxService)) as IToolboxService;

            // Without a toolbox service the method returns before ReorderIterationNumbers runs.
            if (tbx == null)
                return;

            ToolboxItem ctrlToCreate = tbx.GetSelectedToolboxItem();
            if (ctrlToCreate != null)
            {               
 
                IntPtr ActiveParentFormHWND;
                
                //get handle of active parent form if any
                if (this.ParentForm != null)
                    ActiveParentFormHWND = this.ParentForm.Handle;
                else
                    ActiveParentFormHWND = IntPtr.Zero;

                // The flag is raised just around CreateComponents so that ComponentAdded handlers
                // running during that call can see it. The finally block clears it and tells the
                // toolbox the item was used, even when creation throws.
                try
                {
                    //set creation state
                    m_bCreatingComponent = true;

                    ctrlToCreate.CreateComponents(m_DesignerHost);
                }
                finally
                {
                    tbxToolbox.ToolboxItemUsed();
                    m_bCreatingComponent = false;
                }
            }
           
           // Iteration numbers are reordered after every call that gets past the service check,
           // including calls where no toolbox item was selected.
           pnlList.ReorderIterationNumbers();
        }
       
        /// <summary>
        /// Destroy indicated component and all other component's referensens on it.
        /// Used by the componend itself.
        /// </summary>
        /// <param name="componentToDestroy">Component to destroy</param>       
        public void DestroyComponent(IComponent componentToDestroy)
        {
            // The null check comes first so that a null argument is reported with the localized
            // message before the host is involved.
            if (componentToDestroy == null)
                throw new ArgumentNullException(string.Format(Localizer.Error_InputParameterCouldNotBeNull, "componentToDestroy"));

            m_DesignerHost.DestroyComponent(componentToDestroy);

            // The overlay is invalidated so the selection frame of the destroyed component is no
            // longer drawn.
            RedrawSelectionRectangleIfRequired();
        }

        /// <summary>
        /// Set loaded coversheet data 
        /// </summary>
        /// <param name="coversheet">coversheet to set</param>
        public void SetCoversheetData(CCoversheet coversheet)
        {
            // A null sheet means close. The current sheet is removed from Panel2 and disposed, the
            // design surface loses its panel, and the designer host is dropped, so GetService
            // returns null afterwards.
            if (coversheet == null)
            {
                if (pnlList != null)
                {
                    this.Panel2.Controls.Remove(pnlList);
                    pnlList.Dispose();
                    pnlList = null;
                }
                m_dscDesignSurface.DesignPanel = null;
                m_DesignerHost = null;        
                return;
            }

            // pnlList is assigned before SetDesignMode because that method checks CoverSheet,
            // which reads this field. InitializeCoverSheetPanel hides the panel while it places it
            // on the surface, and the panel is shown only after that setup.
            pnlList = coversheet;
            SetDesignMode(pnlList);
            InitializeCoverSheetPanel();
            pnlList.Visible = true;
        }

        
        /// <summary>
        /// Follows the same steps as the one-argument overload. The only difference is that
        /// templateInit is passed through SetDesignMode to the CDefaultDesignerHost constructor.
        /// </summary>
        public void SetCoversheetData(CCoversheet coversheet, bool templateInit)
        {
            if (coversheet == null)
            {
                if (pnlList != null)
                {
                    this.Panel2.Controls.Remove(pnlList);
                    pnlList.Dispose();
                    pnlList = null;
                }
                m_dscDesignSurface.DesignPanel = null;
                m_DesignerHost = null;
                return;
            }

            pnlList = coversheet;
            SetDesignMode(pnlList, templateInit);
            InitializeCoverSheetPanel();
            pnlList.Visible = true;
        }

        /// <summary>
        /// Set visibility state for toolbox area
        /// </summary>
        public void SetToolboxVisibility(bool setVisible)
        {
            // Collapsing Panel1 hides the toolbox pane and gives the whole width to the design
            // surface.
            this.Panel1Collapsed = !setVisible;
        }

        /// <summary>
        /// Set selected toolbox item
        /// </summary>
        /// <param name="toolboxItemToSelect">Item to select</param>
        public void SetSelectedToolboxItem(ToolboxItem toolboxItemToSelect)
        {
            // Forwards the request to the toolbox control. Selection changes it raises through
            // ItemSelectionChanged reach Toolbox_SelectedItemChanged, which InitializeToolbox
            // wired up.
            tbxToolbox.SetSelectedToolboxItem(toolboxItemToSelect);
        }


        /// <summary>
        /// Create new coversheet
        /// </summary>
        /// <param name="options">Coversheet options item</param>
        public void CreateNewCoversheet(CCoversheetOptions options)
        {
            // Builds a fresh sheet from the options and goes through the same SetCoversheetData
            // path that a loaded file takes.
            CCoversheet coversheet = new CCoversheet(options);
            SetCoversheetData(coversheet);
        }
               
        /// <summary>
        /// Load coversheet component from from binary file
        /// </summary>
        /// <param name="fileName">File to load</param>
        public bool LoadFromBinaryFile(string fileName)
        {
            // The argument check and the open-sheet check throw to the caller. Any failure after
            // them, such as a missing file, unreadable data, a type the binder refuses, or an
            // error while installing the sheet, is passed to ExceptionProcessor and the method
            // returns false.
            bool blnValidCoversheet = false;
            if (string.IsNullOrEmpty(fileName))
                throw new ArgumentNullException(Localizer.EmptyFileName);
            // Only one sheet can be open at a time, so CloseCoversheet has to run before another
            // file is loaded.
            if (this.CoverSheet != null)
                throw new InvalidOperationException("Coversheet should be closed before opening other coversheet.");

            try
            {
                using (FileStream fs = new FileStream(fileName, FileMode.Open, FileAccess.Read))
                {
                    BinaryFormatter bf = new BinaryFormatter();
                    // The binder is attached before Deserialize runs, so each type name in the
                    // stream goes through CCoversheetBinder.BindToType before an object of that
                    // type is built.
                    bf.Binder = new CCoversheetBinder();
                    object tmp = bf.Deserialize(fs);
                    // blnValidCoversheet becomes true only after both the cast and
                    // SetCoversheetData succeed. A root object of another type throws
                    // InvalidCastException, which is reported like any other load error.
                    SetCoversheetData((CCoversheet)tmp);
                    blnValidCoversheet = true;
                }
            }
            catch (Exception ex)
            {
                ExceptionProcessor.Process(
                    new ApplicationException(string.Format(Localizer.Error_CouldNotOpenFile, fileName), ex));
            }
            return blnValidCoversheet;
        }

        /// <summary>
        /// Lets a binary coversheet file name only the types that a saved sheet holds: this
        /// program's own, enums and other value types, fonts and images. Any other type stops the
        /// load before an object of it is built.
        /// </summary>
        private sealed class CCoversheetBinder : System.Runtime.Serialization.SerializationBinder
        {
            /// <summary>
            /// Resolves the type from the type and assembly names written in the stream. For
            /// example, a Point passes the IsValueType test, a CCoversheet passes the assembly
            /// test, and a Bitmap passes the Image test. A name that cannot be resolved gives null
            /// and falls through to the exception, which ends Deserialize and reaches the catch in
            /// LoadFromBinaryFile.
            /// </summary>
            public override Type BindToType(string assemblyName, string typeName)
            {
                Type type = Type.GetType(typeName + ", " + assemblyName);
                if (type != null && (type.IsValueType || type.Assembly == typeof(CCoversheet).Assembly
                    || type == typeof(Font) || typeof(Image).IsAssignableFrom(type)))
                    return type;
                // The message names the refused type, so the wrapped error handed to
                // ExceptionProcessor shows which type stopped the load.
                throw new System.Runtime.Serialization.SerializationException("A coversheet file does not hold the type " + typeName + ".");
            }
        }

        /// <summary>
        /// Load coversheet component from from XML file
        /// </summary>
        /// <param name="fileName">File to load</param>
        public bool LoadFromXMLFile(string fileName)
        {
           // Uses the same argument checks and error handling as LoadFromBinaryFile, but reads the
           // sheet with SerializeUtility.DeserializeXML.
           bool blnValidCoversheet=false; 
            if (string.IsNullOrEmpty(fileName))
                throw new ArgumentNullException(Localizer.EmptyFileName);
            if (this.CoverSheet != null)
                throw new InvalidOperationException("Coversheet should be closed before opening other coversheet.");

            CCoversheet coversheet = null;

            // The shared LoaderStatus.isLoading flag is raised just before the XML read and
            // lowered before SetCoversheetData. It is therefore true while DeserializeXML builds
            // the objects and false while the designer host is created.
            try
            {
                ///Set loading status
                SimpleCoverSheetShared.LoaderStatus.isLoading = true;
                coversheet = SerializeUtility.DeserializeXML<CCoversheet>(fileName);
                ///Reset loading status
                SimpleCoverSheetShared.LoaderStatus.isLoading = false;
                SetCoversheetData(coversheet);

               blnValidCoversheet=true;
            }
            catch (Exception ex)
            {
                ExceptionProcessor.Process(
                    new ApplicationException(string.Format(Localizer.Error_CouldNotOpenFile, fileName), ex));
            }
           return blnValidCoversheet;
        }

        /// <summary>
        /// Save coversheet component in binary file
        /// </summary>
        /// <param name="fileName">File name to save changes</param>
        public bool SaveCoversheetInBinaryFormat(string fileName)
        {
            // Unlike the XML save, the empty-name check here sits inside the try. An empty name is
            // therefore reported through ExceptionProcessor and the method returns false instead
            // of throwing.
            bool bResult = false;

            try
            {
                if (string.IsNullOrEmpty(fileName))
                    throw new ArgumentNullException(Localizer.EmptyFileName);

                // FileMode.Create replaces any existing file at that path.
                using (FileStream fs = new FileStream(fileName, FileMode.Create, FileAccess.Write))
                {
                    BinaryFormatter bf = new BinaryFormatter();
                    // CoverSheet is written as the root object, which is the object
                    // LoadFromBinaryFile casts back to CCoversheet.
                    bf.Serialize(fs, CoverSheet);
                    fs.Close();
                }
                bResult = true;
            }
            catch (Exception ex)
            {
                ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileSavingCoversheetToFile, ex));
            }
            return bResult;
        }

        /// <summary>
        /// Save coversheet component in XML file
        /// </summary>
        /// <param name="fileName">File name to save changes</param>
        public bool SaveCoversheetInXMLFormat(string fileName)
        {
            bool bResult = false;

            // Here an empty name throws to the caller, because the check sits outside the try.
            if (string.IsNullOrEmpty(fileName))
                throw new ArgumentNullException(Localizer.EmptyFileName);

            try
            {
                // Writes CoverSheet through the generic helper typed as CCoversheet, the same type
                // that LoadFromXMLFile reads back.
                SerializeUtility.SerializeXML<CCoversheet>(fileName, CoverSheet);
                bResult = true;
            }
            catch (Exception ex)
            {
                ExceptionProcessor.Process(new ApplicationException(Localizer.Error_ErrorWhileSavingCoversheetToFile, ex));
            }
            return bResult;
        }

        /// <summary>
        /// Close loaded coversheet
        /// </summary>
        public void CloseCoversheet()
        {
            // The data is cleared before the event is raised, so CoversheetClosed handlers see
            // CoverSheet as null and GetService returning null.
            SetCoversheetData(null);
            OnCoverseetClosed();
        }

        /// <summary>
        /// Brings selected control to front
        /// </summary>
        public void BringControlToFront()
        {
            // Acts only when exactly one control other than the sheet is selected. In Windows
            // Forms, index 0 of a Controls collection is the top of the z-order, so moving the
            // control there draws it over its siblings.
            ISelectionService selSvc = m_DesignerHost.GetService(typeof(ISelectionService)) as ISelectionService;

            if (selSvc != null && selSvc.SelectionCount == 1 && selSvc.PrimarySelection != CoverSheet)
            {
                if (selSvc.PrimarySelection is System.Windows.Forms.Control)
                {
                    CoverSheet.Controls.SetChildIndex(selSvc.PrimarySelection as System.Windows.Forms.Control, 0);
                    RedrawSelectionRectangleIfRequired();
                }
            }
        }

        /// <summary>
        /// Sends selected control to back
        /// </summary>
        public void SendControlToBack()
        {
            ISelectionService selSvc = m_DesignerHost.GetService(typeof(ISelectionService)) as ISelectionService;

            if (selSvc != null && selSvc.SelectionCount == 1 && selSvc.PrimarySelection != CoverSheet)
            {
                if (selSvc.PrimarySelection is System.Windows.Forms.Control )
                {
                    // The last index is the bottom of the z-order. With four children, the
                    // selected control moves to index 3.
                    CoverSheet.Controls.SetChildIndex(selSvc.PrimarySelection as System.Windows.Forms.Control, CoverSheet.Controls.Count - 1);
                    RedrawSelectionRectangleIfRequired();
                }
            }
        }

        /// <summary>
        /// Centers selected controls vertically according to the CoverSheet
        /// </summary>
        public void CenterControlsVerticaly()
        {
            // Each selected control except the sheet gets Top = (sheet height − control height) /
            // 2, using integer division, and keeps its Left. For example, a 300-pixel sheet and a
            // 45-pixel control give Top 127.
            ISelectionService selSvc = m_DesignerHost.GetService(typeof(ISelectionService)) as ISelectionService;

            if (selSvc != null && selSvc.SelectionCount > 0)
            {
                foreach (object obj in selSvc.GetSelectedComponents())
                {
                    Control ctrl = obj as Control;
                    if (ctrl != null && ctrl != CoverSheet)
                        ctrl.Location = new Point(ctrl.Left, (CoverSheet.Height - ctrl.Height) / 2);
                }
            }
        }

        /// <summary>
        /// Centers selected controls horizontally according to the CoverSheet
        /// </summary>
        public void CenterControlsHorizontaly()
        {
            // Each selected control except the sheet gets Left = (sheet width − control width) / 2
            // and keeps its Top. For example, a 600-pixel sheet and a 100-pixel control give Left
            // 250.
            ISelectionService selSvc = m_DesignerHost.GetService(typeof(ISelectionService)) as ISelectionService;
            
            if (selSvc != null && selSvc.SelectionCount > 0)
            {
                foreach (object obj in selSvc.GetSelectedComponents())
                {
                    Control ctrl = obj as Control;
                    if (ctrl != null && ctrl != CoverSheet)
                        ctrl.Location = new Point((CoverSheet.Width - ctrl.Width) / 2, ctrl.Top);
                }
            }
        }

        /// <summary>
        /// Aligns selected controls at left-top corner
        /// </summary>
        public void AlignControlsTop()
        {
            // The primary selection is the reference. Every selected control except the sheet
            // takes its Top and keeps its Left, and the primary is reassigned its own Top. Nothing
            // moves when the primary selection is not a Control.
            ISelectionService selSvc = m_DesignerHost.GetService(typeof(ISelectionService)) as ISelectionService;

            if (selSvc != null && selSvc.SelectionCount > 0)
            {
                if (selSvc.PrimarySelection is Control )
                {
                    Control ctrlPrimary = selSvc.PrimarySelection as Control;
                    foreach (object obj in selSvc.GetSelectedComponents())
                    {
                        Control ctrl = obj as Control;
                        if (ctrl != null && ctrl != CoverSheet)
                            ctrl.Location = new Point(ctrl.Left, ctrlPrimary.Top);
                    }
                }
            }
        }

        /// <summary>
        /// Follows the AlignControlsTop pattern, but copies the primary selection's Left to each
        /// selected control other than the sheet and keeps each one's Top.
        /// </summary>
        public void AlignControlsLeft()
        {
            ISelectionService selSvc = m_DesignerHost.GetService(typeof(ISelectionService)) as ISelectionService;

            if (selSvc != null && selSvc.SelectionCount > 0)
            {
                if (selSvc.PrimarySelection is Control )
                {
                    Control ctrlPrimary = selSvc.PrimarySelection as Control;
                    foreach (object obj in selSvc.GetSelectedComponents())
                    {
                        Control ctrl = obj as Control;
                        if (ctrl != null && ctrl != CoverSheet)
                            ctrl.Location = new Point(ctrlPrimary.Left, ctrl.Top);
                    }
                }
            }
        }

        /// <summary>
        /// Aligns selected controls at right
        /// </summary>
        public void AlignControlsRight()
        {
            // Right edges are matched by setting Left = primary.Right − control width. For
            // example, a primary spanning x 100 to 250 and a control 60 wide give Left 190.
            ISelectionService selSvc = m_DesignerHost.GetService(typeof(ISelectionService)) as ISelectionService;

            if (selSvc != null && selSvc.SelectionCount > 0)
            {
                if (selSvc.PrimarySelection is Control )
                {
                    Control ctrlPrimary = selSvc.PrimarySelection as Control;
                    foreach (object obj in selSvc.GetSelectedComponents())
                    {
                        Control ctrl = obj as Control;
                        if (ctrl != null && ctrl != CoverSheet)
                            ctrl.Location = new Point(ctrlPrimary.Right - ctrl.Width, ctrl.Top);
                    }
                }
            }
        }

        /// <summary>
        /// Aligns selected controls at bottom
        /// </summary>
        public void AlignControlsBottom()
        {

            // Bottom edges are matched by setting Top = primary.Bottom − control height. For
            // example, a primary whose Bottom is 400 and a control 30 high give Top 370.
            ISelectionService selSvc = m_DesignerHost.GetService(typeof(ISelectionService)) as ISelectionService;

            if (selSvc != null && selSvc.SelectionCount > 0)
            {
                if   (selSvc.PrimarySelection is Control )
                {
                    Control ctrlPrimary = selSvc.PrimarySelection as Control;
                    foreach (object obj in selSvc.GetSelectedComponents())
                    {
                        Control ctrl = obj as Control;
                        if (ctrl != null && ctrl != CoverSheet)
                            ctrl.Location = new Point(ctrl.Left, ctrlPrimary.Bottom - ctrl.Height);
                    }
                }
            }
        }

        /// <summary>
        /// Raises CoverSheetClosed event 
        /// </summary>
        protected void OnCoverseetClosed()
        {
            // Raised from CloseCoversheet after the sheet has already been cleared.
            if (CoversheetClosed != null)
                CoversheetClosed(this, EventArgs.Empty);
        }


        /// <summary>
        /// Handles event when assosiated toolbox selected item was changed
        /// </summary>
        protected void OnSelectedToolboxItemChanged()
        {
            // Called at the end of Toolbox_SelectedItemChanged, after ControlAddingState and
            // SelectedToolboxItem are updated, so handlers read the new values.
            if (SelectedToolboxItemChanged != null)
                SelectedToolboxItemChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// Handles splitter move and stores the toolbox area width
        /// </summary>
        /// <param name="sender">Data sender</param>
        /// <param name="e">Event data</param>
        private void CDesignerHostControl_SplitterMoved(object sender, System.Windows.Forms.SplitterEventArgs e)
        {
            // Stores the width after each splitter move; the constructor reads it back for the
            // next instance.
            CConfiguration.Instance.ToolboxAreaWidth = this.SplitterDistance;         
        }

        private void SelectionService_SelectionChanged(object sender, EventArgs e)
        {
            // Any selection change repaints the overlay so the frames follow the new selection.
            RedrawSelectionRectangleIfRequired();
        }

        private void ComponentsPanel_KeyDown(object sender, KeyEventArgs e)
        {
            // The loop always takes element 0 and relies on each deletion removing that component
            // from SelectedComponents. Binding sources and data connections are removed through
            // their designers' remove methods, while every other component is destroyed directly
            // through the host.
            if (e.KeyCode == Keys.Delete && CoverSheet != null)
            {
                while (m_dscDesignSurface.SelectedComponents.Length > 0)
                {
                    IComponent itmComponentToDelete = m_dscDesignSurface.SelectedComponents[0];

                    if (itmComponentToDelete != null)
                    {
                        if (itmComponentToDelete is CBindingSource)
                        {
                            DeleteBindingSource(itmComponentToDelete as CBindingSource);
                        }
                        else if (itmComponentToDelete is CDataSourceConnection)
                        {
                            DeleteDataConnection(itmComponentToDelete as CDataSourceConnection);
                        }
                        else
                        {
                            m_DesignerHost.DestroyComponent(itmComponentToDelete);
                        }
                    }
                }
            }
        }

        private void DeleteBindingSource(CBindingSource bindingSource)
        {
            // Looks up the designer the host created for the binding source and calls its remove
            // handler with a null sender and empty arguments. Nothing happens when there is no
            // host or when the designer is of another type.
            if (bindingSource != null && m_DesignerHost != null)
            {
                CBindingSourceDesigner bindingSourceDesigner = m_DesignerHost.GetDesigner(bindingSource) as CBindingSourceDesigner;

                if (bindingSourceDesigner != null)
                {
                    bindingSourceDesigner.RemoveBindingSource(null, EventArgs.Empty);
                }
            }
        }

        private void DeleteDataConnection(CDataSourceConnection connection)
        {
            // Follows the same pattern as DeleteBindingSource, calling the connection designer's
            // RemoveDatasourceConnection handler.
            if (connection != null && m_DesignerHost != null)
            {
                CDatasourceConnectionDesigner designer = m_DesignerHost.GetDesigner(connection) as CDatasourceConnectionDesigner;

                if (designer != null)
                {
                    designer.RemoveDatasourceConnection(null, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        ///Start selection inside of design surface
        /// </summary>
        private void SelectionOverlay_SelectionStarted(object sender, CSelectionStartedEvenArgs e)
        {
            // Handles a mouse press on the overlay. In adding mode, or when the press misses the
            // tracker, it selects what was clicked and then runs a rubber band: in adding mode the
            // band creates the new component, otherwise the controls it fully encloses are
            // selected. When the press hits the tracker, Track handles it, and if Track returns
            // false the control under the cursor is selected instead.
            List<System.Windows.Forms.Control> alControlsToSelect = new List<Control>();
            Rectangle recComponentBounds = Rectangle.Empty;
            CRectTracker tracker = m_SelectionOverlay.SelectionTracker;

            ISelectionService selSvc = m_DesignerHost.GetService(typeof(ISelectionService)) as ISelectionService;

            if (selSvc == null)
                return;

            // e.SelectionStart is in screen coordinates. Converting it to sheet client coordinates
            // lets it be compared with child Bounds, which are relative to the sheet.
            Point ptSelectionStart = this.CoverSheet.PointToClient(e.SelectionStart);


            if (m_bControlAddingState || tracker.HitTest(e.SelectionStart) == CRectTracker.TrackerHit.hitNothing)
            {
                if (!m_bControlAddingState) ///Check is any control selected onto coversheet 
                {                   
                    // Every visible child whose bounds contain the point is collected, so all
                    // overlapping controls under the click become selected.
                    foreach (Control pnlComponent in CoverSheet.Controls)
                    {
                        if((pnlComponent.Visible)&&(pnlComponent != this))
                        {
                            recComponentBounds = pnlComponent.Bounds;
                          

                            if (recComponentBounds.Contains(ptSelectionStart))
                            {
                                alControlsToSelect.Add(pnlComponent);
                              }
                        }
                    }

                    /// If no controls found. Select coversheet object (if it is)
                    if (alControlsToSelect.Count == 0)
                    {
                        // The sheet's Bounds are relative to its parent, so they are mapped to
                        // screen coordinates before being compared with the screen point.
                        recComponentBounds = CoverSheet.Parent.RectangleToScreen(CoverSheet.Bounds);

                        if (recComponentBounds.Contains(e.SelectionStart))
                            alControlsToSelect.Add(CoverSheet);
                    }
                }

                // begin drag rubberband handling...
                selSvc.SetSelectedComponents(alControlsToSelect);

                // If TrackRubberBand returns false, the selection set just above stays in place. A
                // plain click therefore leaves the clicked controls, the sheet, or an empty
                // selection.
                if (tracker.TrackRubberBand(this, e.SelectionStart, false))
                {
                    alControlsToSelect.Clear();

                    //select all controls in the rubberband

                    // select the controls...
                    Rectangle recTrackerScreenRectanle = CoverSheet.RectangleToClient(tracker.CreatedRectangle);

                    if (!m_bControlAddingState)//Select all controls that completely fits inside of selection
                    {                  
                        // The array has one extra slot so the sheet sits at index 0 and its
                        // children follow from index 1. The sheet is then selected only when the
                        // band encloses it completely.
                        Control[] ctrls = new Control[this.CoverSheet.Controls.Count + 1];
                        this.CoverSheet.Controls.CopyTo(ctrls, 1);
                        ctrls[0] = this.CoverSheet;

                        foreach (Control pnlComponent in ctrls)
                        {
                            if (pnlComponent.Visible)
                            {
                                recComponentBounds = pnlComponent.Bounds;
                              
                                ///Convert bounds rectangle into coversheet's document coordinates
                                recComponentBounds = m_dscDesignSurface.DocumentHostPanel.RectangleToScreen(recComponentBounds);
                                recComponentBounds = m_dscDesignSurface.DocumentHostPanel.RectangleToClient(recComponentBounds);

                                // Contains(Rectangle) requires full enclosure. For example, a
                                // control at 10,10 sized 50×20 is picked by a band from 0,0 to
                                // 100,100, but not by one that ends at 40,40.
                                if (recTrackerScreenRectanle.Contains(recComponentBounds))
                                    alControlsToSelect.Add(pnlComponent);
                            }
                        }
                    }
                    else ///Otherwise create new control, runs when adding the fields
                    {
                        // In adding mode the band becomes the new control's area, and the return
                        // skips the selection update below.
                        CreateNewComponent(recTrackerScreenRectanle);
                        return;
                    }

                    // A band that encloses nothing leaves the earlier selection in place instead
                    // of clearing it.
                    if (alControlsToSelect.Count > 0)
                    {                      
                        selSvc.SetSelectedComponents(alControlsToSelect);
                    }
                }

            }
            else // handle moving a selection...
            {
               
                //Test if pressed on a(the first) control
                if (!tracker.Track(this, e.SelectionStart, false))
                {
                    // Unlike the rubber-band branch, only the first visible child containing the
                    // point is taken, in Controls order, and the loop breaks there.
                    foreach (Control pnlComponent in CoverSheet.Controls) //Find out control under cursor
                    {
                        if (pnlComponent.Visible)
                        {
                            if (pnlComponent.Bounds.Contains(ptSelectionStart))
                            {
                                alControlsToSelect.Add(pnlComponent);
                                break;
                            }
                        }
                    }

                    /// If no field found. Select coversheet object (if it is)
                    if (alControlsToSelect.Count == 0)
                    {
                        if (this.CoverSheet.Bounds.Contains(ptSelectionStart))
                            alControlsToSelect.Add(CoverSheet);
                    }

                    // An empty list clears the selection when the press hits neither a child nor
                    // the sheet.
                    selSvc.SetSelectedComponents(alControlsToSelect);
                }
            }

        }
        /// <summary>
        ///Show ccontect menu
        /// </summary>
        private void SelectionOverlay_ContextMenuRequested(object sender, CContextMenuRequestedEventArgs e)
        {
            // When the only selection is the sheet, the container menu opens. Otherwise, as long
            // as the sheet is not among the selected components, the selection menu opens only if
            // the point falls inside one of the selected controls. A right-click anywhere else
            // shows no menu.
            IMenuCommandService mnuCmdSvc = (IMenuCommandService)GetService(typeof(IMenuCommandService));
            if (mnuCmdSvc != null)
            {
                ISelectionService selSvc = (ISelectionService)GetService(typeof(ISelectionService));
                if ((selSvc != null) && (selSvc.PrimarySelection != null))
                {
                    if ((selSvc.SelectionCount == 1) && (selSvc.PrimarySelection == this.CoverSheet))
                    {
                        mnuCmdSvc.ShowContextMenu(System.Windows.Forms.Design.MenuCommands.ContainerMenu, e.Point.X, e.Point.Y);
                    }
                    else
                     if (!selSvc.GetComponentSelected(CoverSheet))
                    {
                        foreach (Object objSelectedComponent in selSvc.GetSelectedComponents())
                        {
                            Control pnlSelectedComponent = objSelectedComponent as Control;

                            if ((pnlSelectedComponent != null)&&(pnlSelectedComponent.Parent != null))
                            {
                                // Each control's bounds are mapped to screen space through its
                                // parent so they match e.Point. The first hit opens the menu and
                                // ends the method.
                                if (pnlSelectedComponent.Parent.RectangleToScreen(pnlSelectedComponent.Bounds).Contains(e.Point))
                                {
                                    mnuCmdSvc.ShowContextMenu(System.Windows.Forms.Design.MenuCommands.SelectionMenu, e.Point.X, e.Point.Y);
                                    return;
                                }
                            }
                        }                   
                    }
                }
            }
        }
        /// <summary>
        /// Handles click event for coversheet panel
        /// </summary>
        /// <param name="sender">Sender</param>
        /// <param name="e">Event arguments</param>
        private void pnlList_Click(object sender, EventArgs e)
        {
            // Gives this control focus when the sheet is clicked and focus is not already here.
            if (!Focused)
                Focus();
        }

        private void Toolbox_SelectedItemChanged(object sender, EventArgs e)
        {
            // The selected item is read back from the toolbox service. A non-null item arms adding
            // mode and shows a cross cursor on the overlay. A null item disarms adding mode and
            // restores the default cursor.
            IToolboxService tbx = m_DesignerHost.GetService(typeof(IToolboxService)) as IToolboxService;

            if (tbx != null)
            {
                m_tbiSelectedTolboxItem = tbx.GetSelectedToolboxItem();

                if (m_tbiSelectedTolboxItem != null)
                {
                    m_bControlAddingState = true;

                    ///Set cursor to cross
                    m_SelectionOverlay.Cursor = Cursors.Cross;
                }
                else
                {
                    m_bControlAddingState = false;

                    ///Reset cursor
                    m_SelectionOverlay.Cursor = Cursors.Default;
                }

                OnSelectedToolboxItemChanged();
            }
        }

        /// <summary>
        /// Handles control size changed also control adds and service synchronisation
        /// </summary>
        private void controlToAdd_SizeChanged(object sender, EventArgs e)
        {
            // Only CCustomizedUserControl instances are snapped, and only when the sheet has a
            // non-empty grid and SnapToGrid is on. Only Size is written back here; position is
            // handled by the LocationChanged handler.
            CCustomizedUserControl ctlItem = sender as CCustomizedUserControl;
            if (ctlItem != null)
            {
                if ((CoverSheet.GridSize != Size.Empty) && (CoverSheet.SnapToGrid))
                {
                    // For an auto-sized control adjustSize is false, so the returned size is the
                    // control's current size converted to pixels without grid rounding.
                    Rectangle rec = GetGridAdjustedRectangle(new RectangleF(ctlItem.Position,ctlItem.SizeF), !ctlItem.AutoSize);
                    ctlItem.Size=rec.Size;
                }
            }

            RedrawSelectionRectangleIfRequired();
        }
        /// <summary>
        /// Handles control location changed also control adds and service synchronisation
        /// </summary>
        private void controlToAdd_LocationChanged(object sender, EventArgs e)
        {
            CCustomizedUserControl ctlItem = sender as CCustomizedUserControl;
            if (ctlItem != null)
            {
                // There is no grid check here, unlike the size handler. When snapping is off,
                // GetGridAdjustedRectangle returns the rectangle unrounded, so only the conversion
                // from units to pixels applies.
                Rectangle rec = GetGridAdjustedRectangle(new RectangleF(ctlItem.Position, ctlItem.SizeF), !ctlItem.AutoSize);
                ctlItem.Location= rec.Location;
            }

            RedrawSelectionRectangleIfRequired();
        }

        /// <summary>
        /// This methods handles all actions if some components was removed from host component's (CCoversheet) childs collection
        /// </summary>
        private void svcComponentChangeService_ComponentRemoved(object sender, System.ComponentModel.Design.ComponentEventArgs e)
        {
            // The sheet's own bookkeeping is updated first. Then the PropertyChanged forwarding
            // that LinkComponent attached is removed, so a removed component no longer raises this
            // control's PropertyChanged.
            CoverSheet.RemoveComponent(e.Component);

            INotifyPropertyChanged cstmControl = e.Component as INotifyPropertyChanged;
            if (cstmControl != null)
                cstmControl.PropertyChanged -= new PropertyChangedEventHandler(ComponentPropertyChanged);
        }

        /// <summary>
        /// This methods handles all actions when some component was added into host component's (CCoversheet) childs collection
        /// </summary>
        private void svcComponentChangeService_ComponentAdded(object sender, ComponentEventArgs e)
        {
            // Live controls are placed on the sheet through AddControl. Anything else, whether a
            // component that is not a control or a disposed control, goes into
            // CoverSheet.Components. In both cases the component is then linked so its
            // PropertyChanged is forwarded.
            if (e.Component == null)
                return;

            Control ctlAdded = e.Component as Control;
            if ((ctlAdded != null) && (ctlAdded.IsDisposed == false))
            {
                // A control is placed only when the overlay and its tracker exist. Otherwise it is
                // added neither to the sheet nor to Components, but it is still linked below.
                if ((ctlAdded != null)&&(m_SelectionOverlay != null)&&
                    (m_SelectionOverlay.SelectionTracker != null))
                {
                    Hashtable hshDefaultValues = new Hashtable();

                    // During CreateNewComponent, the rubber-band rectangle, mapped from screen to
                    // sheet coordinates, supplies Location and Size. For controls added at other
                    // times the table stays empty and AddControl keeps the control's own bounds.
                    if (m_bCreatingComponent)
                    {
                        Rectangle rec = CoverSheet.RectangleToClient(m_SelectionOverlay.SelectionTracker.CreatedRectangle);
                        hshDefaultValues.Add("Location", rec.Location);
                        hshDefaultValues.Add("Size", rec.Size);
                    }

                    AddControl(ctlAdded, hshDefaultValues);

                    // Scrolls the sheet so the new control is visible.
                    CoverSheet.ScrollControlIntoView(ctlAdded);
                }
            }
            else
            {
                    CoverSheet.Components.Add(e.Component);
            }

            LinkComponent(e.Component);
        }

        /// <summary>
        /// Set mode view for coversheet.
        /// </summary>
        /// <param name="coversheet">Coversheet to set</param>
        private void SetDesignMode(CCoversheet coversheet)
        {
            // The toolbox pane is shown even when no sheet is set. m_DesignerHost is assigned
            // before LinkCoversheet and the other steps because they reach services through
            // GetService and m_DesignerHost. The host is handed to the design surface last.
            this.Panel1Collapsed = false;

            if (CoverSheet == null)
                return;

            m_DesignerHost = new CDefaultDesignerHost(coversheet);
            m_dcsCommandSet = new CDesignerCommandSet(m_DesignerHost);


            InitializeToolbox();
            LinkCoversheet();
            InitializeOverlay(m_DesignerHost);
            m_dcsCommandSet.UpdateClipboardCommandsStatus();


            m_dscDesignSurface.SetDesignersHost(m_DesignerHost);
        }

        /// <summary>
        /// Set mode view for coversheet.
        /// </summary>
        /// <param name="coversheet">Coversheet to set</param>
        private void SetDesignMode(CCoversheet coversheet, bool templateInit)
        {
            // Runs the same sequence as the other overload. templateInit only changes how
            // CDefaultDesignerHost is constructed.
            this.Panel1Collapsed = false;

            if (CoverSheet == null)
                return;

            m_DesignerHost = new CDefaultDesignerHost(coversheet, templateInit);
            m_dcsCommandSet = new CDesignerCommandSet(m_DesignerHost);


            InitializeToolbox();
            LinkCoversheet();
            InitializeOverlay(m_DesignerHost);
            m_dcsCommandSet.UpdateClipboardCommandsStatus();


            m_dscDesignSurface.SetDesignersHost(m_DesignerHost);
        }

        /// <summary>
        /// Sets mode view for coversheet when no designing actions are allowed
        /// </summary>
        private void SetUserMode()
        {
            // Undoes design mode in this order: hide the toolbox, drop the event links, remove the
            // sheet and its children from the host container, take the overlay off the document
            // panel, and detach the host from the surface.
            SetToolboxVisibility(false);

            if (CoverSheet == null)
                return;

            // Unlinking has to run before the components leave the container, because
            // UnlinkCoversheet walks Container.Components to detach each one.
            UnlinkCoversheet();

            //delete controls
            foreach (Control pnlControl in CoverSheet.Controls)
            {
                m_DesignerHost.Container.Remove(pnlControl);
            }

            m_DesignerHost.Container.Remove(CoverSheet);

            // The overlay is found through the host's service, so this step needs m_DesignerHost
            // to still be set.
            Control ctlOverlayControl = GetService(typeof(ISelectionUIOverlayService)) as Control;
            if (ctlOverlayControl != null)
            {
                this.m_dscDesignSurface.DocumentHostPanel.Controls.Remove(ctlOverlayControl);
                this.m_dscDesignSurface.DocumentHostPanel.Invalidate();
            }

            // The host object is kept with DesignMode turned off, so GetService still reaches its
            // services after the switch.
            m_dscDesignSurface.SetDesignersHost(null);

            //Set DesignMode false for host 
            m_DesignerHost.DesignMode = false;
        }
       
        /// <summary>
        /// Initialize toolbox and fill it from services
        /// </summary>
        private void InitializeToolbox()
        {
            // A host without a toolbox service causes a throw here. Because SetDesignMode calls
            // this before LinkCoversheet, no events are linked in that case.
            IToolboxService tbx = m_DesignerHost.GetService(typeof(IToolboxService)) as IToolboxService;

            if (tbx == null)
                throw new Exception(Localizer.CDesignerHostControl_CouldNotInitializeToolbox);

            
            tbxToolbox.InitializeToolboxservice(tbx);
            tbxToolbox.ItemSelectionChanged += new ItemSelectionChangedHandler(Toolbox_SelectedItemChanged);


            SetToolboxVisibility(true);
        }

        /// <summary>
        /// Redraw control's selection rectangle (SelectionOverlay)
        /// </summary>
        private void RedrawSelectionRectangleIfRequired()
        {
            // Does nothing until the overlay exists.
            if (m_SelectionOverlay != null)
                m_SelectionOverlay.InvalidateEx();
        }
        
        /// <summary>
        /// Initializes coversheet panel.
        /// </summary>
        private void InitializeCoverSheetPanel()
        {
            // Places the sheet on the design surface with both rulers, the sheet's measure units
            // and a scrolling host panel. The sheet is hidden here, and SetCoversheetData shows it
            // once setup is done.
            if (pnlList != null)
            {
                pnlList.Name = "Coversheet";
                m_dscDesignSurface.VisibleRulers = EVisibleRulers.Both;
                pnlList.Visible = false;

                m_dscDesignSurface.DesignPanel = pnlList;


                m_dscDesignSurface.DocumentHostPanel.AutoScroll = true;
                m_dscDesignSurface.DocumentHostPanel.AutoScrollMargin = new Size(8, 8);
                m_dscDesignSurface.MeasureUnits = pnlList.MeasureUnits;
                // Delete presses on the components panel are handled by ComponentsPanel_KeyDown.
                m_dscDesignSurface.ComponentsPanel.KeyDown += new KeyEventHandler(ComponentsPanel_KeyDown);

                // The 8-pixel offset leaves a gap at the top and left. The 8×8 AutoScrollMargin
                // set above leaves the same gap past the right and bottom when scrolling.
                pnlList.Location = new Point(8, 8);
               
                pnlList.Anchor = AnchorStyles.Top | AnchorStyles.Left;
                pnlList.AutoScroll = false;

                pnlList.Click += new EventHandler(pnlList_Click);
            }
        }

        /// <summary>
        /// Initialize overlay control for designing process
        /// </summary>
        private void InitializeOverlay(IDesignerHost designerHost)
        {
            // The overlay service must also be a Control, because it is added to the document
            // panel; otherwise an InvalidOperationException is thrown.
            ISelectionUIOverlayService svc = designerHost.GetService(typeof(ISelectionUIOverlayService)) as ISelectionUIOverlayService;

            if (svc != null)
            {
                svc.SelectionStarted += new EventHandler<CSelectionStartedEvenArgs>(SelectionOverlay_SelectionStarted);
                svc.ContextMenuRequested += new EventHandler<CContextMenuRequestedEventArgs>(SelectionOverlay_ContextMenuRequested); 
            
                m_SelectionOverlay = svc as CSelectionUIOverlay;
                Control ctl = svc as Control;

                if (ctl == null)
                    throw new InvalidOperationException(Localizer.CDesignerHostControl_UnsupportedTypeOfOverlayService);

                m_dscDesignSurface.DocumentHostPanel.Controls.Add(ctl);
                ctl.Location = this.PointToClient(new System.Drawing.Point(0, 0));
                
                // Bounds are first set to the primary screen's size, and then Dock = Fill sizes
                // the overlay to the document panel.
                ctl.Bounds = System.Windows.Forms.Screen.PrimaryScreen.Bounds;
                ctl.Dock = DockStyle.Fill;
                ctl.Show();
                // BringToFront places the overlay above the sheet in the panel's z-order, where it
                // sits over the sheet and its controls.
                ctl.BringToFront(); //must be last in initialation order
            }
        }

        /// <summary>
        /// Link coversheet with designer host's events (services)
        /// </summary>
        private void LinkCoversheet()
        {
            // Subscribes to the host's selection, component-change and overlay key events, then
            // links every component already in the container. UnlinkCoversheet removes the same
            // set of handlers, so any handler added here has to be removed there as well.
            ISelectionService selSvc = GetService(typeof(ISelectionService)) as ISelectionService;
            if (selSvc != null)
            {
                selSvc.SelectionChanged += new EventHandler(this.SelectionService_SelectionChanged);
            }   
 
            IComponentChangeService svcComponentChangeService = GetService(typeof(IComponentChangeService)) as IComponentChangeService;
            if (svcComponentChangeService != null)
            {
                svcComponentChangeService.ComponentChanged += new ComponentChangedEventHandler(ComponentChanged);
                svcComponentChangeService.ComponentAdded += new ComponentEventHandler(svcComponentChangeService_ComponentAdded);
                svcComponentChangeService.ComponentRemoved += new ComponentEventHandler(svcComponentChangeService_ComponentRemoved);
            }

            ISelectionUIOverlayService uiSvc = GetService(typeof(ISelectionUIOverlayService)) as ISelectionUIOverlayService;
            if (uiSvc != null)
            {

                uiSvc.KeyDownPressed += new KeyEventHandler(svcUISelectionSevice_KeyDown);
            }

            // Components already in the container are linked in this loop; components added later
            // are linked by svcComponentChangeService_ComponentAdded.
            foreach (IComponent comp in m_DesignerHost.Container.Components)
            {
                LinkComponent(comp);
                Control ctrl = comp as Control;
                
                if (ctrl != null)
                    LinkControl(ctrl);
            }
        }

        /// <summary>
        /// Unlink coversheet from designer host's events (services)
        /// </summary>
        private void UnlinkCoversheet()
        {
             // Removing a handler with a new delegate instance works because delegates compare
             // equal by target and method. Each service is looked up again through GetService, so
             // nothing is detached once the host is gone. This method also runs from Dispose.
             ISelectionService selSvc = GetService(typeof(ISelectionService)) as ISelectionService;
            if (selSvc != null)
            {
                selSvc.SelectionChanged -= new EventHandler(this.SelectionService_SelectionChanged);
            }

            IComponentChangeService svcComponentChangeService = GetService(typeof(IComponentChangeService)) as IComponentChangeService;
            if (svcComponentChangeService != null)
            {
                svcComponentChangeService.ComponentChanged -= new ComponentChangedEventHandler(ComponentChanged);
                svcComponentChangeService.ComponentAdded -= new ComponentEventHandler(svcComponentChangeService_ComponentAdded);
                svcComponentChangeService.ComponentRemoved -= new ComponentEventHandler(svcComponentChangeService_ComponentRemoved);
            }

            ISelectionUIOverlayService uiSvc = GetService(typeof(ISelectionUIOverlayService)) as ISelectionUIOverlayService;
            if (uiSvc != null)
            {
                uiSvc.KeyDownPressed -= new KeyEventHandler(svcUISelectionSevice_KeyDown);
            }

            if (m_DesignerHost != null)
            {
                foreach (IComponent comp in m_DesignerHost.Container.Components)
                {
                    UnLinkComponent(comp);
                    Control ctrl = comp as Control;

                    if (ctrl != null)
                        UnlinkControl(ctrl);
                }
            }
        }


        /// <summary>
        /// Handles KeyDown for UI selection service (user control)
        /// </summary>
        /// <param name="sender"> Event sender</param>
        /// <param name="e"> Pressed key</param>
        private void svcUISelectionSevice_KeyDown(object sender, KeyEventArgs e)
        {
            // Arrow keys move every selected control except the sheet by one grid step, or by 1
            // when the grid size is empty. For example, with a 10×10 grid the Left key moves a
            // control from x 40 to 30. Nothing moves while the sheet is selected. Delete passes
            // the key filter but leaves x and y at zero.
            if ((e.KeyCode == Keys.Up) || (e.KeyCode == Keys.Right) ||
                (e.KeyCode == Keys.Down) || (e.KeyCode == Keys.Left) || (e.KeyCode == Keys.Delete))
            {
                ISelectionService selSvc = GetService(typeof(ISelectionService)) as ISelectionService;
                if (selSvc != null)
                {
                    if (selSvc.GetComponentSelected(CoverSheet))
                    {
                        return;
                    }

                    int x = 0;
                    int y = 0;

                    Size szToMove = CoverSheet.GridSize;

                    if (CoverSheet.GridSize == Size.Empty)
                        szToMove = new Size(1, 1);

                    if (e.KeyCode == Keys.Left)
                    {
                        x -= szToMove.Width;
                    }
                    else if (e.KeyCode == Keys.Right)
                    {
                        x += szToMove.Width;
                    }
                    else if (e.KeyCode == Keys.Up)
                    {
                        y -= szToMove.Height;
                    }
                    else if (e.KeyCode == Keys.Down)
                    {
                        y += szToMove.Height;
                    }

                    foreach (Object objSelectedComponent in selSvc.GetSelectedComponents())
                    {
                        Control pnlSelectedComponent = objSelectedComponent as Control;

                        if ((pnlSelectedComponent != null) && (CoverSheet != pnlSelectedComponent))
                        {
                            // Each assignment raises LocationChanged, so
                            // controlToAdd_LocationChanged snaps the new position right away.
                            pnlSelectedComponent.Left = pnlSelectedComponent.Left + x;
                            pnlSelectedComponent.Top = pnlSelectedComponent.Top + y;
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Handle actions if some components were changed
        /// </summary>
        private void ComponentChanged(object sender, ComponentChangedEventArgs e)
        {
            // Only changes to AutoSize or Position repaint the overlay; other member changes leave
            // it as it is.
            if (e.Component is Component)
            {
                if ((e.Member != null) && ((e.Member.Name == "AutoSize") || (e.Member.Name== "Position")))
                {
                    this.RedrawSelectionRectangleIfRequired();
                }
            }
        }

        /// <summary>
        /// Sets specified user control to CoverSheet onlyif the control is not already added
        /// </summary>
        /// <param name="controlToAdd">User control for adding</param>
        private void AddControl(Control controlToAdd, IDictionary defaultValues)
        {
             // Throws when the control is missing or already on the sheet. Controls.Add is wrapped
             // in OnComponentChanging and OnComponentChanged for the sheet's Controls property, so
             // change listeners see the addition as one property change.
             if (controlToAdd == null)
             {
                 throw new ArgumentNullException(Localizer.CDesignerHostControl_ControlForAddingNotSupplied);
             }

             if (pnlList.Contains(controlToAdd))
                 throw new InvalidOperationException(Localizer.CDesignerHostControl_ControlAlreadyAdded);

             Point ptLocation = controlToAdd.Location;
             Size szSize = controlToAdd.Size;

             bool isBounded = false;
          
             IComponentChangeService csSCS = GetService(typeof(IComponentChangeService)) as IComponentChangeService;
             PropertyDescriptor propToChange = TypeDescriptor.GetProperties(pnlList)["Controls"];

             if (csSCS != null)
             {
                 csSCS.OnComponentChanging(pnlList, propToChange);
             }

             CoverSheet.Controls.Add(controlToAdd);
            
             ///Changing locations and Size only if default values are specified
             if (defaultValues != null)
            {
                // Entries in defaultValues override the control's own location and size. A missing
                // key keeps the value read before the add.
                bool isLocated = defaultValues.Contains("Location");
                isBounded = defaultValues.Contains("Size");

                if (isLocated)
                    ptLocation = (Point)defaultValues["Location"];

                if(isBounded)
                    szSize = (Size)defaultValues["Size"];
            }


             //reset bounds to point correctly to CoverSheet object.
            if (csSCS != null)
             {
                 csSCS.OnComponentChanged(pnlList, propToChange, pnlList.Controls, pnlList.Controls);
             }

            CCustomizedUserControl userControl = controlToAdd as CCustomizedUserControl;
            if (userControl != null)
            {
                // Bounds are set twice: first in pixels from the chosen rectangle, then from
                // Position and SizeF as read after that assignment, rounded to the grid and
                // converted back to pixels.
                userControl.Bounds = new Rectangle(ptLocation, szSize);
                userControl.Bounds = GetGridAdjustedRectangle(new RectangleF(userControl.Position, userControl.SizeF), !userControl.AutoSize);
            }

            // raise property change events and request a flush of the refresh stack.
            PropertyChangedEventArgs pceTestPropertyChangedEvent = new PropertyChangedEventArgs("Controls");
            
            // Raises this control's PropertyChanged for "Controls", with this control as the
            // sender.
            ComponentPropertyChanged(this, pceTestPropertyChangedEvent);
 
            // The control is linked after it is positioned, so the LocationChanged and SizeChanged
            // events raised by the Bounds assignments above do not reach the snapping handlers.
            LinkControl(controlToAdd);

            //Update control's appearance since could be changed after calculations 
            controlToAdd.Update();
        }

        /// <summary>
        /// Link component with event handlers
        /// </summary>
        private void LinkComponent(IComponent component)
        {
            // Throws on null. Only components that implement INotifyPropertyChanged are hooked;
            // any other component passes through without effect.
            if (component == null)
                throw new ArgumentNullException(string.Format(Localizer.Error_InputParameterCouldNotBeNull, "component"));

            INotifyPropertyChanged notifyPropertyChanged = component as INotifyPropertyChanged;
            if (notifyPropertyChanged != null)
                notifyPropertyChanged.PropertyChanged += new PropertyChangedEventHandler(ComponentPropertyChanged);

        }


        /// <summary>
        /// Unlink component from event handlers
        /// </summary>
        private void UnLinkComponent(IComponent component)
        {
            if (component == null)
                throw new ArgumentNullException(string.Format(Localizer.Error_InputParameterCouldNotBeNull, "component"));

            INotifyPropertyChanged notifyPropertyChanged = component as INotifyPropertyChanged;
            if (notifyPropertyChanged != null)
                notifyPropertyChanged.PropertyChanged -= new PropertyChangedEventHandler(ComponentPropertyChanged);
        }


        /// <summary>
        /// Links input control to events sinks
        /// </summary>
        /// <param name="control">User control to link</param>
        private void LinkControl(Control control)
        {
            // Throws on null, then routes the control's moves and resizes to the grid-snapping
            // handlers.
            if (control == null)
                throw new ArgumentNullException(Localizer.TargetControlShouldBeSpecified);

            control.LocationChanged += new EventHandler(controlToAdd_LocationChanged);
            control.SizeChanged += new EventHandler(controlToAdd_SizeChanged);
          }

        /// <summary>
        /// Unlink input control from all event signks
        /// </summary>
        /// <param name="control">Control to unlink</param>
        private void UnlinkControl(Control control)
        {
            if (control == null)
                throw new ArgumentNullException(Localizer.TargetControlShouldBeSpecified);

            control.LocationChanged -= new EventHandler(controlToAdd_LocationChanged);
            control.SizeChanged -= new EventHandler(controlToAdd_SizeChanged);
        }

        private void ComponentPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
             // Copying the event to a local first keeps the null test and the call on the same
             // delegate, even if a handler unsubscribes between them.
             PropertyChangedEventHandler propertyChanged = PropertyChanged;
            if (propertyChanged != null)
                propertyChanged(sender, e);
        }

        /// <summary>
        /// Rounds the position, and the size when adjustSize is true, to whole grid steps in the
        /// sheet's measure units, then converts to pixels. For example, with GridSizeF 0.25 and X
        /// 1.3, 1.3/0.25 = 5.2 rounds to 5 steps, giving 1.25. A width of 0.1 rounds to 0 steps and
        /// is raised to one step, 0.25.
        /// </summary>
        private Rectangle GetGridAdjustedRectangle(RectangleF originalRect, bool adjustSize)
        {
            RectangleF newRect = originalRect;

            if (pnlList.SnapToGrid)
            {
                // The integer GridSize decides whether snapping happens, but the step sizes come
                // from GridSizeF. With snapping off or a zero dimension, the rectangle is only
                // converted.
                if (pnlList.GridSize.Width > 0)
                {
                    if (pnlList.GridSize.Height > 0)
                    {
                        SizeF gridSize = pnlList.GridSizeF;

                        newRect.Location =
                            new PointF((float)Math.Round((Math.Round(originalRect.X / gridSize.Width, 0) * gridSize.Width), CoverSheet.Precision),
                                        (float)Math.Round((Math.Round(originalRect.Y / gridSize.Height, 0) * gridSize.Height), CoverSheet.Precision));

                        if (adjustSize)
                        {
                            newRect.Size =
                                new SizeF((float)Math.Round(originalRect.Size.Width / gridSize.Width, 0) * gridSize.Width,
                                            (float)Math.Round(originalRect.Size.Height / gridSize.Height, 0) * gridSize.Height);

                            if (newRect.Width < gridSize.Width)
                                newRect.Width = gridSize.Width; //Turn back to default size

                            if (newRect.Height < gridSize.Height)
                                newRect.Height = gridSize.Height; //Turn back to default size
                        }
                    }
                }
            }

            // Converts from measure units to pixels using the sheet's DpiX and DpiY.
            return CUtils.GetPixelRectangle(newRect, pnlList.MeasureUnits, pnlList.DpiX, pnlList.DpiY);
        }

       
       //---------------- Interface implementation----------------------------
        #region IServiceProvider Members
        /// <summary>
        /// Getting service from DesignerHost
        /// </summary>
        /// <param name="serviceType">Service type to get</param>
        /// <returns>Requested service</returns>
        [DebuggerStepThrough]
        public object GetService(Type serviceType)
        {
            // Returns null while no host exists, so callers that go through this method instead of
            // m_DesignerHost keep working when no sheet is open.
            if (m_DesignerHost == null)
                return null;

            return m_DesignerHost.GetService(serviceType);
        }
        #endregion

        //----------------Events---------------------------------------------
        /// <summary>
        /// Event fires when work mode is changing
        /// </summary>
        public event EventHandler WorkModeChanging;
        /// <summary>
        /// Raised by SetMode after the new mode is stored.
        /// </summary>
        public event EventHandler WorkModeChanged;

        /// <summary>
        /// Raised by ComponentPropertyChanged for changes forwarded from linked components, and
        /// with this control as the sender when AddControl places a control.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raised by CloseCoversheet after the sheet is cleared.
        /// </summary>
        public event EventHandler CoversheetClosed;

        /// <summary>
        /// Raised after the toolbox selection and adding state are updated.
        /// </summary>
        public event EventHandler SelectedToolboxItemChanged;

        //---------------Destructors-----------------------------------------

         #region IDisposable Members
         protected override void Dispose(Boolean disposing)
         {
             //Unlink control
             UnlinkCoversheet();

             // UnlinkCoversheet above runs whether or not disposing is true. The components
             // container is disposed only on explicit disposal.
             if (disposing && components != null)
             {
                 components.Dispose();
             }
             base.Dispose(disposing);
         }


         #endregion

        private IContainer components;

        /// <summary>
        /// Toolbox shown in Panel1. It is created in InitializeComponent and connected to the
        /// host's toolbox service by InitializeToolbox.
        /// </summary>
        private ToolBox tbxToolbox;
        
      
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tbxToolbox = new SimpleCoversheet.Controls.Toolbox.ToolBox();
            this.m_dscDesignSurface = new SimpleCoversheet.Controls.CDesignSurfaceControl();
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Name = "CCoverSheet";
            this.Size = new System.Drawing.Size(442, 455);
            this.m_dscDesignSurface.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_dscDesignSurface.MouseTrackingOn = true;
            this.Panel2.Controls.Add(this.m_dscDesignSurface);
            this.tbxToolbox.AllowDrop = true;
            this.tbxToolbox.AllowSwappingByDragDrop = true;
            this.tbxToolbox.BackColor = System.Drawing.SystemColors.Control;
            this.tbxToolbox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tbxToolbox.InitialScrollDelay = 500;
            this.tbxToolbox.ItemBackgroundColor = System.Drawing.Color.Empty;
            this.tbxToolbox.ItemBorderColor = System.Drawing.Color.Empty;
            this.tbxToolbox.ItemHeight = 20;
            this.tbxToolbox.ItemHoverColor = System.Drawing.SystemColors.Control;
            this.tbxToolbox.ItemHoverTextColor = System.Drawing.SystemColors.ControlText;
            this.tbxToolbox.ItemNormalColor = System.Drawing.SystemColors.Control;
            this.tbxToolbox.ItemNormalTextColor = System.Drawing.SystemColors.ControlText;
            this.tbxToolbox.ItemSelectedColor = System.Drawing.Color.White;
            this.tbxToolbox.ItemSelectedTextColor = System.Drawing.SystemColors.ControlText;
            this.tbxToolbox.ItemSpacing = 2;
            this.tbxToolbox.LargeItemSize = new System.Drawing.Size(64, 64);
            this.tbxToolbox.LayoutDelay = 10;
            this.tbxToolbox.Location = new System.Drawing.Point(0, 0);
            this.tbxToolbox.Name = "tbxToolbox";
            this.tbxToolbox.ScrollDelay = 10;
            this.tbxToolbox.SelectAllTextWhileRenaming = true;
            this.tbxToolbox.SelectedTabIndex = -1;
            this.tbxToolbox.ShowOnlyOneItemPerRow = false;
            this.tbxToolbox.Size = new System.Drawing.Size(186, 455);
            this.tbxToolbox.SmallItemSize = new System.Drawing.Size(32, 32);
            this.tbxToolbox.TabHeight = 18;
            this.tbxToolbox.TabHoverTextColor = System.Drawing.SystemColors.ControlText;
            this.tbxToolbox.TabIndex = 1;
            this.tbxToolbox.TabNormalTextColor = System.Drawing.SystemColors.ControlText;
            this.tbxToolbox.TabSelectedTextColor = System.Drawing.SystemColors.ControlText;
            this.tbxToolbox.TabSpacing = 1;
            this.tbxToolbox.UseItemColorInRename = false;
            this.Panel1.Controls.Add(this.tbxToolbox);
            this.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.SplitterMoved += new System.Windows.Forms.SplitterEventHandler(this.CDesignerHostControl_SplitterMoved);
            this.ResumeLayout(false);
        }
    }
}
