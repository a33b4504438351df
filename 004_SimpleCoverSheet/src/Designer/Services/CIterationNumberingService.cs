using System;
using System.Collections;
using System.Collections.Generic;

using SimpleCoverSheet.Configuration;
using SimpleCoverSheet.Localization;

namespace SimpleCoverSheet.Designer.Services
{
    /// <summary>
    /// Provides additional functionality for numbering iteration order of <see cref="CCoversheetFieldControl"/> objects.
    /// </summary>
    public class CIterationNumberingService
    {
        #region Members

        /// <summary>
        /// Maps each data source to the controls bound to it; the order of a list has no meaning,
        /// only each control's IterationOrderValue counts.
        /// </summary>
        private Dictionary<object, List<CCoversheetFieldControl>> m_dicControlsGroups = new Dictionary<object, List<CCoversheetFieldControl>>();
        /// <summary>
        /// Maps each known control to the list it sits in (null when it was added with no data
        /// source), so removal can find the list without knowing the data source.
        /// </summary>
        private Hashtable m_htControls = new Hashtable(); 

        #endregion        

        #region Public Methods

        /// <summary>
        /// Adds <see cref="CCoversheetFieldControl"/> to the list of known controls.
        /// </summary>
        /// <param name="controlToAdd"><see cref="CCoversheetFieldControl"/> to add.</param>
        public void AddControl(CCoversheetFieldControl controlToAdd)
        {
            // Groups the control under its current DataSource; a null DataSource adds it with no
            // group, so it gets no number conflict checks.
            AddControl(controlToAdd, controlToAdd.DataSource);
        }
        /// <summary>
        /// Adds <see cref="CCoversheetFieldControl"/> to the list of known controls and associates it with the <c>bindingSource</c>.
        /// </summary>
        /// <param name="controlToAdd">><see cref="CCoversheetFieldControl"/> to add.</param>
        /// <param name="bindingSource">Data source the <c>controlToAdd</c> is associated with.</param>
        public void AddControl(CCoversheetFieldControl controlToAdd, object bindingSource)
        {
            if (controlToAdd == null)
            {
                throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "controlToAdd"));
            }

            // A control already grouped under this data source cannot be added again; a control
            // known with another or no data source falls through to the ContainsKey branch below.
            if (Contains(controlToAdd, bindingSource))
            {
                throw new InvalidOperationException("Control already added."); 
            }

            List<CCoversheetFieldControl> lstControls = null;
            if (bindingSource != null)
            {
                if (!m_dicControlsGroups.ContainsKey(bindingSource))
                {
                    m_dicControlsGroups.Add(bindingSource, new List<CCoversheetFieldControl>());
                }
                
                lstControls = m_dicControlsGroups[bindingSource];

                // Handlers are detached first, so each control holds at most one of each.
                controlToAdd.DataSourceChanging -= new EventHandler(control_DataSourceChanging);
                controlToAdd.DataSourceChanged -= new EventHandler(control_DataSourceChanged);
                controlToAdd.DataSourceChanging += new EventHandler(control_DataSourceChanging);
                controlToAdd.DataSourceChanged += new EventHandler(control_DataSourceChanged);
                
                lstControls.Add(controlToAdd);
            }

            // A control already present is re-keyed to the new list instead of throwing, because
            // Hashtable.Add throws on a duplicate key.
            if (m_htControls.ContainsKey(controlToAdd))
            {
                // Update data source.
                m_htControls.Remove(controlToAdd);
                m_htControls.Add(controlToAdd, lstControls);
            }
            else
            {
                m_htControls.Add(controlToAdd, lstControls);
            }            

