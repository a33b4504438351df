/*
 * Turns a designed cover sheet into a fill-in form: it sorts the sheet's field controls by kind,
 * checks their files and data sources, and builds matching entry controls on the user-mode panel.
 * Fields the user types or picks get their Value bound one-way from those panel controls, while
 * populated fields are fed from one combined table in which each row is a page. That table is
 * built by helper objects, one for text-file fields and one per data source, whose tables are
 * padded to the largest page count and joined side by side. Position and Count expose the paging
 * state once populated fields exist, and Close drops the bindings again.
 */
using System;
using System.Collections.Generic;
using SimpleCoverSheet.CustomizedControls;
using System.Data;
using System.Windows.Forms;
using SimpleCoverSheet.UserMode.Controls;
using SimpleCoversheet.Controls;
using System.Collections;
using SimpleCoverSheet.Localization;
using System.ComponentModel;
using System.IO;
using System.Diagnostics;
using SimpleCoverSheetShared;


namespace SimpleCoverSheet.UserMode
{
	/// <summary>
	/// Links the cover sheet's field controls to the user-mode panel and, for populated fields, to
	/// a paged table.
	/// </summary>
	public class CUserModeBinder
	{
		private CCoversheet m_coverSheet;
		private CUserModePanel m_panel;
		/// <summary>
		/// Page source for populated fields; it stays null when the sheet has none, which is what
		/// Position and Count fall back on.
		/// </summary>
		private BindingSource m_bs;

		/// <summary>
		/// Both arguments are stored before InitUserPanel runs, since that method reads the sheet's
		/// controls and fills the panel's items.
		/// </summary>
		public CUserModeBinder(CCoversheet coverSheet, CUserModePanel panel)
		{
			Trace.Assert(coverSheet != null);
			Trace.Assert(panel != null);

			try
			{
				this.m_coverSheet = coverSheet;
				this.m_panel = panel;
				this.InitUserPanel();
			}
			catch (OperationCanceledException ex)
			{
				throw ex;
			}
			catch (ApplicationException aex)
			{
				throw aex;
			}
			catch (Exception ex)
			{
				throw new ApplicationException(Localizer.CUserModeBinder_UnableSetUserMode, ex);
			}
		}

		#region Properties
		/// <summary>
		/// Index of the current page of populated fields; reads 0 and ignores writes while no
		/// populated fields are bound.
		/// </summary>
		public int Position
		{
			get
			{
				if (this.m_bs == null) return 0;

				return this.m_bs.Position;
			}
			set
			{
				if (this.m_bs != null)
				{
					this.m_bs.Position = value;
				}
			}
		}

		/// <summary>
		/// Number of pages; with no populated fields there is a single page, so 1 is returned.
		/// </summary>
		public int Count
		{
			get
			{
				if (this.m_bs == null) return 1;

				return this.m_bs.Count;
			}
		}

		public CCoversheet CoverSheet
		{
			get
			{
				return this.m_coverSheet;
			}
		}

		public CUserModePanel Panel
		{
			get
			{
				return this.m_panel;
			}
		}
		#endregion

		/// <summary>
		/// Maps a label or barcode subtype onto one shared field kind, so the rest of the class
		/// treats both control families alike; any other control type, or a subtype not listed, is
		/// Unknown.
		/// </summary>
		private FieldType GetFieldType(CCoversheetFieldControl item)
		{
			if (item is CLabelControl)
			{
				ESCSLabelType lblType = (item as CLabelControl).LabelType;
				switch (lblType)
				{
					case ESCSLabelType.scsHandWrittenLabel:
						return FieldType.Static;
					case ESCSLabelType.scsUserInputLabel:
						return FieldType.UserInput;
					case ESCSLabelType.scsUserTextLabel:
						return FieldType.SelectFile;
					case ESCSLabelType.scsUserDBLabel:
						return FieldType.SelectDB;
					case ESCSLabelType.scsTextFileLabel:
						return FieldType.PopulateFile;
					case ESCSLabelType.scsPopDBLabel:
						return FieldType.PopulateDB;
					default:
						return FieldType.Unknown;
				}
			}
			else if (item is CBarcodeControl)
			{
				ESCSBarcodeType barcodeType = (item as CBarcodeControl).BarcodeType;
				switch (barcodeType)
				{
					case ESCSBarcodeType.scsStaticBarcode:
						return FieldType.Static;
					case ESCSBarcodeType.scsUserInputBarcode:
						return FieldType.UserInput;
					case ESCSBarcodeType.scsUserTextBarcode:
						return FieldType.SelectFile;
					case ESCSBarcodeType.scsUserDBBarcode:
						return FieldType.SelectDB;
					case ESCSBarcodeType.scsPopTextBarcode:
						return FieldType.PopulateFile;
					case ESCSBarcodeType.scsPopDBBarcode:
						return FieldType.PopulateDB;
					default:
						return FieldType.Unknown;
				}
			}

			return FieldType.Unknown;
		}

