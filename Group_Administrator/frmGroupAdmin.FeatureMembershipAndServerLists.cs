/*
 * Builds the grid views for feature-to-feature-group membership and for the server and server
 * group lists on the admin form. Each view follows the same path: it may ask to save pending
 * changes, marks the clicked ribbon button as the current item, resets the grid through
 * GridVisible, and adds named columns, one of them a hidden, read-only copy of the row's key name.
 * It then applies the shared style and loads rows from a freshly created clsGroupAdminData query.
 * While rows are loaded, the new-row and cell-changed handlers are detached and then reattached,
 * so they do not run for loaded rows. The two server-and-group handlers only set bFilteredButton
 * and pass control to ServerAndGroupCommon.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.IO;

// Ribbon Bar Namespace
using DevComponents.DotNetBar;
using Microsoft.Win32;
using Xceed.Grid.Collections;
using Xceed.Grid.Editors;
using Xceed.Editors;

namespace Group_Administrator
{
    public partial class frmGroupAdmin : Office2007RibbonForm
    {
        /// <summary>
        /// Builds the editable feature membership view, where each row pairs a feature with its
        /// feature group. bFiltered picks the data call: true loads
        /// GetAppGroupJunctionListFiltered, false loads GetAppGroupJunctionList. Both combo editors
        /// are rebuilt on every call, so their lists reflect the database at the time of the click.
        /// </summary>
        private void FeatureAndGroupCommon(object sender, System.EventArgs e, bool bFiltered)
        {
            try
            {
                // A null e skips the save prompt entirely, so internal callers can rebuild the
                // view without asking. A sender whose text is "Read from Options File" also skips
                // it.
                if (e != null)
                {
                    if (sender.ToString() != "Read from Options File")
                    {
                        // The prompt runs for every sender except a ButtonX whose Text is
                        // "Delete". The test relies on ToString of a ButtonX returning that
                        // type-name text. For example, a ButtonX labelled "Save" still leads to
                        // DoYouWantToSave.
                        if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && (sender as ButtonX).Text != "Delete"))
                        {
                            DoYouWantToSave(sender, e);
                        }
                    }
                }

                // This inner try lets the grid still be built when sender is not a ButtonItem,
                // such as a ButtonX or a string. In that case the cast throws, the exception is
                // swallowed, and strCurrentItem and the checked state of the buttons stay as they
                // were.
                try
                {
                    Cursor.Current = Cursors.WaitCursor;
                    ButtonItem btn;
                    btn = (ButtonItem)sender;
                    // The feature view takes the current item from the button's Tag, while the
                    // server views use Text. A null Tag throws here, which the catch swallows, and
                    // that skips UncheckAllButtons and the check below.
                    strCurrentItem = btn.Tag.ToString();
                    UncheckAllButtons();
                    btn.Checked = true;
                }
                catch
                {
                    //Dont Care
                }

                // In this view the Delete button is both disabled and hidden, and any footer rows
                // from the previous view are removed.
                GridVisible();
                btnDelete.Enabled = false;
                btnDelete.Visible = false;
                this.gridGroupAdmin.FooterRows.Clear();

                // A width of 618 is only a starting value. GridSizeCall and gridGroupAdmin_Resize
                // run near the end, after the combos are built.
                Xceed.Grid.Column columnAppName = new Xceed.Grid.Column("Feature Name", typeof(string));
                columnAppName.Width = 618;
                this.gridGroupAdmin.Columns.Add(columnAppName);

                Xceed.Grid.Column columnAppGroupName = new Xceed.Grid.Column("Feature Group Name", typeof(string));
                columnAppGroupName.Width = 618;
                this.gridGroupAdmin.Columns.Add(columnAppGroupName);

                // The hidden column stores a second copy of each row's loaded group name, which
                // the user cannot see or edit, next to the editable group column.
                Xceed.Grid.Column columnAppGroupNameHidden = new Xceed.Grid.Column("Feature Group Name Hidden", typeof(string));
                columnAppGroupNameHidden.Width = 618;
                this.gridGroupAdmin.Columns.Add(columnAppGroupNameHidden);

                // Visible order is set by name, so the columns appear as feature, group, then
                // hidden copy, whatever their order in the collection.
                this.gridGroupAdmin.Columns["Feature Name"].VisibleIndex = 0;
                this.gridGroupAdmin.Columns["Feature Group Name"].VisibleIndex = 1;
                this.gridGroupAdmin.Columns["Feature Group Name Hidden"].VisibleIndex = 2;

                // Only the two visible columns can be edited. They are set read-only again below
                // if their combo lists turn out to be empty.
                gridGroupAdmin.Columns["Feature Name"].ReadOnly = false;
                gridGroupAdmin.Columns["Feature Group Name"].ReadOnly = false;
                gridGroupAdmin.Columns["Feature Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Feature Group Name Hidden"].Visible = false;

                GroupAdminGridStyle();

                // A new data object is created for each rebuild, and the same field is replaced
                // again before the group list query.
                objclsGroupAdminData = new clsGroupAdminData();
                DataSet dsApps;
                if (bFiltered)
                {
                    // Updated to accomodate the feature filter
                    dsApps = objclsGroupAdminData.GetAppGroupJunctionListFiltered();
                }
                else
                {
                    dsApps = objclsGroupAdminData.GetAppGroupJunctionList();
                }
                // With an empty result, no rows are added, the handlers are left untouched, and no
                // current cell is set.
                if (dsApps.Tables[0].Rows.Count > 0)
                {
                    // The handlers are detached so that AddNew and the cell assignments below do
                    // not fire them for rows that come from the database.
                    gridGroupAdmin.InitializingNewDataRow -= new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged -= new System.EventHandler(this.dataRowTemplate1_CellValueChanged);

                    // Each pass adds a row and then addresses it as DataRows[iRow]. This assumes
                    // the grid held no data rows before the loop, so that the n-th added row sits
                    // at index n.
                    for (int iRow = 0; iRow < dsApps.Tables[0].Rows.Count; iRow++)
                    {
                        gridGroupAdmin.BeginInit();

                        this.gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[iRow].BeginEdit();
                        // ToString turns a DBNull value into an empty string, so null names show
                        // as blank cells.
                        gridGroupAdmin.DataRows[iRow].Cells["Feature Name"].Value = dsApps.Tables[0].Rows[iRow]["AppName"].ToString();
                        gridGroupAdmin.DataRows[iRow].Cells["Feature Group Name"].Value = dsApps.Tables[0].Rows[iRow]["AppGroupName"].ToString();
                        gridGroupAdmin.DataRows[iRow].Cells["Feature Group Name Hidden"].Value = dsApps.Tables[0].Rows[iRow]["AppGroupName"].ToString();
                        gridGroupAdmin.DataRows[iRow].EndEdit();

                        gridGroupAdmin.EndInit();
                    }

                    // Focus moves to the group cell of the last loaded row. For example, with 3
                    // rows that is DataRows[2].Cells[1]. Edit mode is entered only if the cell is
                    // not read-only, and IsReadOnlyAmbient also takes the column's setting into
                    // account.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }
                    // The handlers are reattached only after the whole load, so rows the user adds
                    // later do trigger them.
                    gridGroupAdmin.InitializingNewDataRow += new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged += new System.EventHandler(this.dataRowTemplate1_CellValueChanged);
                }

                //Populate a combo box for allowing selection of the app to associate with a group
                comboEditor2 = new ComboBoxEditor();
                // The feature-name combo lists every name from GetAppNameList. When that list is
                // empty, the Feature Name column becomes read-only and keeps its default editor.
                templateComboBox2 = new WinComboBox();
                // Every stored feature is offered, once each, in both views.
                dsApps = objclsGroupAdminData.GetAppNameList();
                if (dsApps.Tables[0].Rows.Count > 0)
                {
                    foreach (DataRow row in dsApps.Tables[0].Rows)
                    {
                        templateComboBox2.Items.Add(row["AppName"].ToString());
                    }
                    // Turning off free text limits the cell to the listed names.
                    templateComboBox2.AllowFreeText = false;
                    comboEditor2 = new ComboBoxEditor(templateComboBox2);
                    columnAppName.CellEditorManager = comboEditor2;
                }
                else
                {
                    gridGroupAdmin.Columns["Feature Name"].ReadOnly = true;
                }

                //Populate a combo box for allowing selection of the app group to associate with an app
                objclsGroupAdminData = new clsGroupAdminData();
                // The group list is queried on the newly created data object.
                dsApps = objclsGroupAdminData.GetAppGroupList();

                comboEditor = new ComboBoxEditor();
                templateComboBox = new WinComboBox();
                // "None" is put first only when at least one group exists. For example, groups A
                // and B give the choices None, A, B. With no groups, the group column becomes
                // read-only instead.
                if (dsApps.Tables[0].Rows.Count > 0)
                {
                    templateComboBox.Items.Add("None");
                    foreach (DataRow row in dsApps.Tables[0].Rows)
                    {
                        templateComboBox.Items.Add(row["AppGroupName"].ToString());
                    }
                    templateComboBox.AllowFreeText = false;
                    comboEditor = new ComboBoxEditor(templateComboBox);
                    columnAppGroupName.CellEditorManager = comboEditor;
                }
                else
                {
                    gridGroupAdmin.Columns["Feature Group Name"].ReadOnly = true;
                }

                // After combos get populated, set the sizing for the grid and combo in each column to match
                GridSizeCall();
                gridGroupAdmin_Resize(sender, e);
                // The drop-downs are 98 pixels high and as wide as columns 0 and 1.
                templateComboBox2.DropDownSize = new System.Drawing.Size(this.gridGroupAdmin.Columns[0].Width, 98);
                templateComboBox.DropDownSize = new System.Drawing.Size(this.gridGroupAdmin.Columns[1].Width, 98);

                Cursor.Current = Cursors.Default;
            }
            catch (Exception ex)
            {
                // Any exception from the data calls or grid setup ends up here and is shown in a
                // message box with the exception text.
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }





        /// <summary>
        /// Builds a read-only version of the same membership view. It takes the current item from
        /// the Name of the selected ribbon tab instead of a button, never asks to save, builds no
        /// combos, and always loads the unfiltered list.
        /// </summary>
        private void FeatureAndFeatureGroupList()
        {
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                strCurrentItem = this.ribbonControl1.SelectedRibbonTabItem.Name;

                GridVisible();

                Xceed.Grid.Column columnAppName = new Xceed.Grid.Column("Feature Name", typeof(string));
                columnAppName.Width = 618;
                this.gridGroupAdmin.Columns.Add(columnAppName);

                Xceed.Grid.Column columnAppGroupName = new Xceed.Grid.Column("Feature Group Name", typeof(string));
                columnAppGroupName.Width = 618;
                this.gridGroupAdmin.Columns.Add(columnAppGroupName);

                Xceed.Grid.Column columnAppGroupNameHidden = new Xceed.Grid.Column("Feature Group Name Hidden", typeof(string));
                columnAppGroupNameHidden.Width = 618;
                this.gridGroupAdmin.Columns.Add(columnAppGroupNameHidden);

                this.gridGroupAdmin.Columns["Feature Name"].VisibleIndex = 0;
                this.gridGroupAdmin.Columns["Feature Group Name"].VisibleIndex = 1;
                this.gridGroupAdmin.Columns["Feature Group Name Hidden"].VisibleIndex = 2;

                // With all three columns read-only, the IsReadOnlyAmbient check further down keeps
                // the focused cell out of edit mode.
                gridGroupAdmin.Columns["Feature Name"].ReadOnly = true;
                gridGroupAdmin.Columns["Feature Group Name"].ReadOnly = true;
                gridGroupAdmin.Columns["Feature Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Feature Group Name Hidden"].Visible = false;

                GroupAdminGridStyle();

                objclsGroupAdminData = new clsGroupAdminData();
                // The same unfiltered junction query as FeatureAndGroupCommon, so both views show
                // the same rows.
                DataSet dsApps = objclsGroupAdminData.GetAppGroupJunctionList();
                if (dsApps.Tables[0].Rows.Count > 0)
                {
                    // The handlers are detached during the load for the same reason as in the
                    // editable view.
                    gridGroupAdmin.InitializingNewDataRow -= new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged -= new System.EventHandler(this.dataRowTemplate1_CellValueChanged);

                    for (int iRow = 0; iRow < dsApps.Tables[0].Rows.Count; iRow++)
                    {
                        gridGroupAdmin.BeginInit();

                        this.gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[iRow].BeginEdit();
                        gridGroupAdmin.DataRows[iRow].Cells["Feature Name"].Value = dsApps.Tables[0].Rows[iRow]["AppName"].ToString();
                        gridGroupAdmin.DataRows[iRow].Cells["Feature Group Name"].Value = dsApps.Tables[0].Rows[iRow]["AppGroupName"].ToString();
                        gridGroupAdmin.DataRows[iRow].Cells["Feature Group Name Hidden"].Value = dsApps.Tables[0].Rows[iRow]["AppGroupName"].ToString();
                        gridGroupAdmin.DataRows[iRow].EndEdit();

                        gridGroupAdmin.EndInit();
                    }

                    // Focus goes to the group cell of the last row, as in the editable view.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }

                    gridGroupAdmin.InitializingNewDataRow += new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged += new System.EventHandler(this.dataRowTemplate1_CellValueChanged);
                }

                GridSizeCall();
                // null is passed for both arguments because there is no event source here. Unlike
                // the other views, footer rows are cleared after the sizing step.
                gridGroupAdmin_Resize(null, null);
                this.gridGroupAdmin.FooterRows.Clear();
            }
            catch (Exception ex)
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Builds the editable server list with name, description, an integer licence override, and
        /// a hidden copy of the name. The save prompt and ribbon-button handling work the same way
        /// as in FeatureAndGroupCommon.
        /// </summary>
        private void btnServer_Click(object sender, EventArgs e)
        {
            try
            {
                if (e != null)
                {
                    if (sender.ToString() != "Read from Options File")
                    {
                        if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && (sender as ButtonX).Text != "Delete"))
                        {
                            DoYouWantToSave(sender, e);
                        }
                    }
                }

                try
                {
                    Cursor.Current = Cursors.WaitCursor;
                    ButtonItem btn;
                    btn = (ButtonItem)sender;
                    // Here the current item is the button's Text, not its Tag as in the feature
                    // view.
                    strCurrentItem = btn.Text; // THis is how it is done on the other pages
                    UncheckAllButtons();
                    btn.Checked = true;
                }
                catch
                {
                    //Dont Care
                }

                GridVisible();

                Xceed.Grid.Column columnServerName = new Xceed.Grid.Column("Server Name", typeof(string));
                columnServerName.Width = 412;
                this.gridGroupAdmin.Columns.Add(columnServerName);

                Xceed.Grid.Column columnServerDescription = new Xceed.Grid.Column("Server Description", typeof(string));
                columnServerDescription.Width = 412;
                this.gridGroupAdmin.Columns.Add(columnServerDescription);

                // The licence override column is typed Int32, so its cells hold numbers rather
                // than text.
                Xceed.Grid.Column columnMaxLicense = new Xceed.Grid.Column("Override Available Licenses", typeof(Int32));
                columnMaxLicense.Width = 412;
                this.gridGroupAdmin.Columns.Add(columnMaxLicense);

                // The hidden copy of the name is only 1 pixel wide and is also made invisible
                // below.
                Xceed.Grid.Column columnServerNameHidden = new Xceed.Grid.Column("Server Name Hidden", typeof(string));
                columnServerNameHidden.Width = 1;
                this.gridGroupAdmin.Columns.Add(columnServerNameHidden);

                // Need to hardcode to not move columns around.  Eat too much time in code to attempt to determine
                // the next available spot, so just hardcode it
                this.gridGroupAdmin.Columns["Server Name"].VisibleIndex = 0;
                this.gridGroupAdmin.Columns["Server Description"].VisibleIndex = 1;
                this.gridGroupAdmin.Columns["Override Available Licenses"].VisibleIndex = 2;
                this.gridGroupAdmin.Columns["Server Name Hidden"].VisibleIndex = 3;

                // Name, description and override can be edited. Only the hidden copy is read-only.
                gridGroupAdmin.Columns["Server Name"].ReadOnly = false;
                gridGroupAdmin.Columns["Server Description"].ReadOnly = false;
                gridGroupAdmin.Columns["Override Available Licenses"].ReadOnly = false;
                gridGroupAdmin.Columns["Server Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Server Name Hidden"].Visible = false;

                GroupAdminGridStyle();



                objclsGroupAdminData = new clsGroupAdminData();
                // Each server row supplies ServerName, Description and MaxLic. ServerName is
                // written to both the visible and the hidden name columns.
                DataSet dsServers = objclsGroupAdminData.GetServerNameList();
                if (dsServers.Tables[0].Rows.Count > 0)
                {
                    // The handlers are detached so that loading server rows does not fire them.
                    gridGroupAdmin.InitializingNewDataRow -= new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged -= new System.EventHandler(this.dataRowTemplate1_CellValueChanged);

                    // As in the feature view, the new row is reached through DataRows[iRow], which
                    // assumes the grid held no data rows before the loop.
                    for (int iRow = 0; iRow < dsServers.Tables[0].Rows.Count; iRow++)
                    {
                        gridGroupAdmin.BeginInit();

                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[iRow].BeginEdit();
                        gridGroupAdmin.DataRows[iRow].Cells["Server Name"].Value = dsServers.Tables[0].Rows[iRow]["ServerName"].ToString();
                        gridGroupAdmin.DataRows[iRow].Cells["Server Name Hidden"].Value = dsServers.Tables[0].Rows[iRow]["ServerName"].ToString();
                        gridGroupAdmin.DataRows[iRow].Cells["Server Description"].Value = dsServers.Tables[0].Rows[iRow]["Description"].ToString();
                        // Can't just use the data row, as it will give a cast error, cast on a null data value.  Check for nultl first
                        if (dsServers.Tables[0].Rows[iRow]["MaxLic"] != System.DBNull.Value)
                        {
                            // Convert.ToInt32 accepts any numeric column type. For example, a
                            // stored 25 shows as 25.
                            gridGroupAdmin.DataRows[iRow].Cells["Override Available Licenses"].Value = Convert.ToInt32(dsServers.Tables[0].Rows[iRow]["MaxLic"]);
                        }
                        else
                        {
                            // A NULL MaxLic shows as 0, so after loading, a missing override and a
                            // stored 0 look the same in the grid.
                            gridGroupAdmin.DataRows[iRow].Cells["Override Available Licenses"].Value = 0;
                        }

                        gridGroupAdmin.DataRows[iRow].EndEdit();

                        gridGroupAdmin.EndInit();
                    }
                    // Focus goes to the name cell, column 0, of the last server row, and edit mode
                    // is entered because that column is editable.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[0];
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }
                    // The handlers are reattached only after the whole list is loaded.
                    gridGroupAdmin.InitializingNewDataRow += new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged += new System.EventHandler(this.dataRowTemplate1_CellValueChanged);
                }

                GridSizeCall();
                // The real sender and e are passed on to the resize handler, unlike the read-only
                // feature view, which passes null.
                gridGroupAdmin_Resize(sender, e);


                // The wait cursor is cleared only on this success path.
                Cursor.Current = Cursors.Default;
            }
            catch (Exception ex)
            {
                // Errors from the query or grid setup are shown in a message box with the
                // exception text.
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Builds the editable server group list. It mirrors btnServer_Click, with group names and
        /// descriptions in place of server ones and the same licence override column.
        /// </summary>
        private void btnServerGroup_Click(object sender, EventArgs e)
        {
            try
            {
                if (e != null)
                {
                    if (sender.ToString() != "Read from Options File")
                    {
                        if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && (sender as ButtonX).Text != "Delete"))
                        {
                            DoYouWantToSave(sender, e);
                        }
                    }
                }

                try
                {
                    Cursor.Current = Cursors.WaitCursor;
                    ButtonItem btn;
                    btn = (ButtonItem)sender;
                    // As in the server view, the button's Text becomes the current item.
                    strCurrentItem = btn.Text; // This is how it is done on the other pages
                    UncheckAllButtons();
                    btn.Checked = true;
                }
                catch
                {
                    //Dont Care
                }

                GridVisible();

                Xceed.Grid.Column columnServerGroupName = new Xceed.Grid.Column("Server Group Name", typeof(string));
                columnServerGroupName.Width = 412;
                this.gridGroupAdmin.Columns.Add(columnServerGroupName);

                Xceed.Grid.Column columnServerGroupDescription = new Xceed.Grid.Column("Server Group Description", typeof(string));
                columnServerGroupDescription.Width = 412;
                this.gridGroupAdmin.Columns.Add(columnServerGroupDescription);

                // The same column name, "Override Available Licenses", is reused, so code that
                // looks up that column by name works in both server views.
                Xceed.Grid.Column columnMaxLicense = new Xceed.Grid.Column("Override Available Licenses", typeof(Int32));
                columnMaxLicense.Width = 412;
                this.gridGroupAdmin.Columns.Add(columnMaxLicense);


                // The hidden copy of the group name is 1 pixel wide, read-only and not visible.
                Xceed.Grid.Column columnServerGroupNameHidden = new Xceed.Grid.Column("Server Group Name Hidden", typeof(string));
                columnServerGroupNameHidden.Width = 1;
                this.gridGroupAdmin.Columns.Add(columnServerGroupNameHidden);

                // Need to hardcode to not move columns around.  Eat too much time in code to attempt to determine
                // the next available spot, so just hardcode it
                this.gridGroupAdmin.Columns["Server Group Name"].VisibleIndex = 0;
                this.gridGroupAdmin.Columns["Server Group Description"].VisibleIndex = 1;
                this.gridGroupAdmin.Columns["Override Available Licenses"].VisibleIndex = 2;
                this.gridGroupAdmin.Columns["Server Group Name Hidden"].VisibleIndex = 3;

                gridGroupAdmin.Columns["Server Group Name"].ReadOnly = false;
                gridGroupAdmin.Columns["Server Group Description"].ReadOnly = false;
                gridGroupAdmin.Columns["Override Available Licenses"].ReadOnly = false;
                gridGroupAdmin.Columns["Server Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Server Group Name Hidden"].Visible = false;

                GroupAdminGridStyle();


                objclsGroupAdminData = new clsGroupAdminData();
                // Each row supplies ServerGroupName, Description and MaxLic.
                DataSet dsServerGroups = objclsGroupAdminData.GetServerGroupList();

                if (dsServerGroups.Tables[0].Rows.Count > 0)
                {
                    // The handlers are detached while group rows are loaded.
                    gridGroupAdmin.InitializingNewDataRow -= new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged -= new System.EventHandler(this.dataRowTemplate1_CellValueChanged);

                    for (int iRow = 0; iRow < dsServerGroups.Tables[0].Rows.Count; iRow++)
                    {
                        gridGroupAdmin.BeginInit();

                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[iRow].BeginEdit();
                        // The group name is written to both the visible and the hidden column, as
                        // server names are in the server view.
                        gridGroupAdmin.DataRows[iRow].Cells["Server Group Name"].Value = dsServerGroups.Tables[0].Rows[iRow]["ServerGroupName"].ToString();
                        gridGroupAdmin.DataRows[iRow].Cells["Server Group Name Hidden"].Value = dsServerGroups.Tables[0].Rows[iRow]["ServerGroupName"].ToString();
                        gridGroupAdmin.DataRows[iRow].Cells["Server Group Description"].Value = dsServerGroups.Tables[0].Rows[iRow]["Description"].ToString();
                        // Can't just use the data row, as it will give a cast error, cast on a null data value.  Check for nultl first
                        if (dsServerGroups.Tables[0].Rows[iRow]["MaxLic"] != System.DBNull.Value)
                        {
                            // A numeric MaxLic is converted to an integer, and NULL becomes 0 in
                            // the else branch.
                            gridGroupAdmin.DataRows[iRow].Cells["Override Available Licenses"].Value = Convert.ToInt32(dsServerGroups.Tables[0].Rows[iRow]["MaxLic"]);
                        }
                        else
                        {
                            gridGroupAdmin.DataRows[iRow].Cells["Override Available Licenses"].Value = 0;
                        }

                        gridGroupAdmin.DataRows[iRow].EndEdit();
                        gridGroupAdmin.EndInit();
                    }
                    // Focus goes to the name cell of the last group row.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[0];
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }
                    // The handlers are reattached after the load finishes.
                    gridGroupAdmin.InitializingNewDataRow += new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged += new System.EventHandler(this.dataRowTemplate1_CellValueChanged);
                }


                // Sizing runs after the columns and rows are in place.
                GridSizeCall();
                gridGroupAdmin_Resize(sender, e);

                Cursor.Current = Cursors.Default;
            }
            catch (Exception ex)
            {
                // Any exception is shown in a message box.
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// The flag is set before the call, so it already holds the unfiltered mode while
        /// ServerAndGroupCommon runs.
        /// </summary>
        private void btnServerAndGroup_Click(object sender, EventArgs e)
        {
            bFilteredButton = false;
            ServerAndGroupCommon(sender, e, false);
        }

        /// <summary>
        /// Same as the unfiltered handler except that bFilteredButton and the argument passed are
        /// both true.
        /// </summary>
        private void btnServerAndGroupFiltered_Click(object sender, EventArgs e)
        {
            bFilteredButton = true;
            ServerAndGroupCommon(sender, e, true);
        }
    }
}
