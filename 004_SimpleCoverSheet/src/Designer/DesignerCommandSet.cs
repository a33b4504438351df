using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.IO;
using System.Collections;
using System.Runtime.Serialization.Formatters.Binary;
using System.ComponentModel.Design.Serialization;
using System.Collections.Generic;
using System.Drawing;
using SimpleCoversheet.Controls;
using SimpleCoverSheet.Designer.Services;

namespace SimpleCoverSheet.Designer
{
  public class CDesignerCommandSet
  {
    # region - Data Members -

    private IDesignerHost m_Host;
    private ISelectionService m_svcSelectionService;
    private ISelectionUIOverlayService m_svcSelectionOverlayService;
    private MenuCommand m_mcmdCopyCommand;
    private MenuCommand m_mcmdCutCommand;
    private MenuCommand m_mcmdPasteCommand;
    private MenuCommand m_mcmdDeleteCommand;
    private String m_sFullName;

    # endregion

    # region - Properties -

    private ISelectionService SelectionService
    {
      get
      {
        // Verify/Initialize the Selection Service...
        if ((m_Host != null) && (m_svcSelectionService == null))
          m_svcSelectionService = m_Host.GetService(typeof(ISelectionService)) as ISelectionService;
        return m_svcSelectionService;
      }
    }

    private ISelectionUIOverlayService SelectionOverlayService
    {
      get
      {
        // Verify/Initialize the Selection Service...
        if ((m_Host != null) && (m_svcSelectionOverlayService == null))
          m_svcSelectionOverlayService = m_Host.GetService(typeof(ISelectionUIOverlayService)) as ISelectionUIOverlayService;
        return m_svcSelectionOverlayService;
      }
    }

    #endregion

    #region - Public Methods -

    public CDesignerCommandSet( IDesignerHost host )
    {
      // The clipboard format name is used to determine whether to show the Paste command.
      this.m_sFullName = this.GetType().FullName;

      this.m_Host = host;
      if (SelectionService != null)
        SelectionService.SelectionChanged += new EventHandler(SelectionService_SelectionChanged);

      if (SelectionOverlayService != null)
      {
        SelectionOverlayService.GotFocus += new EventHandler(FocusChanged);
        SelectionOverlayService.LostFocus += new EventHandler(FocusChanged);
      }

      m_Host.Activated += new EventHandler(m_Host_Activated);
      AddCommands();
    }



    # endregion

    #region - Protected Methods -

    private void FocusChanged(object sender, EventArgs e )
    {
      UpdateDeleteCommandStatus();
    }

    /// <summary>
    /// This method loops through the commands and ensures they are all added to the menu command service
    /// </summary>
    private void AddCommands()
    {
      IMenuCommandService mcs = (IMenuCommandService) m_Host.GetService(typeof(IMenuCommandService));
      if (mcs != null)
      {
        AddCommand(mcs, m_mcmdPasteCommand = new MenuCommand(new EventHandler(PasteCommandHandler), StandardCommands.Paste));
        AddCommand(mcs, m_mcmdCopyCommand  = new MenuCommand(new EventHandler(CopyCommandHandler),  StandardCommands.Copy));
        AddCommand(mcs, m_mcmdCutCommand   = new MenuCommand(new EventHandler(CutCommandHandler),   StandardCommands.Cut ));
        AddCommand(mcs, m_mcmdDeleteCommand= new MenuCommand(new EventHandler(DeleteCommandHandler),StandardCommands.Delete ));
        AddCommand(mcs, new EventHandler(SelectAllCommandHandler), StandardCommands.SelectAll);
      }
    }

    /// <summary>
    /// Selects every control on the sheet (the sheet itself stays unselected)
    /// </summary>
    private void SelectAllCommandHandler(object sender, EventArgs e)
    {
      Control root = m_Host.RootComponent as Control;
      if ((SelectionService != null) && (root != null))
      {
        Control[] controls = new Control[root.Controls.Count];
        root.Controls.CopyTo(controls, 0);
        SelectionService.SetSelectedComponents(controls, SelectionTypes.Replace);
      }
    }