		/// <summary>
		/// Validates every field control, sorts them into typed, selected and populated groups,
		/// adds panel entries, then binds each group. With SetValue false, list is never assigned,
		/// so only the validation runs and the three bind calls receive empty lists.
		/// </summary>
		public void InitUserPanel(bool SetValue = true)
		{
			List<CCoversheetFieldControl> userInputElements = new List<CCoversheetFieldControl>();
			List<CCoversheetFieldControl> userSelectedElements = new List<CCoversheetFieldControl>();
			List<CCoversheetFieldControl> populatedElements = new List<CCoversheetFieldControl>();
			List<CCoversheetFieldControl> list = null;
			// Incremented for every field control, static and populated ones included, so the
			// command-line value a field receives is picked by its position among all field
			// controls: the third field control reads GetUserFields[2].
			int count = 0;
			foreach (Control ctrl in this.m_coverSheet.Controls)
			{
				CCoversheetFieldControl fieldControl = ctrl as CCoversheetFieldControl;

				if (fieldControl != null)
				{
					FieldType fieldType = this.GetFieldType(fieldControl);

					// File-backed fields need a file name in ExtraInfo that exists on disk; either
					// failure stops the whole initialisation with a message naming the field.
					if ((fieldType == FieldType.SelectFile) || (fieldType == FieldType.PopulateFile))
					{
						string filename = fieldControl.ExtraInfo;

						if (string.IsNullOrEmpty(filename))
						{
							throw new ApplicationException(string.Format(Localizer.CUserModeBinder_ErrorProcessingSpecifiedElement, fieldControl.Name, Environment.NewLine, Localizer.CUserModeBinder_FileNotSpecifed));
						}

						if (!File.Exists(filename))
						{
							throw new ApplicationException(string.Format(Localizer.CUserModeBinder_ErrorProcessingSpecifiedElement, fieldControl.Name, Environment.NewLine, string.Format(Localizer.CUserModeBinder_FileNotExists, Environment.NewLine, filename)));
						}
					}
					else if ((fieldType == FieldType.SelectDB) || (fieldType == FieldType.PopulateDB))
					{
						// A data source may be an IListSource such as a DataTable, whose GetList
						// supplies the rows, or a plain IList; anything else leaves list2 null and
						// is reported as a missing source.
						IList list2 = null;

						if (fieldControl.DataSource != null)
						{
							list2 = (fieldControl.DataSource is IListSource) ? (fieldControl.DataSource as IListSource).GetList() :
																				(fieldControl.DataSource as IList);
						}

						if (list2 == null)
						{
							throw new ApplicationException(string.Format(Localizer.CUserModeBinder_ErrorProcessingSpecifiedElement, fieldControl.Name, Environment.NewLine, Localizer.CUserModeBinder_DataSourceNotSpecified));
						}

						// An empty source is rejected here, which later lets the DB helper read
						// its first row without a row check.
						if (list2.Count == 0)
						{
							throw new ApplicationException(string.Format(Localizer.CUserModeBinder_NoRecordsReturned, fieldControl.DataSource.ToString()));
						}

						if (string.IsNullOrEmpty(fieldControl.DisplayMember))
						{
							throw new ApplicationException(string.Format(Localizer.CUserModeBinder_ErrorProcessingSpecifiedElement, fieldControl.Name, Environment.NewLine, Localizer.CUserModeBinder_DataColumnNotSpecified));
						}
					}

					if (SetValue)
					{
						switch (fieldType)
						{
							case FieldType.UserInput:
							case FieldType.SelectDB:
							case FieldType.SelectFile:
								{
									if (fieldType == FieldType.UserInput)
									{
										list = userInputElements;
									}
									else
									{
										list = userSelectedElements;
									}

									// Fields past the end of the command-line values, or any field
									// when none were given, start empty.
									if (CommandLine.Instance.GetUserFields.Count > 0 && count < CommandLine.Instance.GetUserFields.Count)
									{
										fieldControl.Value = CommandLine.Instance.GetUserFields[count];
									}
									else
									{
										fieldControl.Value = "";
									}
								}
							break;

							case FieldType.PopulateFile:
							case FieldType.PopulateDB:
								{
									list = populatedElements;
								}
							break;

							default:
								{
									list = null;
								}
								break;
						}
					}

					// list keeps its value from the previous field when SetValue is false only in
					// the sense that it is never set, so it stays null and nothing is added.
					if (list != null)
					{
						list.Add(fieldControl);

						// Populated fields get no panel entry; the user only moves through their
						// pages with the navigator.
						if (list != populatedElements)
						{
							CUserModeControl item = new CUserModeControl(fieldControl);
							m_panel.Items.Add(item);

							// A verifier is a second panel entry for the same field, and the two
							// are linked both ways through VerifierPartner.
							if (fieldControl.UseVerifier)
							{
								CUserModeControl verifierCtrl = new CUserModeControl(fieldControl);
								verifierCtrl.IsVerifier = true;
								verifierCtrl.VerifierPartner = item;
								m_panel.Items.Add(verifierCtrl);
								item.VerifierPartner = verifierCtrl;
							}
						}
					}
					count++;
				}
			}

			this.BindUserInputElements(userInputElements);
			this.BindUserSelectedElements(userSelectedElements);
			this.BindPopulatedElements(populatedElements);
		}

