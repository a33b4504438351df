/*
 * A transparent control laid over the cover sheet design surface that turns mouse, key and paint
 * input into designer events. It needs an IDesignerHost whose root component is a CCoversheet
 * placed inside a Panel. Its constructor hooks LoadComplete and creates the CRectTracker, which
 * draws the selection handles and picks cursors. A left click inside the overlay raises
 * SelectionStarted with a screen point, a right click raises ContextMenuRequested, and key presses
 * go out through KeyDownPressed. Painting first draws the controls underneath as the background,
 * then lets the tracker draw while anything is selected.
 */
using System;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;
using Simple.FileFunctions;

namespace SimpleCoverSheet.Designer
{
	/// <summary>
	/// Summary description for SelectionUIOverlay.
	/// </summary>
	public class CSelectionUIOverlay : System.Windows.Forms.Control, SimpleCoverSheet.Designer.Services.ISelectionUIOverlayService
	{
		private System.ComponentModel.Container components;
		private IDesignerHost m_DesignerHost;
		/// <summary>
		/// Shared with callers through SelectionTracker and Listeners. Only the constructor that
		/// takes a host creates it, so the parameterless constructor leaves it null.
		/// </summary>
		private CRectTracker m_tracker;
		private System.Drawing.Design.IToolboxService m_svcToolboxService;
		/// <summary>
		/// The host's root component cast to CCoversheet. The mouse handler takes its Parent to be
		/// a Panel when it restores scrolling.
		/// </summary>
		private SimpleCoverSheet.CCoversheet    m_HostControl;

		[System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint = "WindowFromPoint")]
		private static extern IntPtr WindowFromPoint(Point point);

        public event System.EventHandler<CSelectionStartedEvenArgs> SelectionStarted;
        public event System.EventHandler<CContextMenuRequestedEventArgs> ContextMenuRequested;
        public event System.Windows.Forms.KeyEventHandler KeyDownPressed;

        public CRectTracker SelectionTracker
        {
            get
            {
                return m_tracker;
            }
        }

        private System.Drawing.Design.IToolboxService ToolboxService
        {
            get
            {
                // Fetched from the host once and then cached. If the host offers no toolbox
                // service the field stays null, so the lookup repeats on every read.
                if (m_svcToolboxService == null)
                {
                    m_svcToolboxService = m_DesignerHost.GetService(typeof(System.Drawing.Design.IToolboxService))
                        as System.Drawing.Design.IToolboxService;
                }
                return m_svcToolboxService;
            }
        }

        #region Constructors
        /// <summary>
        /// Initializes a new instance of the SelectionUIOverlay class.
        /// </summary>
        public CSelectionUIOverlay()
		{
			//
			// Required for Windows Form Designer support.
			//
			InitializeComponent();
		}

		/// <summary>
		/// The LoadComplete hook lets the overlay repaint once loading ends, because InvalidateEx
		/// does nothing while the host is loading. The RootComponent cast throws
		/// InvalidCastException if the root is not a CCoversheet.
		/// </summary>
		public CSelectionUIOverlay(IDesignerHost hostDesigner) : this()
		{
			if(hostDesigner == null)
			{
				throw new ArgumentNullException(SimpleCoverSheet.Localization.Localizer.CSelectionUIOverlay_HostDesignerCouldNotBeNull);
			}

			m_DesignerHost = hostDesigner;
			m_DesignerHost.LoadComplete += new EventHandler(DesignerHost_LoadComplete);
			m_HostControl = (SimpleCoverSheet.CCoversheet)m_DesignerHost.RootComponent;
			m_tracker = new CRectTracker(m_DesignerHost);
		
		}
		#endregion

		#region Methods
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();