    /// <summary>
    /// This method ensures the specified command is present in the specified command service
    /// </summary>
    /// <param name="menuCommandService"></param>
    /// <param name="handler"></param>
    /// <param name="commandID"></param>
    private void AddCommand(IMenuCommandService menuCommandService, EventHandler handler, CommandID commandID)
    {
      MenuCommand menuCommand = new MenuCommand(handler, commandID);
      AddCommand(menuCommandService, menuCommand);
    }

    /// <summary>
    /// Add the command, overwriting existing command if necessary.
    /// </summary>
    /// <param name="menuCommandService"></param>
    /// <param name="menuCommandToAdd"></param>
    private void AddCommand(IMenuCommandService menuCommandService, MenuCommand menuCommandToAdd)
    {
      MenuCommand menuCommandExisting = menuCommandService.FindCommand(menuCommandToAdd.CommandID);
      if (menuCommandExisting != null)
        menuCommandService.RemoveCommand(menuCommandExisting);
      menuCommandService.AddCommand(menuCommandToAdd);
    }

    /// <summary>
    /// Delegate that represents CopyCommand
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void CopyCommandHandler(object sender, EventArgs e)
    {
      // Do not copy the parent control
      if ((SelectionService !=null) && (SelectionService.SelectionCount > 0) && (!SelectionService.GetComponentSelected(m_Host.RootComponent)))
      {
        Cursor tempCursor = Cursor.Current;
        try
        {
          Cursor.Current = Cursors.WaitCursor;

          IDesignerSerializationService ds = (IDesignerSerializationService) m_Host.GetService(typeof( IDesignerSerializationService ));
          if (ds != null)
          {
            MemoryStream stream = new MemoryStream();
            BinaryFormatter fmt = new BinaryFormatter();
            fmt.Serialize(stream, ds.Serialize(SelectionService.GetSelectedComponents()));
            byte[] data = stream.GetBuffer();
            Clipboard.SetDataObject(new DataObject(this.m_sFullName, data));
          }
          UpdateClipboardCommandsStatus();
        }
        finally
        {
          Cursor.Current = tempCursor;
        }
      }
    }

    private void CutCommandHandler(object sender, EventArgs e)
    {
      this.CopyCommandHandler(sender, e);
      this.DeleteCommandHandler(sender, e);
    }

    private void DeleteCommandHandler(object sender, EventArgs e)
    {
      Cursor tempCursor = Cursor.Current;
      try
      {
        Cursor.Current = Cursors.WaitCursor;

        if ((SelectionService != null) && (m_Host != null) && (SelectionService.SelectionCount > 0))
        {
          ICollection comps = SelectionService.GetSelectedComponents();
          foreach (Component comp in comps)
            m_Host.DestroyComponent(comp);
        }
      }
      finally
      {
        Cursor.Current = tempCursor;
      }
    }