		/// <summary>
		/// Each typed field shows the Value of the panel control found by its Name;
		/// DataSourceUpdateMode.Never keeps the binding one-way, from panel to sheet, and empty
		/// strings stand in for null in both directions.
		/// </summary>
		private void BindUserInputElements(List<CCoversheetFieldControl> list)
		{
			if (list.Count == 0) return;

			foreach (CCoversheetFieldControl item in list)
			{
				item.DataBindings.Clear();
				CUserModeControl userControl = this.m_panel.Items[item.Name];
				Binding binding = new Binding("Value", userControl, "Value");
				binding.DataSourceUpdateMode = DataSourceUpdateMode.Never;
				binding.NullValue = string.Empty;
				binding.DataSourceNullValue = string.Empty;
				item.DataBindings.Add(binding);
			}
		}

		/// <summary>
		/// Gives each selectable field's panel control its list of choices, narrowed by another
		/// field when FilterField is set, then binds the sheet field one-way to that panel control
		/// as for typed fields.
		/// </summary>
		private void BindUserSelectedElements(List<CCoversheetFieldControl> list)
		{
			if (list.Count == 0) return;

			foreach (CCoversheetFieldControl item in list)
			{
				item.DataBindings.Clear();
				CUserModeControl userControl = this.m_panel.Items[item.Name];
				// BeginInit and EndInit bracket the changes to DataSource, DisplayMember and Value
				// so the panel control applies them as one update.
				userControl.BeginInit();

				string displayfield = string.Empty;
				string searchString = string.Empty;
				DataView dataView = null;
				if (this.GetFieldType(item) == FieldType.SelectFile)
				{
					// File fields reload their Values from the file, and that list becomes the
					// choice list directly.
					item.GetValues();
					userControl.DataSource = item.Values;
				}
				else
				{
					CBindingSource realBindingSource = item.DataSource as CBindingSource;
					Trace.Assert(realBindingSource != null);

					// SynchronizeOnFill shares the table's DefaultView, so choices follow that
					// view's state; otherwise a separate view is made over the same table.
					if (item.SynchronizeOnFill)
					{
						dataView = realBindingSource.BindingSource.DefaultView;
					}
					else
					{
						dataView = new DataView(realBindingSource.BindingSource);
					}
					if (!string.IsNullOrEmpty(item.FilterField))
					{
						// FilterField names another control on the sheet; its current Value
						// selects the rows whose column named by that control's DisplayMember
						// holds the same value.
						CCoversheetFieldControl ctrl = (CCoversheetFieldControl)this.m_coverSheet.Controls[item.FilterField];
						if (ctrl != null)
						{
							displayfield = ctrl.DisplayMember;
							searchString = ctrl.Value;
							if (!string.IsNullOrEmpty(searchString))
							{
								// Filtering runs over a copied table, so the source view is left
								// unchanged.
								DataTable table = dataView.ToTable();
								string filterExpression;
								// Values are quoted, with single quotes doubled, unless the
								// filtering control's FieldType name contains "int". For example,
								// display column City and value O'Hare give [City] = 'O''Hare'.
								if (!(ctrl.FieldType.ToString().Contains("int")))
								{
									filterExpression = "[" + displayfield.ToString() + "] = '" + searchString.Replace("'", "''") + "'";
								}
								else
								{
									filterExpression = "[" + displayfield.ToString() + "] = " + searchString;
								}
                                if (!string.IsNullOrEmpty(searchString))
                                {
                                    try
                                    {
                                        dataView = new DataView(table, filterExpression, string.Empty, DataViewRowState.CurrentRows);
                                    }
                                    catch
                                    {
                                        filterExpression = "[" + displayfield.ToString() + "] = " + searchString;
                                        dataView = new DataView(table, filterExpression, string.Empty, DataViewRowState.CurrentRows);
                                    }
                                }
							
							}
						}
					}                   
					
					// With FilterUnique or a filter, the choices are reduced to the distinct
					// values of the DisplayMember column alone.
					if (item.FilterUnique || !string.IsNullOrEmpty(item.FilterField))
                    {
						string[] FilterDataSourceDisplayMemberList = { item.DisplayMember };
						dataView = new DataView(dataView.ToTable(true, FilterDataSourceDisplayMemberList));
					}
					
					userControl.DataSource = dataView;
					userControl.DisplayMember = item.DisplayMember;
				}

				// A preset value is kept only when exactly one choice is left; file fields have no
				// view and keep theirs.
				if ((dataView != null) && (dataView.Table.Rows.Count != 1))
				{
					userControl.Value = "";
				}

				Binding binding = new Binding("Value", userControl, "Value");
				binding.DataSourceUpdateMode = DataSourceUpdateMode.Never;
				binding.NullValue = string.Empty;
				binding.DataSourceNullValue = string.Empty;
				item.DataBindings.Add(binding);

				userControl.EndInit();
			}
		}

