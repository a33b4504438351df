/*
 * Contract through which the designer creates, lists and configures data connections and the
 * binding sources that belong to them. The Invoke methods open wizards owned by the given window
 * and placed by the given start position.
 */
using System;
using System.Windows.Forms;
using SimpleCoversheet.Controls;

namespace SimpleCoverSheet.Designer.Services
{
    /// <summary>The sheet's data connections and data sources, and the wizards that add them.</summary>
    public interface IDataSourceProviderService
    {
        CBindingSource AddDataSourceInstance(Type dataSourceType);
        CDataSourceConnection AddDataConnectionInstance(Type dataConnectionType);
        string[] GetDataSourcesNames(CDataSourceConnection parentDataConnection);
        string[] GetDataConnectionsNames();
        CDataSourceConnection[] GetConnectionsList();
        CBindingSource[] GetDataSourcesList();
        /// <summary>
        /// Lists only the binding sources that belong to the given connection.
        /// </summary>
        CBindingSource[] GetDataSourcesList(CDataSourceConnection filterDataConnection);
        CBindingSource InvokeAddNewDataSource(IWin32Window parentWindow, FormStartPosition startPosition);
        CDataSourceConnection InvokeAddNewDataConnection(IWin32Window parentWindow, FormStartPosition startPosition);
        /// <summary>
        /// The mode tells the wizard what it is opened for. The result is a bool instead of a new
        /// object, since the item already exists.
        /// </summary>
        bool InvokeConfigureDataSource(IWin32Window parentWindow, FormStartPosition startPosition, CBindingSource bindingSource, ESCSWizardMode mode);
        bool InvokeConfigureDataConnection(IWin32Window parentWindow, FormStartPosition startPosition, CDataSourceConnection dataSourceConnection, ESCSWizardMode mode);
        void NotifyDataComponentAdded(object dsc);
    }
}