    /// <summary>
    /// Delegate that represents PasteCommand
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void PasteCommandHandler(object sender, EventArgs e)
    {
      Cursor tempCursor = Cursor.Current;
      try
      {
        Cursor.Current = Cursors.WaitCursor;

        ICollection controlsCollection = null;

        IList<Control> pastedControls = null;

        // Get the item out of the clipboard and turn it into a collection.
        if (this.m_Host != null)
        {
          byte[] clipboardData = Clipboard.GetDataObject().GetData(this.m_sFullName) as byte[];
          if (clipboardData != null)
          {
            MemoryStream stream = new System.IO.MemoryStream(clipboardData);
            if (stream != null)
            {
              IDesignerSerializationService ds = (IDesignerSerializationService) m_Host.GetService(typeof(IDesignerSerializationService));
              if (ds != null)
              {
                BinaryFormatter fmt = new BinaryFormatter();
                object data = fmt.Deserialize(stream);
                controlsCollection = ds.Deserialize(data);
              }
            }
          }
          if ((controlsCollection == null) || (controlsCollection.Count == 0))
            return;

          BindControls(controlsCollection);

          // add any components to our parent component (must have been copied).
          if ((controlsCollection != null) && (controlsCollection.Count > 0))
          {
            IComponent thisComponent = m_Host.RootComponent;
            pastedControls = new List<Control>();
            foreach (Object component in controlsCollection)
            {
              IComponent comp = component as IComponent;
              string controlName = null;

              if (comp != null)
              {
                INameableComponent nameableControl = comp as INameableComponent;
                if (nameableControl != null)
                  controlName = nameableControl.Name;

                if (m_Host.Container.Components[controlName] != null)
                  controlName = null;

                comp.Site = new CComponentSite(m_Host, comp);
                m_Host.Container.Add(comp, controlName);
                
                if (comp is Control)
                  pastedControls.Add((Control)comp);
              }
            }

            if (pastedControls.Count > 0)
              UpdatePastePositions((IList)pastedControls);

            SelectionService.SetSelectedComponents(controlsCollection, SelectionTypes.Replace);
          }
        }
      }
      finally
      {
        Cursor.Current = tempCursor;
      }
    }

    /// <summary>
    /// Updates the status of the clipboard-related commands
    /// </summary>
    internal void UpdateClipboardCommandsStatus()
    {
      // Do not copy the parent control
      bool enablePasteMenuCommands = (SelectionService != null) && (SelectionService.SelectionCount > 0) && (!SelectionService.GetComponentSelected(m_Host.RootComponent));
      bool enableInsertMenuCommands = Clipboard.ContainsData(this.m_sFullName);
      if (m_mcmdCopyCommand != null)
        m_mcmdCopyCommand.Enabled = enablePasteMenuCommands;
      if (m_mcmdCutCommand != null)
        m_mcmdCutCommand.Enabled = enablePasteMenuCommands;
      if (m_mcmdPasteCommand != null)
        m_mcmdPasteCommand.Enabled = enableInsertMenuCommands;
      UpdateDeleteCommandStatus();
    }

    private void UpdateDeleteCommandStatus()
    {
      // Do not delete the parent control
      m_mcmdDeleteCommand.Enabled = (SelectionService != null) && (SelectionService.SelectionCount > 0) && (!SelectionService.GetComponentSelected(m_Host.RootComponent)) && CheckDesignSurfaceFocussed();
    }