		/// <summary>
		/// Builds one table for all populated fields, one row per page, and binds each field's
		/// Value to its own column; the BindingNavigator then moves every field through the pages
		/// together.
		/// </summary>
		private void BindPopulatedElements(List<CCoversheetFieldControl> list)
		{
			if (list.Count == 0) return;

			// At least one helper exists here because the list is not empty, which makes
			// binders[0] valid below, unless every populated DB field points at a source not
			// registered on the sheet.
			List<IBinderHelper> binders = this.CreateBinderObjects(list);

			//Get page count
			int maxPageCount = 0;
			foreach (IBinderHelper item in binders)
			{
				if (maxPageCount < item.PagesNumber)
				{
					maxPageCount = item.PagesNumber;
				}
			}

			//Combined table
			DataTable table = binders[0].GetTable(maxPageCount);

			//If there are more then one binder - combine tables into one
			if (binders.Count > 1)
			{
				for (int i = 1; i < binders.Count; i++)
				{
					table = this.CombineDataTables(table, binders[i].GetTable(maxPageCount));
				}
			}

			this.m_bs = new BindingSource(table, string.Empty);
			// Visibility is bound to a separate copy of the table, so its current row moves
			// independently of m_bs.
			BindingSource bso = new BindingSource(table.Copy(), string.Empty);

			foreach (CCoversheetFieldControl item in list)
			{
				item.DataBindings.Clear();
				Binding binding = new Binding("Value", this.m_bs, item.Name);
				item.DataBindings.Add(binding);

				/*** Generic Display filter ***/  
				binding = new Binding("Visible", bso, item.Name);
				// binding_Format turns the cell into a bool for Visible: a DBNull cell hides the
				// field and any other value shows it.
				binding.Format += binding_Format;
				binding.FormattingEnabled = true;
				item.DataBindings.Add(binding);
			}

			this.m_panel.BindingNavigator.BindingSource = this.m_bs;
		}

