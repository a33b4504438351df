using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;

using SimpleCoversheet.Controls;
using SimpleCoverSheet.Designer.Services;

namespace SimpleCoversheet.ControlsDesigners
{
    /// <summary>
    /// Designer of a binding source on the sheet's component tray. Removing the source unbinds
    /// the controls that read it, then destroys it.
    /// </summary>
    public class CBindingSourceDesigner : ComponentDesigner
    {
        public override void Initialize(IComponent component)
        {
            base.Initialize(component);
            DataDesignerHelper.Added(component);
        }

        public void RemoveBindingSource(object sender, EventArgs e)
        {
            IDesignerHost host = GetService(typeof(IDesignerHost)) as IDesignerHost;
            if (host == null || Component == null)
                return;
            using (DesignerTransaction transaction = host.CreateTransaction("Remove " + Component.Site.Name))
            {
                DataDesignerHelper.Remove(host, Component);
                transaction.Commit();
            }
        }
    }

    /// <summary>
    /// Designer of a data connection on the component tray. Removing the connection also removes
    /// the binding sources that use it.
    /// </summary>
    public class CDatasourceConnectionDesigner : ComponentDesigner
    {
        public override void Initialize(IComponent component)
        {
            base.Initialize(component);
            DataDesignerHelper.Added(component);
        }

        public void RemoveDatasourceConnection(object sender, EventArgs e)
        {
            IDesignerHost host = GetService(typeof(IDesignerHost)) as IDesignerHost;
            if (host == null || Component == null)
                return;
            using (DesignerTransaction transaction = host.CreateTransaction("Remove " + Component.Site.Name))
            {
                List<IComponent> sources = new List<IComponent>();
                foreach (IComponent component in host.Container.Components)
                {
                    CBindingSource source = component as CBindingSource;
                    if (source != null && ReferenceEquals(source.Connection, Component))
                        sources.Add(source);
                }
                foreach (IComponent source in sources)
                    DataDesignerHelper.Remove(host, source);
                DataDesignerHelper.Remove(host, Component);
                transaction.Commit();
            }
        }
    }

    internal static class DataDesignerHelper
    {
        /// <summary>Lists a data component added to the sheet with the sheet's data source provider.</summary>
        internal static void Added(IComponent dataComponent)
        {
            IDataSourceProviderService provider = dataComponent.Site == null ? null :
                dataComponent.Site.GetService(typeof(IDataSourceProviderService)) as IDataSourceProviderService;
            if (provider != null)
                provider.NotifyDataComponentAdded(dataComponent);
        }

        /// <summary>Clears every control's reference to dataComponent, then destroys it.</summary>
        internal static void Remove(IDesignerHost host, IComponent dataComponent)
        {
            Control root = host.RootComponent as Control;
            if (root != null)
            {
                foreach (Control control in root.Controls)
                {
                    CCustomizedUserControl userControl = control as CCustomizedUserControl;
                    if (userControl != null && ReferenceEquals(userControl.DataSource, dataComponent))
                        userControl.DataSource = null;
                }
            }
            host.DestroyComponent(dataComponent);
        }
    }
}