    private void UpdatePastePositions(IList controls)
    {
      if (controls.Count == 0)
        return;

      // we get the first pasted control, so we can use it later to identify the container of the objects...
      Control lastPastedControl = (Control) controls[0]; 
      Control pasteInto         = lastPastedControl.Parent; 

      // We create two Points representing the corners of the set of pasted 
      // controls.  The left-top corner is cornerSelectionTopLeft and the 
      // right-bottom corner is controls cornerSelectionBottomRight.
      Point cornerSelectionTopLeft     = lastPastedControl.Location; 
      Point cornerSelectionBottomRight = cornerSelectionTopLeft;

      // Set the corner points based on the locations and sizes of the pasted controls.
      foreach (Control control in controls)
      {
        Point controlLocation = control.Location;
        Size  controlSize     = control.Size;

        // Adjust selection bounds as necessary
        if (cornerSelectionTopLeft.X > controlLocation.X)
          cornerSelectionTopLeft.X = controlLocation.X;
        if (cornerSelectionTopLeft.Y > controlLocation.Y)
          cornerSelectionTopLeft.Y = controlLocation.Y;
        if (cornerSelectionBottomRight.X < (controlLocation.X + controlSize.Width))
          cornerSelectionBottomRight.X = controlLocation.X + controlSize.Width;
        if (cornerSelectionBottomRight.Y < (controlLocation.Y + controlSize.Height))
          cornerSelectionBottomRight.Y = controlLocation.Y + controlSize.Height;
      }

      // The net change of position that we have to apply to all controls if we
      // want to make the selection set hug the upper-left corner of the parent.
      Point netOffset = new Point( -cornerSelectionTopLeft.X, -cornerSelectionTopLeft.Y ); 

      // Consider the target parent and what it can display in terms of the set of
      // pasted controls.  If the tiled controls collide with a child of the parent,
      // the tiling is moved over in a cascade by the grid size.

      if (pasteInto != null)
      {
        // We walk the children of the parent to determine whether the tiled position
        // of the first pasted control collides with one of them.  If it does, the
        // sliding offset is moved by one grid size and the test is repeated.  If the
        // next sliding offset does not fit in the parent any more, the tiling starts
        // again from the top-left corner, which is tried only once.

        Size    pasteSize    = Size.Empty;
        Size    ourSize      = pasteInto.ClientSize;

        // whether the tiling has already been restarted from the top-left corner
        bool slidingCollisionOnSecondPasteTile = false;

        // Starting point for figuring out paste offsets - roughly the 
        // center of the target parent
        Point slidingOffsetOfTile = new Point( ourSize.Width / 2, ourSize.Height / 2 ); 
        
        // back the sliding offset off to the left by half the paste selection width...
        slidingOffsetOfTile.X -= ( cornerSelectionBottomRight.X - cornerSelectionTopLeft.X ) / 2;

        // ...and up by half the paste selection height
        slidingOffsetOfTile.Y -= ( cornerSelectionBottomRight.Y - cornerSelectionTopLeft.Y ) / 2;
        
        // set up the boolean to govern the outer loop
        // boolean - whether or not any controls have been tiled
        bool controlsHaveBeenTiled; 

        do
        {
          // outer loop - The pasted controls are tiled via an adjusted location
          // offset.

          // set the control back to "nobody's perfect"
          controlsHaveBeenTiled = false;

          // We must loop over all children of the target control - we're looking for collisions
          foreach (Control control in pasteInto.Controls)
          {
            Rectangle controlBounds = control.Bounds;
            
            // if the pasted controls come from the same container as the target - probably a
            // multi-select based on a user control - then we have to do special things.
            if (controls.Contains( control ))
            {
              // if not all the controls have exactly the same size, skip this one
              if (!control.Size.Equals( ourSize ))
                continue;
  
              // apply the sliding tiling adjustment
              controlBounds.Offset( netOffset );
            }
  
            Rectangle tiledControlBounds = ( (Control) controls[0] ).Bounds;
            
            // apply the sliding tiling adjustment, and then move the new target
            // by the current sliding offset
            tiledControlBounds.Offset( netOffset );
            tiledControlBounds.Offset( slidingOffsetOfTile );

            // comparing a tiling candidate to an existing control, on each iteration ...
            if (tiledControlBounds.Equals( controlBounds ))
            {
              controlsHaveBeenTiled = true;

              if (pasteSize.IsEmpty)
              {
                // we find the Designer-wide grid size, and use it to stretch our tiling size below
                IComponent rootComponent = ((IDesignerHost) m_Host.GetService(typeof(IDesignerHost))).RootComponent;
                if (rootComponent != null && rootComponent is Control)
                {
                  PropertyDescriptor gridProperty = TypeDescriptor.GetProperties(rootComponent)["GridSize"];
                  if (gridProperty != null)
                    pasteSize = (Size) gridProperty.GetValue(rootComponent);
                }
                // we're out of luck.  Well, see next paragraph.
                if (pasteSize.IsEmpty)
                {
                  // brute force grid sizes, here...
                  pasteSize.Width  = 8;
                  pasteSize.Height = 8;
                }
              } 

              // stretch the prospective tiling by the grid size
              slidingOffsetOfTile += pasteSize;

              // test for terminating conditions - if neither of the next sliding offsets
              // of our tiled controls can fit on our container parent, we've got to defer
              // to this fact...
              int x, y;
              if (controls.Count > 1)
              {
                // we're pasting a tiled set of controls...
                x = slidingOffsetOfTile.X + cornerSelectionBottomRight.X - cornerSelectionTopLeft.X;
                y = slidingOffsetOfTile.Y + cornerSelectionBottomRight.Y - cornerSelectionTopLeft.Y;
              } 
              else
              {
                // we're pasting a single control...
                x = slidingOffsetOfTile.X + pasteSize.Width;
                y = slidingOffsetOfTile.Y + pasteSize.Height;
              }
              // and if our potential tilings will fit, we're out of here!
              if ((x <= ourSize.Width) && (y <= ourSize.Height))
                break;

              // ...otherwise, the next sliding offset's no good, so 
              // we need to back all the way up to the top of the target so
              // that the containing set of controls build outward from the
              // top-left position.
              slidingOffsetOfTile.X = 0;
              slidingOffsetOfTile.Y = 0;

              // if this is the second time we went through this, we give up.
              if (slidingCollisionOnSecondPasteTile)
              {
                controlsHaveBeenTiled = false;
                break;
              }
              slidingCollisionOnSecondPasteTile = true;

              break;
            }

          }

        } while (controlsHaveBeenTiled);
     
        netOffset.Offset( slidingOffsetOfTile.X, slidingOffsetOfTile.Y );
      }
      if (pasteInto != null)
        pasteInto.SuspendLayout();
      try
      {
        foreach (Control control in controls)
        {
          Point controlLocation = control.Location;
          controlLocation.Offset( netOffset.X, netOffset.Y );
          control.Location = controlLocation;
        }
      }
      finally
      {
        if (pasteInto != null)
          pasteInto.ResumeLayout();
      }
    }