            // -1 marks a control that has never been numbered. With an empty group the maximum is
            // 0, so the first control gets 1; with values 1, 2 and 5 the next gets 6.
            if (controlToAdd.IterationOrderValue == -1)
            {
                // The control was added to its list just above, but its own -1 is below the
                // starting 0, so it does not raise the maximum.
                controlToAdd.IterationOrderValue = GetMaxIterationValue(bindingSource) + 1;
            }
        }
        /// <summary>
        /// Removes <see cref="CCoversheetFieldControl"/> from the list of known controls.
        /// </summary>
        /// <param name="controlToRemove"><see cref="CCoversheetFieldControl"/> to remove.</param>
        public void RemoveControl(CCoversheetFieldControl controlToRemove)
        {
            if (controlToRemove == null)
            {
                throw new ArgumentNullException(String.Format(Localizer.Error_InputParameterCouldNotBeNull, "controlToRemove"));
            }

            if (m_htControls.Contains(controlToRemove))
            {
                // The list can be null for a control added without a data source, so only the
                // table entry is dropped.
                List<CCoversheetFieldControl> lstControls = (List<CCoversheetFieldControl>)m_htControls[controlToRemove];
                if (lstControls != null)
                {
                    lstControls.Remove(controlToRemove);
                }
                m_htControls.Remove(controlToRemove);
            }
        }
        /// <summary>
        /// Determines whether or not the <c>coversheetControl</c> assigned to specific data source exists within this service.
        /// </summary>
        /// <param name="coversheetControl">(O) <see cref="CCoversheetFieldControl"/> to verify the existence of.</param>        
        /// <returns><c>true</c> if the <c>coversheetControl</c> exists; otherwise, <c>false</c>.</returns>
        public bool Contains(CCoversheetFieldControl coversheetControl)
        {
            // Throws NullReferenceException on a null control, because DataSource is read before
            // any check.
            return Contains(coversheetControl, coversheetControl.DataSource);
        }
        /// <summary>
        /// Determines whether or not the <c>coversheetControl</c> assigned to specific data source exists within this service.
        /// </summary>
        /// <param name="coversheetControl">(O) <see cref="CCoversheetFieldControl"/> to verify the existence of.</param>
        /// <param name="bindingSource">Data source the <c>coversheetControl</c> is supposedly assigned to.</param>
        /// <returns><c>true</c> if the <c>coversheetControl</c> exists; otherwise, <c>false</c>.</returns>
        public bool Contains(CCoversheetFieldControl coversheetControl, object bindingSource)
        {
            bool bRetVal = false;
            // A control with no data source is never counted as contained, even if it is in the
            // control table.
            if (bindingSource != null)
            {
                List<CCoversheetFieldControl> lstControls = null;
                if(m_dicControlsGroups.TryGetValue(bindingSource, out lstControls))
                {
                    bRetVal = lstControls.Contains(coversheetControl);
                }
            }            
            return bRetVal;
        }
        /// <summary>
        /// Gets maximum value of iteration for all <see cref="CCoversheetFieldControl"/> aassociated with specific <c>bindingSource</c>.
        /// </summary>
        /// <returns>Maximum value for iteration.</returns>
        public int GetMaxIterationValue(object dataSource)
        {
            // Starts at 0 so that an unknown or empty group, or one holding only -1 values,
            // reports 0.
            int iMax = 0;            

            if (dataSource != null && m_dicControlsGroups.ContainsKey(dataSource))
            {
                List<CCoversheetFieldControl> lstControlsList = m_dicControlsGroups[dataSource];
                for (int i = 0; i < lstControlsList.Count; i++)
                {
                    if (lstControlsList[i].IterationOrderValue > iMax)
                    {
                        iMax = lstControlsList[i].IterationOrderValue;
                    }
                }
            }

            return iMax;
        }       
        /// <summary>
        /// Reorders iteration numbering after <c>objReorderStart</c> value was updated to take the desired value <c>intReorderStart</c>.
        /// </summary>
        /// <param name="objReorderStart"><see cref="CCoversheetFieldControl"/> that was retargeted within iteration order.</param>
        /// <param name="intReorderStart">New value of iteration order of the <see cref="CCoversheetFieldControl"/> <c>objReorderStart</c>.</param>
        public void ReorderIterationOrderNumbers(CCoversheetFieldControl objReorderStart, int intReorderStart)
        {
            // Renumbering applies only in manual fill order; in any other mode numbers are left as
            // they are.
            if (CFillOrder.FillOrder == FillOrder.Manual)
            {
                object objDataSource = objReorderStart.DataSource;
                if (objDataSource != null && m_dicControlsGroups.ContainsKey(objDataSource))
                {
                    List<CCoversheetFieldControl> lstControlsList = m_dicControlsGroups[objDataSource];

                    CCoversheetFieldControl current = objReorderStart;
                    int iNumber = intReorderStart;
                    // Values below 1 and controls that cannot iterate are never pushed forward, so
                    // a 0 or a negative target leaves the others alone.
                    bool bContinue = iNumber >= 1 && current.CanPerformIteration;

                    // Cascading shift: the moved control takes n, any other control at n moves to
                    // n+1, any control at n+1 moves to n+2, and so on. For example, with values 1,
                    // 2, 3 and the control at 3 set to 1, the old 1 becomes 2, then the old 2
                    // becomes 3, and the chain stops.
                    while (bContinue)
                    {
                        // Each pass fixes one collision and starts the scan over, because a bumped
                        // control can now collide with the next one.
                        bContinue = false; // Firstly, let's assume that re-ordering has come to the end.

                        foreach (CCoversheetFieldControl contr in lstControlsList)
                        {
                            if (contr.IterationOrderValue == iNumber && contr != current)
                            {
                                contr.IterationOrderValue++;
                                iNumber++;
                                current = contr;
                                bContinue = true; // Conflict was found out, we need to correct it.
                                break;
                            }
                        }                        
                    }
                }            
            }
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Runs after the data source has changed, so the control is grouped under the new source.
        /// </summary>
        private void control_DataSourceChanged(object sender, EventArgs e)
        {
            CCoversheetFieldControl control = sender as CCoversheetFieldControl;
            
            if(control == null)
            {
                return;
            }

            if (control.DataSource != null)
            {
                // Add to creations list.
                AddControl(control);
            } 
        }
        /// <summary>
        /// Runs before the change, while DataSource still points at the old source, so the control
        /// leaves the old group. A control whose old source is null is not removed here.
        /// </summary>
        private void control_DataSourceChanging(object sender, EventArgs e)
        {
            CCoversheetFieldControl control = sender as CCoversheetFieldControl;

            if (control == null)
            {
                return;
            }

            if (control.DataSource != null)
            {
                // Remove from creations list.
                RemoveControl(control);
            }
        }
        #endregion
    }
}