			this.Name = "SelectionUIOverlay";
			this.AllowDrop = true;
			this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.SelectionUIOverlay_MouseDown);
			this.Paint += new System.Windows.Forms.PaintEventHandler(this.SelectionUIOverlay_Paint);
			this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.SelectionUIOverlay_MouseMove);
			this.DragEnter += new System.Windows.Forms.DragEventHandler(this.SelectionUIOverlay_DragEnter);

		}
		
		/// <summary>
		/// Invalidates the overlay's bounds on the parent, including the parent's child controls,
		/// so the content showing through the transparent overlay is redrawn along with it.
		/// </summary>
		public void InvalidateEx()
		{
			// && binds tighter than ||, so this reads as "no parent, or a host that is still
			// loading"; a null host alone does not stop the repaint.
			if(Parent == null || m_DesignerHost != null && m_DesignerHost.Loading)
				return;

			Simple.FileFunctions.Diag.Verbose("Invalidate");
			Rectangle rect = new System.Drawing.Rectangle(this.Location, this.Size);

			Parent.Invalidate(rect, true);
		} 
		

		#endregion

        
        
        #region Overrides
        protected override System.Windows.Forms.CreateParams CreateParams
        {
            get
            {
                System.Windows.Forms.CreateParams cp = base.CreateParams;
                // WS_EX_TRANSPARENT makes Windows paint the sibling windows below before this one,
                // so they show through the overlay.
                cp.ExStyle |= 0x20;// WS_EX_TRANSPARENT 
                return cp;
            }
        }

        protected override void OnCreateControl()
        {
            base.OnCreateControl();
        }

        /// <summary>
        /// The conversion happens only when a handler is attached. Listeners always receive screen
        /// coordinates, while callers pass client coordinates.
        /// </summary>
        protected void OnSelectionStarted(Point selectionStartPoint)
        {
            if (this.SelectionStarted != null)
            {                
                selectionStartPoint = this.PointToScreen(selectionStartPoint);
                this.SelectionStarted(this, new CSelectionStartedEvenArgs(selectionStartPoint));
            }
        }

        /// <summary>
        /// X and Y are passed through unchanged; the mouse handler has already converted them to
        /// screen coordinates.
        /// </summary>
        protected void OnContextMenuRequested(int X, int Y)
        {
            if (this.ContextMenuRequested != null)
            {                
                CContextMenuRequestedEventArgs e = new CContextMenuRequestedEventArgs(X, Y);
                this.ContextMenuRequested(this, e);
            }
        }

        /// <summary>
        /// Every preview key is forwarded as a KeyEventArgs built from the same KeyData. The base
        /// method is not called.
        /// </summary>
        protected override void OnPreviewKeyDown(PreviewKeyDownEventArgs e)
        {
            KeyEventHandler handler = this.KeyDownPressed;
            if(handler != null)
            {
                KeyEventArgs args = new KeyEventArgs(e.KeyData);
                handler(this, args);
            }
            
        }

        /// <summary>
        /// Paints the controls under the overlay as its background: Mono ignores WS_EX_TRANSPARENT
        /// and would leave the overlay black.
        /// </summary>
        protected override void OnPaintBackground(System.Windows.Forms.PaintEventArgs pevent)
        {
            CControlRenderer.PaintSiblingsBelow(this, pevent.Graphics);
        }
        
        #endregion

        #region Event Handling
        protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		private void DesignerHost_LoadComplete(object sender, EventArgs e)
		{
			InvalidateEx();
		}

		/// <summary>
		/// Converts Bounds from parent coordinates to screen coordinates and then into this
		/// control's client space. For example, bounds of (10,20,100,50) become about (0,0,100,50)
		/// when the overlay has no border. MouseDown tests clicks against this rectangle.
		/// </summary>
		private System.Drawing.Rectangle GetFormRect()
			{
			System.Drawing.Rectangle rect = this.Bounds;
			rect = Parent.RectangleToScreen(rect);
			rect = RectangleToClient(rect);
			return rect;
		}


		private void SelectionUIOverlay_MouseDown(object sender, MouseEventArgs e)
		{
			// Clicks are ignored until the host has a root component, since focus handling and
			// selection both depend on it.
			if(m_DesignerHost == null || m_DesignerHost.RootComponent == null)
			{
				return;
			}

			Point ptMouse = new Point(e.X, e.Y);
			
			Rectangle rectForm = this.GetFormRect();

			if(!this.Focused)
            {
                System.Windows.Forms.Panel pnl = (System.Windows.Forms.Panel)m_HostControl.Parent;

                // when we show a popup window   
                // it brings focus on the host form's title bar ,  
                // hence we need to capture it back 

                // we need to get the pannel's AutoscrollPosition ... 
                // focus will set it to (0,0) and hence the control's containing panel would shift to top left position 

                System.Drawing.Point scrollPoint = pnl.AutoScrollPosition;
                this.Focus();

                // AutoScrollPosition reads back negative offsets but must be set with positive
                // ones, hence the sign flip. A read of (-40,-120) is restored by setting (40,120).
                pnl.AutoScrollPosition = new System.Drawing.Point(-scrollPoint.X, -scrollPoint.Y);
            }

			if(rectForm.Contains(ptMouse))
			{				
				if(e.Button == System.Windows.Forms.MouseButtons.Left)
				{
					this.OnSelectionStarted(ptMouse);					
				}
				else if(e.Button == System.Windows.Forms.MouseButtons.Right)
				{					
 					// A right click is converted to screen coordinates here. A left click passes
 					// client coordinates and lets OnSelectionStarted convert them.
 					Point clientPointToScreen = this.PointToScreen(e.Location);
					
					this.OnContextMenuRequested(clientPointToScreen.X, clientPointToScreen.Y);
				
				}
			}			
		}
		
		/// <summary>
		/// While components are selected and no toolbox item is armed, the tracker may set a move
		/// or resize cursor for the screen point. If the root itself is selected, the ||
		/// short-circuits and the tracker is not asked; in that case, or when the tracker returns
		/// false, the cursor falls back to Default.
		/// </summary>
		private void SelectionUIOverlay_MouseMove(object sender, MouseEventArgs e)
		{
			Point ptMouse = this.PointToScreen(e.Location);
			ISelectionService svcSelection = GetSelectionService();
			if(svcSelection != null && this.ToolboxService != null && svcSelection.SelectionCount>0 &&
				this.ToolboxService.GetSelectedToolboxItem() == null){
				if(svcSelection.GetComponentSelected(m_DesignerHost.RootComponent) == true ||
					m_tracker.SetCursor(0, ptMouse) == false){
					SetCursor(Cursors.Default);
				}
			}
		}

		private void SelectionUIOverlay_DragEnter(object sender, DragEventArgs e)
		{
			// Accept the drag...
			e.Effect = DragDropEffects.Copy;
		}

		private void SelectionUIOverlay_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{
			ISelectionService svcSelection = GetSelectionService();
			if(svcSelection != null)
			{
				
				if(svcSelection.SelectionCount > 0)
				{
					
					// The tracker draws in parent coordinates, so the drawing is shifted by minus
					// the overlay's location. With the overlay at (15,30), a handle at parent
					// point (115,130) lands at client point (100,100).
					e.Graphics.TranslateTransform(-this.Location.X, -this.Location.Y);
					
					m_tracker.Draw(e.Graphics);
				}
			}		
		}
		#endregion

		private ISelectionService GetSelectionService()
		{
			return m_DesignerHost.GetService(typeof(ISelectionService)) as ISelectionService;
		}

		#region ISelectionUIOverlayService Members

		public void SetCursor(System.Windows.Forms.Cursor cursorToSet)
		{
			this.Cursor = cursorToSet;
		}


		/// <summary>
		/// A direct pass-through to the tracker's MessageReceivers array.
		/// </summary>
		public Control[] Listeners
		{
			get
			{
				return m_tracker.MessageReceivers;
			}
			set
			{
				m_tracker.MessageReceivers = value;
			}
		}

		/// <summary>
		/// These explicit interface events forward to the Control's own focus events, so
		/// subscribers through the service see the overlay's real focus changes.
		/// </summary>
		event System.EventHandler SimpleCoverSheet.Designer.Services.ISelectionUIOverlayService.LostFocus
		{
			add
			{
				base.LostFocus += value;
			}
			remove
			{
				base.LostFocus -= value;
			}
		}

		event System.EventHandler SimpleCoverSheet.Designer.Services.ISelectionUIOverlayService.GotFocus
		{
			add
			{
				base.GotFocus += value;
			}
			remove
			{
				base.GotFocus -= value;
			}
		}

		void SimpleCoverSheet.Designer.Services.ISelectionUIOverlayService.Show()
		{
			this.Show();
		}

		void SimpleCoverSheet.Designer.Services.ISelectionUIOverlayService.BringToFront()
		{
			this.BringToFront();
		}

		#endregion
	}
}