    /// <summary>
    /// Check to see if the design surface has focus
    /// </summary>
    /// <returns>[True] if the surface has the focus</returns>
    private bool CheckDesignSurfaceFocussed()
    {
      return (m_Host != null) && (SelectionOverlayService != null) && SelectionOverlayService.Focused;
    }

    #endregion

    #region - Event Handlers -

    private void SelectionService_SelectionChanged(object sender, EventArgs e)
    {
      this.UpdateClipboardCommandsStatus();
    }

    private void m_Host_Activated(object sender, EventArgs e)
    {
      this.UpdateClipboardCommandsStatus();
    }

    #endregion

    /// <summary>
    /// Deserialization may populate new CCustomizedUserControl and CBindingSource objects
    /// which refers to indirect DataSource and DataConnection properies as strings.  This
    /// method normalizes the corresponding DataConnection and DataSource properies as object
    /// references.
    /// </summary>
    /// <param name="controlsCollection"></param>
    private void BindControls(ICollection controlsCollection)
    {
      // save the serialized names of objects to a table
      Dictionary<string,IComponent> mapNameToComponents = new Dictionary<string, IComponent>();
      foreach (Object dataComponent in controlsCollection)
      {
        INameableComponent nam = dataComponent as INameableComponent;
        IComponent tmpComp = dataComponent as IComponent; 
        if ((nam != null)&&(tmpComp!=null))
        {
          mapNameToComponents.Add(nam.Name,tmpComp);
        }
      }

      // find all binding sources
      foreach (Object dataComponent in controlsCollection)
      {
        CBindingSource src = dataComponent as CBindingSource;
        if (src != null)
        {
          // find a mapped data connection...
          string connectionName = src.ConnectionName;
          IComponent dataConnection = null;
          if (string.IsNullOrEmpty(connectionName) == false)
            mapNameToComponents.TryGetValue(connectionName, out dataConnection);

          // and configuire it, if necessary..
          src.SetDataSourceConfiguration((CDataSourceConnection)dataConnection, src.TableName, src.DataSourceColumns);
        }
      }

      // find all user defined controls
      foreach (Object dataComponent in controlsCollection)
      {
        CCustomizedUserControl userControl = dataComponent as CCustomizedUserControl;
        if (userControl != null)
        {
          // find the mapped reference for the data source, 
          // if the string association was already mapped.
          String dataSourceName = userControl.DataSource as String;
          IComponent dataSource = null;

          if ((dataSourceName != null) && (!mapNameToComponents.TryGetValue(dataSourceName, out dataSource)) && (this.m_Host != null))
          {
            // if we can fetch the data source references from the 
            // Designer's repository...
            IDataSourceProviderService provider = this.m_Host.GetService(typeof(SimpleCoverSheet.Designer.Services.IDataSourceProviderService)) as SimpleCoverSheet.Designer.Services.IDataSourceProviderService;

            if (provider != null)
            {
              // iterate over all reference tables
              CBindingSource[] refTables = provider.GetDataSourcesList();
              if (refTables != null)
              {
                for (int q = 0; q < refTables.Length; q++)
                {
                  // find a matching reference that is bound to the data source...
                  if (refTables[q].Name == dataSourceName)
                  {
                    dataSource = refTables[q];
                    break;
                  }
                }
              }
            }
          }

          // in any case, we now rebind the data source - this is the final point at which
          // data sources should be bound on paste.
          userControl.DataSource = dataSource;
        }
      }
    }
  }

