/*
 * Loads a design surface with either an existing coversheet or a new instance of a given type.
 * When a coversheet is supplied, BeginLoad adds it, its components and its customized user
 * controls to the host's container under their own names, with one site shared by all the
 * children. Otherwise the host creates the component from the stored type. Either way the load
 * ends with that type's full name.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.ComponentModel.Design.Serialization;
using SimpleCoversheet.Controls;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet.Designer
{
    // Helper class for loading the default designer
    internal class CDefaultDesignerLoader : DesignerLoader
    {
        /// <summary>
        /// Set only by the coversheet constructor; when non-null, BeginLoad takes the coversheet
        /// path and replaces _componentType with the coversheet's type.
        /// </summary>
        CCoversheet m_csCoversheet;

        private Type _componentType;
        private bool _loading;

        public override bool Loading
        {
            get
            {
                return _loading;
            }
        }

        public CDefaultDesignerLoader()
        {
        }

        public CDefaultDesignerLoader(Type componentType)
        {
            if (componentType == null)
            {
                throw new ArgumentNullException("componentType");
            }
            this._componentType = componentType;
        }

        public CDefaultDesignerLoader(CCoversheet coversheet)
        {
            if (coversheet == null)
            {
                throw new ArgumentNullException(Localizer.CDefaultDesignerLoader_CoversheetObjectNotSupplied);
            }
            this.m_csCoversheet = coversheet;
        }

        public override void BeginLoad(IDesignerLoaderHost loaderHost)
        {
            _loading = true;
            if (m_csCoversheet != null)
            {
                // Manually create each object and put it into the site's container
                loaderHost.Container.Add(m_csCoversheet, m_csCoversheet.Name);

                // This single site is given to every child component and customized control below.
                ISite _mySite = new CComponentSite(loaderHost, null);

                // Add component controls
                if (m_csCoversheet.Components != null)
                {
                    foreach (Component t in m_csCoversheet.Components)
                    {
                        string name = null;
                        // Components that do not implement INameableComponent are added with a
                        // null name.
                        if (t is INameableComponent)
                        {
                            name = ((INameableComponent)t).Name;
                        }
                        t.Site = _mySite;
                        loaderHost.Container.Add(t, name);
                    }
                }

                // Also add controls
                if (m_csCoversheet.Controls != null)
                {
                    foreach (System.Windows.Forms.Control t in m_csCoversheet.Controls)
                    {
                        // Only CCustomizedUserControl instances are sited and added; other
                        // controls stay out of the container.
                        if (t is CCustomizedUserControl)
                        {
                            string csName = ((CCustomizedUserControl)t).Name;
                            ((CCustomizedUserControl)t).Site = _mySite;
                            loaderHost.Container.Add(t, csName);
                        }
                    }
                }
                // Setting the type here lets the EndLoad call below report the coversheet's
                // runtime type name.
                _componentType = m_csCoversheet.GetType();
            }
            else
            {
                loaderHost.CreateComponent(_componentType);
            }

            // Handing back the root to DesignSurface.
            loaderHost.EndLoad(_componentType.FullName, true, null);
            // Loading reports true from the start of BeginLoad until EndLoad has returned.
            _loading = false;
        }

        public override void Dispose()
        {
            _componentType = null;
        }
    }
}
