/*
 * A designer service that creates, lists and configures the cover sheet's data connections and
 * binding sources. It creates components through the IDesignerHost, but they enter the two lists
 * only through NotifyDataComponentAdded. They leave the lists when the component change service
 * reports their removal. The Invoke methods wrap the add and configure wizards, destroy a new
 * component whose dialog is not confirmed, and send any exception to ExceptionProcessor instead of
 * throwing. Activating the host refreshes each binding source, and deactivating it calls LoadData
 * on each.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Collections.Specialized;
using SimpleCoverSheet;
using SimpleCoversheet.Controls;
using SimpleCoversheet.Controls.Utils;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet.Designer.Services
{
	/// <summary>
	/// Summary description for CDataSourceProviderService.
	/// </summary>
	public class CDataSourceProviderService : IDataSourceProviderService
	{
		
		#region Constructors
		/// <summary>
		/// Needs an IComponentChangeService already registered on the host. Without one,
		/// construction throws and component removals are never tracked.
		/// </summary>
		public CDataSourceProviderService(IDesignerHost host)
		{			
			m_Host = host;			
			m_Host.Activated += new EventHandler(Host_Activated);
            m_Host.Deactivated += new EventHandler(Host_Deactivated);
            IComponentChangeService svcComponentChangeService = m_Host.GetService(typeof(IComponentChangeService)) as IComponentChangeService;
            if (svcComponentChangeService != null)
            {
                svcComponentChangeService.ComponentRemoved += new ComponentEventHandler(svcComponentChangeService_ComponentRemoved);
            }
            else
            {
                throw new Exception("Couldd not initialize 'CDataSourceProviderService'.");               
            }
            
		}
		#endregion

		#region Methods
		/// <summary>
		/// The type must equal CBindingSource exactly, so derived types are rejected as well. The
		/// host creates and sites the component, but the list entry comes separately through
		/// NotifyDataComponentAdded.
		/// </summary>
		public CBindingSource AddDataSourceInstance(Type dataSourceType)
		{

			if(dataSourceType == null)
			{
				throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "dataSourceType"));
			}

			if(dataSourceType != typeof(CBindingSource))
			{
				throw new NotSupportedException(Localizer.Error_UnsupportedDataSourceSpecified);
			}

			return m_Host.CreateComponent(dataSourceType) as CBindingSource;

			
		}

		/// <summary>
		/// Follows the same rules as AddDataSourceInstance, with CDataSourceConnection as the only
		/// accepted type.
		/// </summary>
		public CDataSourceConnection AddDataConnectionInstance(Type dataConnectionType)
		{
			if(dataConnectionType == null)
			{
				throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "dataConnectionType"));
			}

			if(dataConnectionType != typeof(CDataSourceConnection))
			{
				throw new NotSupportedException(Localizer.Error_UnsupportedDataConnectionTypeSpecified);
			}

			return m_Host.CreateComponent(dataConnectionType) as CDataSourceConnection;

		}
		
		/// <summary>
		/// Compares each source's Connection with the argument by reference and skips null entries.
		/// Returns an empty array when nothing matches.
		/// </summary>
		public string[] GetDataSourcesNames(CDataSourceConnection parentDataConnection)
		{
			if(parentDataConnection == null)
			{
				throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "parentDataConnection"));
			}

			StringCollection sc = new StringCollection();

			for(int i = 0; i < m_lstDataSources.Count; i++)
			{
				if(m_lstDataSources[i] != null && m_lstDataSources[i].Connection == parentDataConnection)
				{
					sc.Add(m_lstDataSources[i].Name);
				}
			}
			string[] strs = new string[sc.Count];
			sc.CopyTo(strs, 0);

			return strs;
		}
		
		/// <summary>
		/// Uses the first known connection whose Name matches exactly, case-sensitively. Returns
		/// null, not an empty array, when no connection has that name.
		/// </summary>
		public string[] GetDataSourcesNames(string dataConnectionName
			)
		{
			if(dataConnectionName == null)
			{
				throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "dataConnectionName"));
			}

			CDataSourceConnection dsc = null;
			foreach(CDataSourceConnection cdsc in m_lstDataConnections)
			{
				if(cdsc != null && cdsc.Name == dataConnectionName)
				{
					dsc = cdsc;
					break;
				}
			}

			if(dsc == null)
			{
				return null;
			}

			return GetDataSourcesNames(dsc);

		}

		
		/// <summary>
		/// Null entries are skipped, so this array can be shorter than the one from
		/// GetConnectionsList.
		/// </summary>
		public string[] GetDataConnectionsNames()
		{
			StringCollection sc = new StringCollection();

			foreach(CDataSourceConnection sdc in m_lstDataConnections)
			{
				if(sdc != null)
				{
					sc.Add(sdc.Name);
				}
			}
			string[] strs = new string[sc.Count];
			sc.CopyTo(strs, 0);

			return strs;
		}


		/// <summary>
		/// Returns a new array, so callers cannot change the tracked list, though the connection
		/// objects themselves are shared.
		/// </summary>
		public CDataSourceConnection[] GetConnectionsList()
		{
			CDataSourceConnection[] dscs = new CDataSourceConnection[m_lstDataConnections.Count];
			m_lstDataConnections.CopyTo(dscs, 0);
			return (dscs);
		}

		public CBindingSource[] GetDataSourcesList()
		{
			CBindingSource[] dscs = new CBindingSource[m_lstDataSources.Count];
			m_lstDataSources.CopyTo(dscs, 0);
			return(dscs);
		}

		/// <summary>
		/// A null filter gives an empty array, not every source.
		/// </summary>
		public CBindingSource[] GetDataSourcesList(CDataSourceConnection filterDataConnection)
		{
			List<CBindingSource> bdgs = new List<CBindingSource>();

			foreach(CBindingSource bd in m_lstDataSources)
			{
				if(filterDataConnection != null && bd.Connection == filterDataConnection)
				{
					bdgs.Add(bd);
				}
			}

			CBindingSource[] bindings = new CBindingSource[bdgs.Count];
			bdgs.CopyTo(bindings);
			return bindings;
		}



		/// <summary>
		/// Creates a binding source and opens the add wizard on it. If the dialog is not confirmed,
		/// the component is destroyed, removed from the list in case it was registered in the
		/// meantime, disposed, and null is returned. After a reported exception, the method returns
		/// whatever ds held at that moment.
		/// </summary>
		public CBindingSource InvokeAddNewDataSource(IWin32Window parentWindow, System.Windows.Forms.FormStartPosition startPosition)
		{
			CBindingSource ds = null;
			try
			{				
				ds = AddDataSourceInstance(typeof(CBindingSource));					
				frmAddDataSource frm = new frmAddDataSource(m_Host, ds, ESCSWizardMode.modeAdd);
				frm.StartPosition = startPosition;
				if( frm.ShowDialog(parentWindow) != DialogResult.OK)
				{						
					m_Host.DestroyComponent(ds);
					m_lstDataSources.Remove(ds);
					ds.Dispose();
					
					ds = null;
				}
				
                frm.Close();
            
                frm.Dispose();
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}

			return ds;
		}
	
		/// <summary>
		/// Follows the same flow as InvokeAddNewDataSource, for a data connection and its wizard.
		/// </summary>
		public CDataSourceConnection InvokeAddNewDataConnection(IWin32Window parentWindow, System.Windows.Forms.FormStartPosition startPosition)
		{
			CDataSourceConnection dscn = null;
			try
			{				
				dscn = AddDataConnectionInstance(typeof(CDataSourceConnection));					
				frmAddDataConnection frm = new frmAddDataConnection(m_Host, dscn, ESCSWizardMode.modeAdd);
				frm.StartPosition = startPosition;
				if( frm.ShowDialog(parentWindow) != DialogResult.OK)
				{						
					m_Host.DestroyComponent(dscn);
					m_lstDataConnections.Remove(dscn);
					dscn.Dispose();					
					dscn = null;
				}				
                frm.Close();
                frm.Refresh();
                frm.Dispose();                
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}

			return dscn;
		}

		/// <summary>
		/// Opens the wizard on an existing binding source in the given mode. Returns true only when
		/// the dialog returns OK; a cancel or a reported exception gives false, and nothing is
		/// destroyed.
		/// </summary>
		public bool InvokeConfigureDataSource(IWin32Window parentWindow, System.Windows.Forms.FormStartPosition startPosition, CBindingSource bindingSource, ESCSWizardMode mode)
		{
			bool bRes = false;
			try
			{
				
				frmAddDataSource frm = new frmAddDataSource(m_Host, bindingSource, mode);
                frm.StartPosition = startPosition;
                if (frm.ShowDialog(parentWindow) == DialogResult.OK)
				{						
					bRes = true;
				}				
                frm.Close();
                frm.Dispose();                
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}

			return bRes;
		}

		/// <summary>
		/// Works like InvokeConfigureDataSource, for an existing data connection.
		/// </summary>
		public bool InvokeConfigureDataConnection(IWin32Window parentWindow, System.Windows.Forms.FormStartPosition startPosition, CDataSourceConnection dataSourceConnection, ESCSWizardMode mode)
		{
			bool bRes = false;
			try
			{
				frmAddDataConnection frm = new frmAddDataConnection(m_Host, dataSourceConnection, mode);
                frm.StartPosition = startPosition;
                if (frm.ShowDialog(parentWindow) == DialogResult.OK)
				{						
					bRes = true;
				}
                frm.Close();
                frm.Dispose();                				
			}
			catch(Exception ex)
			{
				ExceptionProcessor.Process(new ApplicationException(Localizer.Error_UnexpectedErrorOccured, ex));
			}

			return bRes;
		}


		#region Notification

		/// <summary>
		/// Adds the object to whichever list matches its type and silently ignores any other type.
		/// There is no duplicate check, so two notifications list a component twice, and one
		/// removal then drops only the first entry.
		/// </summary>
		public void NotifyDataComponentAdded(object dsc)
		{
			if(dsc == null)
			{
				throw new ArgumentNullException(Localizer.Error_InputParameterCouldNotBeNull, "dsc");
			}

			if(dsc is CDataSourceConnection)
			{
				CDataSourceConnection dataConnection = (CDataSourceConnection)dsc;
				m_lstDataConnections.Add(dataConnection);
           
				return;
			}

			if(dsc is CBindingSource)
			{
				CBindingSource bindingSource = (CBindingSource)dsc;
				m_lstDataSources.Add(bindingSource);
				
			}
		
		}
		#endregion
		#endregion

		#region Event Handling
		/// <summary>
		/// Calls LoadData on each tracked binding source in list order.
		/// </summary>
		private void Host_Deactivated(object sender, System.EventArgs e)
		{
			
			CBindingSource bindingSource;
			for(int i = 0; i <= m_lstDataSources.Count - 1; i++)
			{
				bindingSource = m_lstDataSources[i];
				bindingSource.LoadData();
			}
		}

		/// <summary>
		/// Refreshes each binding source. A failure is reported with that source's name, and the
		/// loop goes on to the next source.
		/// </summary>
		private void Host_Activated(object sender, System.EventArgs e)
		{
			CBindingSource bindingSource;
			for(int i = 0; i <= m_lstDataSources.Count - 1; i++)
			{
				bindingSource = m_lstDataSources[i];
				
				try
				{				
					bindingSource.Refresh();				
				}
				catch(Exception exc)
				{
					ExceptionProcessor.Process(new ApplicationException(String.Format(Localizer.Error_ErrorWhileRetrievingDataFromSource, bindingSource.Name), exc));
				}

				
			}
		
		}

		#endregion

        #region IDataSourceProviderService Members

        /// <summary>
        /// Both capabilities always report true, matching the Invoke methods above.
        /// </summary>
        public bool SupportsAddNewDataSource
        {
            get
            {
                return true;
            }
        }

        public bool SupportsConfigureDataSource
        {
            get
            {
                return true;
            }

        }

        #endregion

        /// <summary>
        /// When the host removes any component, it is dropped from whichever list holds it.
        /// Removing a component that is not tracked changes nothing.
        /// </summary>
        private void svcComponentChangeService_ComponentRemoved(object sender, ComponentEventArgs e)
        {
            if (e.Component != null)
            {
                if (e.Component is CDataSourceConnection)
                {
                    m_lstDataConnections.Remove((CDataSourceConnection)e.Component);                
                }

                if (e.Component is CBindingSource)
                {
                    m_lstDataSources.Remove((CBindingSource)e.Component);                
                }
            }
        }

        #region Instance variables
        private IDesignerHost m_Host;
        /// <summary>
        /// Filled only by NotifyDataComponentAdded; entries leave through removal notices or a
        /// cancelled add.
        /// </summary>
        private List<CBindingSource> m_lstDataSources = new List<CBindingSource>();
        private List<CDataSourceConnection> m_lstDataConnections = new List<CDataSourceConnection>();
        #endregion
    }
}