  #region - CDefaultServiceContainer -

  /// <summary>
  /// This is a ServiceContainer subclass that we create for each root designer.  When
  /// a subtree designer is created under it, we pass it the parent service provider so it
  /// can get services that may not be present in the subtree service container
  /// </summary>
  public class CDefaultServiceContainer : IServiceContainer, IServiceProvider
  {
    IServiceContainer m_scServiceContainer;
    IServiceContainer m_ParentServiceContainer;

    public CDefaultServiceContainer()
    {
      this.m_scServiceContainer = new ServiceContainer();
    }

    public CDefaultServiceContainer(IServiceContainer parent)
    {
      this.m_ParentServiceContainer = parent;
      this.m_scServiceContainer = new ServiceContainer(parent);
    }

    public void AddService(Type serviceType, object serviceInstance)
    {
      if (this.IsServiceMissing(serviceType))
        m_scServiceContainer.AddService(serviceType, serviceInstance);
    }

    public void AddService(Type serviceType, ServiceCreatorCallback callback)
    {
      if (this.IsServiceMissing(serviceType))
        m_scServiceContainer.AddService(serviceType, callback);
    }

    public void AddService(Type serviceType, object serviceInstance, bool promote)
    {
      if (this.IsServiceMissing(serviceType))
        m_scServiceContainer.AddService(serviceType, serviceInstance, promote);
    }

    public void AddService(Type serviceType, ServiceCreatorCallback callback, bool promote)
    {
      if (this.IsServiceMissing(serviceType))
        m_scServiceContainer.AddService(serviceType, callback, promote);
    }

    public void RemoveService(Type serviceType)
    {
      m_scServiceContainer.RemoveService(serviceType);
    }

    public void RemoveService(Type serviceType, bool promote)
    {
      m_scServiceContainer.RemoveService(serviceType, promote);
    }

    internal void ClearServices()
    {
      if (this.m_ParentServiceContainer == null)
        this.m_scServiceContainer = new ServiceContainer();
      else
        this.m_scServiceContainer = new ServiceContainer(this.m_ParentServiceContainer);
    }

    [System.Diagnostics.DebuggerStepThrough]
    public object GetService(Type serviceType)
    {
      return this.m_scServiceContainer.GetService(serviceType);
    }

    private bool IsServiceMissing(Type serviceType)
    {
      return (this.m_scServiceContainer.GetService(serviceType) == null);
    }
  }

  #endregion
}