		/// <summary>
		/// Groups populated fields into helpers: one file helper for all PopulateFile fields, and
		/// one DB helper for each binding source component on the sheet that has PopulateDB fields
		/// bound to it. PopulateDB fields whose source is not among the sheet's components are left
		/// out.
		/// </summary>
		private List<IBinderHelper> CreateBinderObjects(List<CCoversheetFieldControl> list)
		{
			//Set the flag to true since we dont have any data objects yet
			bool firstBindingsSource = true;
			//Binders objects
			List<IBinderHelper> binders = new List<IBinderHelper>();

			//Primary Binder
			CDbBinderHelper primaryBinderHelper = null;

            //Binding source objects
			Dictionary<CBindingSource, List<CCoversheetFieldControl>> dbMappings = new Dictionary<CBindingSource, List<CCoversheetFieldControl>>();
			foreach (IComponent component in this.m_coverSheet.Components)
			{
				if (component is CBindingSource)
				{
					// Only binding sources registered as components of the sheet can receive
					// fields.
					dbMappings.Add(component as CBindingSource, new List<CCoversheetFieldControl>());
				}
			}

			List<CCoversheetFieldControl> popFilesList = new List<CCoversheetFieldControl>();
			foreach (CCoversheetFieldControl item in list)
			{
				FieldType type = this.GetFieldType(item);

				if (type == FieldType.PopulateFile)
				{
					popFilesList.Add(item);
				}
				else if (type == FieldType.PopulateDB)
				{
					CBindingSource key = (item.DataSource as CBindingSource);
					if ((key != null) && (dbMappings.ContainsKey(key)))
					{
						dbMappings[key].Add(item);
					}
				}
			}

			if (popFilesList.Count != 0)
			{
				binders.Add(new CFileBinderHelper(popFilesList));
			}

			//each key represent one binding source - this is a group of controls data bound to it
			foreach (KeyValuePair<CBindingSource, List<CCoversheetFieldControl>> keyValuePair in dbMappings)
			{
				if (keyValuePair.Value.Count != 0)
				{
					bool dataAccessFlag = false;

					foreach (CCoversheetFieldControl item in keyValuePair.Value)
					{
						if (item.IterateOnDataAccess)
						{
							dataAccessFlag = true;
							break;
						}
					}

					//Display if iterate on data access is not set
					if (!dataAccessFlag)
					{
						if (MessageBox.Show(string.Format(Localizer.CUserModeBinder_IterateOnDataAccessNotSet, keyValuePair.Key.Name, Environment.NewLine), Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
						{
							throw new OperationCanceledException();
						}
					}

					// GroupBy is read from the command line again for each source, so the blanking
					// done for the primary source applies only to that iteration.
					string GroupBy = CommandLine.Instance.GroupBy;					
					// The first source with fields, in enumeration order, becomes the primary;
					// later sources become its children only when they contain the GroupBy column,
					// so their rows are matched to the primary's rows by that column.
					if (firstBindingsSource)
					{
						keyValuePair.Key.PrimaryBindingSource = true;
						keyValuePair.Key.ChildBindingSource = false;
						keyValuePair.Key.PrimaryBinderHelper = null;
						firstBindingsSource = false;
						if (!keyValuePair.Key.ContainsColumn(GroupBy))
							GroupBy = "";
					}
					else
					{
						keyValuePair.Key.PrimaryBindingSource = false;
						if (GroupBy != "")
						{
							if (keyValuePair.Key.ContainsColumn(GroupBy))
							{
								keyValuePair.Key.ChildBindingSource = true;
								keyValuePair.Key.PrimaryBinderHelper = primaryBinderHelper;
							}
							else
							{
								keyValuePair.Key.ChildBindingSource = false;
								keyValuePair.Key.PrimaryBinderHelper = null;
							}
						}
						else
						{
							keyValuePair.Key.ChildBindingSource = false;
							keyValuePair.Key.PrimaryBinderHelper = null;
						}
					}
					// The flags are set before the helper is built because the helper's
					// constructor reads ChildBindingSource when it counts pages.
					CDbBinderHelper binderHelper = new CDbBinderHelper(keyValuePair.Key, keyValuePair.Value);
					if (keyValuePair.Key.PrimaryBindingSource)
					{
						primaryBinderHelper = binderHelper;
					}
					binders.Add(binderHelper);
				}
			}

			return binders;
		}

		/// <summary>
		/// Joins two tables side by side: row i of the result holds the columns of table1 followed
		/// by those of table2, so both must have the same row count and no shared column names,
		/// since a DataTable rejects duplicate column names.
		/// </summary>
		private DataTable CombineDataTables(DataTable table1, DataTable table2)
		{
			Trace.Assert((table1 != null) && (table1.Rows.Count != 0));
			Trace.Assert((table2 != null) && (table2.Rows.Count != 0));
			Trace.Assert((table1.Rows.Count == table2.Rows.Count));

			DataTable table = new DataTable("Join");
			foreach (DataColumn col in table1.Columns)
			{
				table.Columns.Add(col.ColumnName, col.DataType);
			}
			foreach (DataColumn col in table2.Columns)
			{
				table.Columns.Add(col.ColumnName, col.DataType);
			}

			// BeginLoadData and EndLoadData suspend notifications and constraint checks while the
			// rows are loaded, and LoadDataRow with true accepts each row as unchanged.
			table.BeginLoadData();
			for (int i = 0; i < table2.Rows.Count; i++)
			{
				object[] parentarr = table1.Rows[i].ItemArray;
				object[] childarr = table2.Rows[i].ItemArray;
				object[] combinedarr = new object[parentarr.Length + childarr.Length];

				parentarr.CopyTo(combinedarr, 0);
				childarr.CopyTo(combinedarr, parentarr.Length);
				table.LoadDataRow(combinedarr, true);
			}
			table.EndLoadData();

			return table;
		}

		/// <summary>
		/// Printing is allowed only when every panel entry allows it; a panel with no entries
		/// allows printing.
		/// </summary>
		public bool CanPrint()
		{
			foreach (object item in m_panel.Items)
			{
				if (!((CUserModeControl)item).CanPrint())
				{
					return false;
				}
			}

			return true;
		}

		/// <summary>
		/// Removes the bindings set up here from the sheet's customized controls, so they stop
		/// following the panel and the page source.
		/// </summary>
		public void Close()
		{
			foreach(Control ctrl in m_coverSheet.Controls)
			{
				if (ctrl is CCustomizedUserControl)
				{
					ctrl.DataBindings.Clear();
				}
			}
		}

		/// <summary>
		/// Format handler for the Visible binding: a DBNull cell becomes false and any other value
		/// true. A decimal request gets the value formatted as currency.
		/// </summary>
		private void binding_Format(object sender, System.Windows.Forms.ConvertEventArgs e)
		{
			if (e.DesiredType == typeof(bool))
			{
				e.Value = !(e.Value == System.DBNull.Value);
			}

			if (e.DesiredType == typeof(decimal))
			{
				e.Value = string.Format("{0:C}", e.Value);
			}

		}

		#region Private Types
		/// <summary>
		/// Common kind of a label or barcode field, used to choose how it is validated and bound.
		/// </summary>
		private enum FieldType
		{
			Unknown,
			Static,
			UserInput,
			SelectFile,
			SelectDB,
			PopulateFile,
			PopulateDB
		}

		/// <summary>
		/// Helper that can report how many pages its fields need and build a table with one column
		/// per field and a given number of rows.
		/// </summary>
		private interface IBinderHelper
		{
			int PagesNumber { get; }
			DataTable GetTable(int pagesNumber);
		}

		/// <summary>
		/// Feeds PopulateFile fields, one value per page taken from the lines loaded into each
		/// field's Values.
		/// </summary>
		private class CFileBinderHelper : IBinderHelper
		{
			private List<CCoversheetFieldControl> m_items;
			private int m_pagesNumber;

			public CFileBinderHelper(List<CCoversheetFieldControl> items)
			{
				Trace.Assert(items != null);
				Trace.Assert(items.Count != 0);

				this.m_items = items;
				this.CalculatePagesNumber();
			}

			/// <summary>
			/// Reloads every field's Values; the page count is the longest list. For example, lists
			/// of 3 and 7 values give 7 pages.
			/// </summary>
			private void CalculatePagesNumber()
			{
				this.m_pagesNumber = 0;
				foreach (CCoversheetFieldControl ctrl in m_items)
				{
					ctrl.GetValues();

					if (ctrl.Values.Count > this.m_pagesNumber)
					{
						this.m_pagesNumber = ctrl.Values.Count;
					}
				}
			}
			public int PagesNumber
			{
				get
				{
					return this.m_pagesNumber;
				}
			}

			/// <summary>
			/// Cycled fields repeat their values over all pages and others stop after their last
			/// value, leaving null. For example, values a and b over 5 pages give a, b, a, b, a
			/// when cycled, and a, b followed by three nulls otherwise.
			/// </summary>
			public DataTable GetTable(int pagesNumber)
			{
				DataTable table = new DataTable("PopulateFiles");

				//Create columns
				foreach (CCoversheetFieldControl item in this.m_items)
				{
					DataColumn column = new DataColumn(item.Name, typeof(string));
					column.DefaultValue = null;
					table.Columns.Add(column);
				}

				//Create empty rows
				for (int i = 0; i < pagesNumber; i++)
				{
					table.Rows.Add(table.NewRow());
				}

				foreach (CCoversheetFieldControl item in this.m_items)
				{
					string colName = item.Name;
					int itemCount = item.Values.Count;
					int index = 0;

					for (int i = 0; i < pagesNumber; i++)
					{
						table.Rows[i][colName] = item.Values[index];
						index++;
						if (index == itemCount)
						{
							if (!item.IsCycled)
							{
								break;
							}
							else
							{
								index = 0;
							}
						}
					}
				}

				// AcceptChanges marks the filled rows as unchanged.
				table.AcceptChanges();
				return table;
			}
		}

		/// <summary>
		/// Feeds PopulateDB fields bound to one binding source, reading one value per page from the
		/// source's rows.
		/// </summary>
		private class CDbBinderHelper : IBinderHelper
		{
			private IList m_bindingSource;
			private CBindingSource m_realBindingSource;

			private List<CCoversheetFieldControl> m_items;

			private int m_pagesNumber;

			/// <summary>
			/// The binding source must be convertible to an IList; m_realBindingSource must also be
			/// set before CalculatePagesNumber, which reads its ChildBindingSource flag.
			/// </summary>
			public CDbBinderHelper(object bindingSource, List<CCoversheetFieldControl> items)
			{
				Trace.Assert(bindingSource != null);
				Trace.Assert(items != null);
				Trace.Assert(items.Count != 0);

				this.m_bindingSource = (bindingSource is IListSource) ? (bindingSource as IListSource).GetList() :
																		(bindingSource as IList);

				m_realBindingSource = (bindingSource as CBindingSource);

				if (this.m_bindingSource == null)
				{
					throw new InvalidOperationException("Invalid type of data source.");
				}

				this.m_items = items;
				CalculatePagesNumber();

				// Fields are ordered by IterationOrderValue ascending, which sets the order in
				// which GetTable reads rows for them.
				this.m_items.Sort(delegate(CCoversheetFieldControl x, CCoversheetFieldControl y)
				{
					int orderX = x.IterationOrderValue;
					int orderY = y.IterationOrderValue;

					if (orderX == orderY)
					{
						return 0;
					}
					else if (orderX >= orderY)
					{
						return 1;
					}
					else
					{
						return -1;
					}
				});
			}

			/// <summary>
			/// Each iterating field uses up one row per page, so pages are the row count divided by
			/// those fields, rounded up. For example, 10 rows with 3 iterating fields give 3 with
			/// remainder 1, so 4 pages; with no iterating field one page, and a child source is
			/// always one page.
			/// </summary>
			private void CalculatePagesNumber()
			{
				int itertationsCount = 0;
				foreach (CCoversheetFieldControl item in this.m_items)
				{
					if (item.IterateOnDataAccess)
					{
						itertationsCount++;
					}
				}

				if (itertationsCount != 0)
				{
					this.m_pagesNumber = (this.m_bindingSource.Count / itertationsCount);
					if ((this.m_bindingSource.Count % itertationsCount) != 0)
					{
						this.m_pagesNumber++;
					}
				}
				else
				{
					this.m_pagesNumber = 1;
				}
				if (m_realBindingSource.ChildBindingSource)
				{
					this.m_pagesNumber = 1;
				}
			}

			/// <summary>
			/// A DataView is copied into a new table; any other list becomes a single column named
			/// after the list's type, with one row per element, and anything else an empty table.
			/// </summary>
			private DataTable GetDataTable(object dataSource)
			{
				DataTable dataTable = null;
				if (dataSource is DataView)
				{
					dataTable = (dataSource as DataView).ToTable();
				}
				else
				{
					dataTable = new DataTable();
					IList list = dataSource as IList;
					if (list != null)
					{
						dataTable.Columns.Add(dataSource.GetType().ToString());
						foreach (object item in list)
						{
							dataTable.Rows.Add(new object[] { item });
						}
					}
				}
				return dataTable;
			}

			public int PagesNumber
			{
				get
				{
					return this.m_pagesNumber;
				}
			}

			/// <summary>
			/// Collects each field's values per page into fieldValues, then writes them into a
			/// table of pagesNumber rows. Walking the sorted fields, each field reads the current
			/// row and an iterating field then moves to the next row.
			/// </summary>
			public DataTable GetTable(int pagesNumber)
			{
				Trace.Assert((pagesNumber > 0));
				Trace.Assert((pagesNumber >= this.m_pagesNumber));
				Dictionary<string, bool> formatExceptionSwitches = new Dictionary<string, bool>();
				Dictionary<string, List<string>> fieldValues = new Dictionary<string, List<string>>();
				DataTable table = new DataTable("bindingSource");

				foreach (CCoversheetFieldControl item in this.m_items)
				{
					fieldValues.Add(item.Name, new List<string>());
					formatExceptionSwitches.Add(item.Name, false);

					DataColumn column = new DataColumn(item.Name, typeof(string));
					column.DefaultValue = null;
					table.Columns.Add(column);
				}

				// A child source is read once per row of the primary source's table, which is
				// built first with the same page count.
				if (m_realBindingSource.ChildBindingSource)
				{
					DataTable primaryDataTable = (m_realBindingSource.PrimaryBinderHelper as CDbBinderHelper).GetTable(pagesNumber);
					String groupBy = CommandLine.Instance.GroupBy;

					foreach (DataRow primaryRow in primaryDataTable.Rows)
					{
						string groupByField = "";
						if (primaryDataTable.Columns.Contains(groupBy))
						{
							groupByField = primaryRow[groupBy].ToString();
						}
						else
						{
							groupByField = "";
						}

						DataTable secondaryDataTable = GetDataTable(this.m_bindingSource);
						int itemIndex = 0;
						int itemCount = secondaryDataTable.Rows.Count;
						// Starts at the first row whose GroupBy value matches the primary row; if
						// no row matches, itemIndex reaches itemCount and the fields get a single
						// space.
						DataRow rw = secondaryDataTable.Rows[itemIndex];
						if (secondaryDataTable.Columns.Contains(groupBy))
						{							
							while (rw[groupBy].ToString() != groupByField)
							{
								itemIndex++;
								if (itemIndex >= itemCount)
								{
									break;
								}
								rw = secondaryDataTable.Rows[itemIndex];
							}
						}

						foreach (CCoversheetFieldControl item in this.m_items)
						{
							string value = " ";
							string format = "";
							string type = rw[item.DisplayMember].GetType().ToString();
							if (itemIndex < itemCount)
							{
								value = rw[item.DisplayMember].ToString();

								format = item.FormatString;
								// A format string is wrapped as {0:...} and applied only to
								// DateTime, Decimal or String cells; an invalid format keeps the
								// unformatted text and is reported once per field.
								if (format != "")
								{
									format = "{0:" + format + "}";
									try
									{
										if (type == "System.DateTime")
										{
											DateTime dtValue = System.Convert.ToDateTime(value);
											value = string.Format(format, dtValue);
										}
										if (type == "System.Decimal")
										{
											decimal deValue = System.Convert.ToDecimal(value);
											value = string.Format(format, deValue);
										}
										if (type == "System.String")
										{
											string stValue = value;
											value = string.Format(format, stValue);
										}
									}
									catch (FormatException)
									{
										if (!formatExceptionSwitches[item.Name])
										{
											MessageBox.Show(string.Format(Localizer.CUserModeBinder_InvalidFormatString, item.Name));
											formatExceptionSwitches[item.Name] = true;
										}
									}
								}
							}

							fieldValues[item.Name].Add(value);

							// Moves on to the next row that matches the same GroupBy value, so a
							// group's rows fill successive iterating fields.
							if (item.IterateOnDataAccess)
							{
								itemIndex++;
								if (itemIndex < itemCount)
								{
									rw = secondaryDataTable.Rows[itemIndex];
								}
								if (secondaryDataTable.Columns.Contains(groupBy))
								{									
									while (rw[groupBy].ToString() != groupByField)
									{
										itemIndex++;
										if (itemIndex >= itemCount)
										{
											break;
										}
										rw = secondaryDataTable.Rows[itemIndex];
									}
								}
							}
						}
					}
				}
				else
				{
					// Each pass of the while loop fills one page. For example, with 5 rows and two
					// iterating fields A and B, A reads rows 0, 2 and 4 and B rows 1 and 3.
					DataTable dataTable = GetDataTable(this.m_bindingSource);
					int itemIndex = 0;
					DataRow rw = dataTable.Rows[itemIndex];
					int itemCount = dataTable.Rows.Count;

					while (itemIndex < itemCount)
					{
						foreach (CCoversheetFieldControl item in this.m_items)
						{
							string value = rw[item.DisplayMember].ToString();
							string type = rw[item.DisplayMember].GetType().ToString();

							string format = "";
							format = item.FormatString;

							if (format != "" && format != null)
							{
								format = "{0:" + format + "}";
								try
								{
									if (type == "System.DateTime")
									{
										DateTime dtValue = System.Convert.ToDateTime(value);
										value = string.Format(format, dtValue);
									}
									if (type == "System.Decimal")
									{
										decimal deValue = System.Convert.ToDecimal(value);
										value = string.Format(format, deValue);
									}
									if (type == "System.String")
									{
										string stValue = value;
										value = string.Format(format, stValue);
									}
								}
								catch (FormatException)
								{
									if (!formatExceptionSwitches[item.Name])
									{
										MessageBox.Show(string.Format(Localizer.CUserModeBinder_InvalidFormatString, item.Name));
										formatExceptionSwitches[item.Name] = true;
									}
								}
							}

							/*** format non sql-queried fields with multiple fields ***/
							string[] MultipleValues = new string[0];
							string[] MultipleFieldSeparator = { "|" };

							if (item.MultipleFields != "" && item.MultipleFields != null)
							{
								if (item.Delimiter != null && item.Delimiter != "")
								{
									MultipleFieldSeparator = new string[] { item.Delimiter };
								}
								MultipleValues = item.MultipleFields.Split(MultipleFieldSeparator, StringSplitOptions.RemoveEmptyEntries);

								if (MultipleValues.Length > 1)
								{
									value = string.Empty;
								}
								int count = 0;
								foreach (string item1 in MultipleValues)
								{
									if (count < MultipleValues.Length - 1)
									{
										value += rw[item1].ToString() + item.Delimiter;
										count++;
									}
									else
									{
										value += rw[item1].ToString();
									}
								}
							}

							fieldValues[item.Name].Add(value);


							if (item.IterateOnDataAccess)
							{
								itemIndex++;
								// Running out of rows ends the current pass, and with it the while
								// loop.
								if (itemIndex >= itemCount)
								{
									break;
								}
								rw = dataTable.Rows[itemIndex];
							}
						}
						// No field iterated, so the rows can never be used up; a single pass,
						// reading the first row, is kept.
						if (itemIndex == 0)
						{
							break;
						}
					}
				}
				//Create empty rows
				for (int i = 0; i < pagesNumber; i++)
				{
					table.Rows.Add(table.NewRow());
				}

				//Update columns
				foreach (CCoversheetFieldControl item in this.m_items)
				{
					string colName = item.Name;
					List<string> values = fieldValues[colName];

					if (values.Count != 0)
					{
                       int itemCount = values.Count;

                        // A cycled field repeats its values over all pages; other fields write
                        // only as many rows as they have values, leaving the rest null.
                        int changecount = pagesNumber;
						if (!item.IsCycled)
						{ 
						   changecount = itemCount;
						}
						
						DataRowCollection tablerows = table.Rows;
						int index = 0;

						for (int i = 0; i < changecount; i++)
						{
							tablerows[i][colName] = values[index];
							index++;
							if (index == itemCount)
							{								
								index = 0;
							}
						}
					}
				}
				
				table.AcceptChanges();
				return table;
			}
		}

		#endregion
	}
}
