/*
 * Builds and fills the form's single Xceed grid for several administration views: server-to-group
 * membership (editable, filtered or unfiltered, and read-only), users, and user groups. Each
 * loader runs the same sequence. It may offer to save pending edits, marks the calling ribbon
 * button, resets the grid through GridVisible, defines and styles columns, and queries a new
 * clsGroupAdminData for a DataSet. It then copies the rows in with the grid's row and cell
 * handlers detached, and finally resizes. Hidden columns keep each row's loaded key beside its
 * editable copy. The views share the strCurrentItem, objclsGroupAdminData, combo editor and
 * bFilteredButton fields.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using System.IO;
using GroupAdminWildCard_DLL;
using System.Text.RegularExpressions;
using Xceed.Grid;
using Xceed.Grid.Editors;
using Xceed.Editors;

namespace Group_Administrator
{
    public partial class frmGroupAdmin : DevComponents.DotNetBar.Office2007RibbonForm
    {
        /// <summary>
        /// Loads the server-to-server-group membership view in editable form, with bFiltered
        /// choosing between the filtered and the full junction query. Both name columns get
        /// drop-down editors filled from the stored server and server group lists, so values are
        /// picked rather than typed.
        /// </summary>
        private void ServerAndGroupCommon(object sender, EventArgs e,bool bFiltered)
        {
            try
            {
                // The save prompt is skipped when there is no event (a programmatic call passing
                // null e) or when the sender's text is "Read from Options File"; otherwise pending
                // edits are offered for saving before the grid is rebuilt.
                if (e != null && sender.ToString() != "Read from Options File")
                {
                    // if the below test is satisified then a special situation is in play ; "delete" versus other buttons being called
                    if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && ((ButtonX)sender).Text != "Delete"))
                    {
                        // The test uses the non-short-circuit |, so both sides run, but the cast
                        // to ButtonX only happens after the type name already matches, so a sender
                        // of another type never reaches it; a ButtonX labelled Delete is the one
                        // sender that skips the prompt here.
                        DoYouWantToSave(sender, e);
                    }
                }
                // The cast to ButtonItem throws for any other sender type, such as a ButtonX or a
                // programmatic caller; the empty catch lets loading continue with strCurrentItem
                // and the ribbon check marks left as they were. The wait cursor is set before the
                // cast, so it still shows in that case.
                try
                {
                    Cursor.Current = Cursors.WaitCursor;
                    DevComponents.DotNetBar.ButtonItem buttonItem = (DevComponents.DotNetBar.ButtonItem)sender;
                    // The button's Tag names the current item here, while the user views below use
                    // the button's Text instead.
                    strCurrentItem = buttonItem.Tag.ToString();
                    // Clearing the checks first and then checking this button leaves the calling
                    // button as the highlighted one.
                    UncheckAllButtons();
                    buttonItem.Checked = true;
                }
                catch { }
                GridVisible();

                // The delete button is both disabled and hidden in this view.
                btnDelete.Enabled = false;
                btnDelete.Visible = false;

                gridGroupAdmin.FooterRows.Clear();
                
                // Both visible columns are 618 wide, 1236 in total, the same total the user views
                // reach with 4 × 309 and 3 × 412.
                Column columnServerName = new Column("Server Name", typeof(string));
                columnServerName.Width = 618;

                gridGroupAdmin.Columns.Add(columnServerName);
                Column columnServerGroupName = new Column("Server Group Name",
                    typeof(string));
                columnServerGroupName.Width = 618;
                gridGroupAdmin.Columns.Add(columnServerGroupName);

                // Used new column to track original server group name in case the server group gets updated to something else
                Column columnServerGroupNameHidden = new Column("Server Group Name Hidden",
                    typeof(string));
                columnServerGroupNameHidden.Width = 618;
                gridGroupAdmin.Columns.Add(columnServerGroupNameHidden);

                gridGroupAdmin.Columns["Server Name"].VisibleIndex = 0;
                gridGroupAdmin.Columns["Server Group Name"].VisibleIndex = 1;
                gridGroupAdmin.Columns["Server Group Name Hidden"].VisibleIndex = 2;

                // Both visible columns start editable; either may be locked further down if its
                // choice list comes back empty.
                gridGroupAdmin.Columns["Server Name"].ReadOnly = false;
                gridGroupAdmin.Columns["Server Group Name"].ReadOnly = false;
                gridGroupAdmin.Columns["Server Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Server Group Name Hidden"].Visible = false;
                GroupAdminGridStyle();
                // A new data object is created for each load, replacing whatever the shared
                // objclsGroupAdminData field held before.
                objclsGroupAdminData = new clsGroupAdminData();
                DataSet ds;
                if (bFiltered)
                {
                    ds = objclsGroupAdminData.GetServerGroupJunctionListFiltered();
                }
                else
                {
                    ds = objclsGroupAdminData.GetServerGroupJunctionList();
                }

                // With no rows the grid stays empty and the handlers are never detached, so
                // nothing needs reattaching.
                if (ds.Tables[0].Rows.Count > 0)
                {
                    // Detaching these handlers while rows are copied in keeps the bulk load from
                    // being treated as newly added rows or as user edits; they are attached again
                    // right after the loop.
                    this.gridGroupAdmin.InitializingNewDataRow -= new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged -= new System.EventHandler(dataRowTemplate1_CellValueChanged);

                    // Each stored row becomes one grid row, addressed as DataRows[rowIndex], which
                    // relies on the grid holding no data rows when the loop starts. For example,
                    // with three stored rows the new rows are 0, 1 and 2, and focus below goes to
                    // row 2.
                    for (int rowIndex = 0; rowIndex < ds.Tables[0].Rows.Count; rowIndex++)
                    {
                        // Insert a new row
                        gridGroupAdmin.BeginInit();
                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[rowIndex].BeginEdit();
                        gridGroupAdmin.DataRows[rowIndex].Cells["Server Name"].Value = ds.Tables[0].Rows[rowIndex]["ServerName"].ToString();
                        gridGroupAdmin.DataRows[rowIndex].Cells["Server Group Name"].Value = ds.Tables[0].Rows[rowIndex]["ServerGroupName"].ToString();
                        // The visible and hidden group cells get the same loaded value, so
                        // comparing them later shows whether the user changed the group.
                        gridGroupAdmin.DataRows[rowIndex].Cells["Server Group Name Hidden"].Value = ds.Tables[0].Rows[rowIndex]["ServerGroupName"].ToString();
                        gridGroupAdmin.DataRows[rowIndex].EndEdit();
                        gridGroupAdmin.EndInit();
                    }

                    // Focus goes to the group cell (index 1) of the last loaded row. Edit mode is
                    // entered only when that cell is not read-only, whether set on the cell itself
                    // or inherited from its column, row or grid.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }

                    this.gridGroupAdmin.InitializingNewDataRow += new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged += new System.EventHandler(dataRowTemplate1_CellValueChanged);
                }

                // The combo combobox editors need a template column ; which does nothing except provide a value until the real selecting occurs ; this is just a XCeed thing
                comboEditor2 = new ComboBoxEditor();
                templateComboBox2 = new WinComboBox();

                // The server choices are every stored server, once each, in both views. With no
                // servers the column is locked, since an empty drop-down would give nothing to
                // pick.
                ds = objclsGroupAdminData.GetServerNameList();
                if (ds.Tables[0].Rows.Count > 0)
                {
                    foreach (System.Data.DataRow row in ds.Tables[0].Rows)
                    {
                        templateComboBox2.Items.Add(row["ServerName"].ToString());
                    }
                    // With free text off, a cell can only take one of the listed names.
                    templateComboBox2.AllowFreeText = false;
                    comboEditor2 = new ComboBoxEditor(templateComboBox2);
                    columnServerName.CellEditorManager = comboEditor2;
                }
                else
                {
                    gridGroupAdmin.Columns["Server Name"].ReadOnly = true;
                }

                // A second data object is created for the group list query.
                objclsGroupAdminData = new clsGroupAdminData();
                ds = objclsGroupAdminData.GetServerGroupList();
                comboEditor = new ComboBoxEditor();
                templateComboBox = new WinComboBox();
                if (ds.Tables[0].Rows.Count > 0)
                {
                    // "None" is placed first, ahead of the stored group names, giving a choice
                    // that names no stored group; it is only added when at least one group exists.
                    templateComboBox.Items.Add("None");
                    foreach (System.Data.DataRow row in ds.Tables[0].Rows)
                    {
                        templateComboBox.Items.Add(row["ServerGroupName"].ToString());
                    }
                    templateComboBox.AllowFreeText = false;
                    comboEditor = new ComboBoxEditor(templateComboBox);
                    columnServerGroupName.CellEditorManager = comboEditor;
                }
                else
                {
                    // With no stored groups the group column is locked, and "None" is not offered
                    // either.
                    gridGroupAdmin.Columns["Server Group Name"].ReadOnly = true;
                }

                GridSizeCall();

                // The resize runs before the drop-down sizes are set, so each list opens as wide
                // as its column's width after resizing, and 98 pixels tall.
                gridGroupAdmin_Resize(sender, e);
                templateComboBox2.DropDownSize = new Size(gridGroupAdmin.Columns[0].Width, 98);
                templateComboBox.DropDownSize = new Size(gridGroupAdmin.Columns[1].Width, 98);

                Cursor.Current = Cursors.Default;
            }
            catch (Exception ex)
            {
                // Any failure ends the load at the step that threw and is shown in a message box;
                // the grid keeps whatever columns and rows were built up to that point.
                MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Shows the same membership data read-only: it has no save prompt, no ribbon button
        /// bookkeeping, no drop-down editors, and it always uses the unfiltered list. The current
        /// item is taken from the selected ribbon tab's Name instead of from a button.
        /// </summary>
        private void ServerAndServerGroupList()
        {
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                strCurrentItem = ribbonControl1.SelectedRibbonTabItem.Name;
                GridVisible();

                Column columnServerName = new Column("Server Name", typeof(string));
                columnServerName.Width = 618;

                gridGroupAdmin.Columns.Add(columnServerName);
                Column columnServerGroupName = new Column("Server Group Name",
                    typeof(string));
                columnServerGroupName.Width = 618;
                gridGroupAdmin.Columns.Add(columnServerGroupName);

                // Used new column to track original server group name in case the server group gets updated to something else
                Column columnServerGroupNameHidden = new Column("Server Group Name Hidden",
                    typeof(string));
                columnServerGroupNameHidden.Width = 618;
                gridGroupAdmin.Columns.Add(columnServerGroupNameHidden);

                gridGroupAdmin.Columns["Server Name"].VisibleIndex = 0;
                gridGroupAdmin.Columns["Server Group Name"].VisibleIndex = 1;
                gridGroupAdmin.Columns["Server Group Name Hidden"].VisibleIndex = 2;

                // All three columns are locked, so the edit-mode check below does not open the
                // focused cell for editing.
                gridGroupAdmin.Columns["Server Name"].ReadOnly = true;
                gridGroupAdmin.Columns["Server Group Name"].ReadOnly = true;
                gridGroupAdmin.Columns["Server Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Server Group Name Hidden"].Visible = false;
                GroupAdminGridStyle();
                objclsGroupAdminData = new clsGroupAdminData();
                DataSet ds;

                ds = objclsGroupAdminData.GetServerGroupJunctionList();

                if (ds.Tables[0].Rows.Count > 0)
                {
                    this.gridGroupAdmin.InitializingNewDataRow -= new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged -= new System.EventHandler(dataRowTemplate1_CellValueChanged);

                    for (int rowIndex = 0; rowIndex < ds.Tables[0].Rows.Count; rowIndex++)
                    {
                        // Insert a new row
                        gridGroupAdmin.BeginInit();
                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[rowIndex].BeginEdit();
                        gridGroupAdmin.DataRows[rowIndex].Cells["Server Name"].Value = ds.Tables[0].Rows[rowIndex]["ServerName"].ToString();
                        gridGroupAdmin.DataRows[rowIndex].Cells["Server Group Name"].Value = ds.Tables[0].Rows[rowIndex]["ServerGroupName"].ToString();
                        gridGroupAdmin.DataRows[rowIndex].Cells["Server Group Name Hidden"].Value = ds.Tables[0].Rows[rowIndex]["ServerGroupName"].ToString();
                        gridGroupAdmin.DataRows[rowIndex].EndEdit();

                        gridGroupAdmin.EndInit();
                    }

                    // Focus lands on the last row's group cell, the same as in the editable view.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }
                    this.gridGroupAdmin.InitializingNewDataRow += new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged += new System.EventHandler(dataRowTemplate1_CellValueChanged);
                }
                GridSizeCall();
                // Called with null arguments because this method has no event of its own to pass
                // on.
                gridGroupAdmin_Resize(null, null);
                // Footer rows are cleared after sizing here, while the editable view clears them
                // before it builds its columns.
                gridGroupAdmin.FooterRows.Clear();
            }
            catch (Exception ex)
            {
                MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Loads the user list into an editable grid with a name column and three description
        /// columns. It applies the same save prompt and button handling as the membership view, but
        /// records the button's Text rather than its Tag.
        /// </summary>
        private void btnUser_Click(object sender, EventArgs e)
        {
            try
            {
                if (e != null && sender.ToString() != "Read from Options File")
                {
                    // if the below test is satisified then a special situation is in play ; "delete" versus other buttons being called
                    if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && ((ButtonX)sender).Text != "Delete"))
                    {
                        DoYouWantToSave(sender, e);
                    }
                }
                try
                {
                    Cursor.Current = Cursors.WaitCursor;
                    DevComponents.DotNetBar.ButtonItem buttonItem = (DevComponents.DotNetBar.ButtonItem)sender;
                    strCurrentItem = buttonItem.Text;
                    UncheckAllButtons();
                    buttonItem.Checked = true;
                }
                catch { }
                GridVisible();

                // The read-from-options-file button is enabled whenever one of the user views is
                // loaded.
                btnUserReadFromOptionFile.Enabled = true;

                Column columnUserName = new Column("User Name", typeof(string));
                columnUserName.Width = 309;
                gridGroupAdmin.Columns.Add(columnUserName);

                Column columnUserDescription1 = new Column("User Description1", typeof(string));
                columnUserDescription1.Width = 309;
                gridGroupAdmin.Columns.Add(columnUserDescription1);

                Column columnUserDescription2 = new Column("User Description2", typeof(string));
                columnUserDescription2.Width = 309;
                gridGroupAdmin.Columns.Add(columnUserDescription2);    

                Column columnUserDescription3 = new Column("User Description3", typeof(string));
                columnUserDescription3.Width = 309;
                gridGroupAdmin.Columns.Add(columnUserDescription3); 

                // used to track what originalusername was so that it can be updated correctly
                Column columnUserNameHidden = new Column("User Name Hidden",
                    typeof(string));
                // The hidden original-name column is 1 pixel wide and also set invisible, keeping
                // it out of view.
                columnUserNameHidden.Width = 1;
                gridGroupAdmin.Columns.Add(columnUserNameHidden);

                gridGroupAdmin.Columns["User Name"].VisibleIndex = 0;
                gridGroupAdmin.Columns["User Description1"].VisibleIndex = 1;
                gridGroupAdmin.Columns["User Description2"].VisibleIndex = 2;
                gridGroupAdmin.Columns["User Description3"].VisibleIndex = 3;
                gridGroupAdmin.Columns["User Name Hidden"].VisibleIndex = 4;

                gridGroupAdmin.Columns["User Name"].ReadOnly = false;
                gridGroupAdmin.Columns["User Description1"].ReadOnly = false;
                gridGroupAdmin.Columns["User Description2"].ReadOnly = false;
                gridGroupAdmin.Columns["User Description3"].ReadOnly = false;
                gridGroupAdmin.Columns["User Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["User Name Hidden"].Visible = false;
                GroupAdminGridStyle();
                objclsGroupAdminData = new clsGroupAdminData();
                DataSet ds = objclsGroupAdminData.GetUserList();

                if (ds.Tables[0].Rows.Count > 0)
                {
                    this.gridGroupAdmin.InitializingNewDataRow -= new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged -= new System.EventHandler(dataRowTemplate1_CellValueChanged);

                    for (int rowIndex = 0; rowIndex < ds.Tables[0].Rows.Count; rowIndex++)
                    {
                        // Insert a new row
                        gridGroupAdmin.BeginInit();
                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[rowIndex].BeginEdit();
                        // The loaded name goes into both the visible and the hidden cell.
                        // Descriptions are copied through ToString, so a database null shows as an
                        // empty string.
                        gridGroupAdmin.DataRows[rowIndex].Cells["User Name"].Value = ds.Tables[0].Rows[rowIndex]["UserName"].ToString();
                        gridGroupAdmin.DataRows[rowIndex].Cells["User Name Hidden"].Value = ds.Tables[0].Rows[rowIndex]["UserName"].ToString();
                        gridGroupAdmin.DataRows[rowIndex].Cells["User Description1"].Value = ds.Tables[0].Rows[rowIndex]["UserDescription1"].ToString();
                        gridGroupAdmin.DataRows[rowIndex].Cells["User Description2"].Value = ds.Tables[0].Rows[rowIndex]["UserDescription2"].ToString();
                        gridGroupAdmin.DataRows[rowIndex].Cells["User Description3"].Value = ds.Tables[0].Rows[rowIndex]["UserDescription3"].ToString();
                        gridGroupAdmin.DataRows[rowIndex].EndEdit();
                        gridGroupAdmin.EndInit();
                    }

                    // In the user views, focus goes to the name cell (index 0) of the last row
                    // rather than the second column.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[0];
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }

                    this.gridGroupAdmin.InitializingNewDataRow += new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged += new System.EventHandler(dataRowTemplate1_CellValueChanged);
                }
                GridSizeCall();
                gridGroupAdmin_Resize(sender, e);
                Cursor.Current = Cursors.Default;
            }
            catch (Exception ex)
            {
                MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Loads user groups with a name, a description and an integer license override column,
        /// following the same steps as btnUser_Click.
        /// </summary>
        private void btnUserGroup_Click(object sender, EventArgs e)
        {
            try
            {
                if (e != null && sender.ToString() != "Read from Options File")
                {
                    // if the below test is satisified then a special situation is in play ; "delete" versus other buttons being called
                    if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && ((ButtonX)sender).Text != "Delete"))
                    {
                        DoYouWantToSave(sender, e);
                    }
                }
                try
                {
                    Cursor.Current = Cursors.WaitCursor;
                    DevComponents.DotNetBar.ButtonItem buttonItem = (DevComponents.DotNetBar.ButtonItem)sender;
                    strCurrentItem = buttonItem.Text;
                    UncheckAllButtons();
                    buttonItem.Checked = true;
                }
                catch { }
                GridVisible();

                btnUserReadFromOptionFile.Enabled = true;

                Column columnUserGroupName = new Column("User Group Name", typeof(string));
                columnUserGroupName.Width = 412;
                gridGroupAdmin.Columns.Add(columnUserGroupName);

                Column columnUserGroupDescription = new Column("User Group Description", typeof(string));
                columnUserGroupDescription.Width = 412;
                gridGroupAdmin.Columns.Add(columnUserGroupDescription);
                
                // This column is typed int, so each of its cells is given an Int32 below.
                Column columnMaxLicense = new Column("Override Available Licenses", typeof(int));
                columnMaxLicense.Width = 412;
                gridGroupAdmin.Columns.Add(columnMaxLicense); 

                // used to track what originalusername was so that it can be updated correctly
                Column columnUserGroupNameHidden = new Column("User Group Name Hidden",
                    typeof(string));
                columnUserGroupNameHidden.Width = 1;
                gridGroupAdmin.Columns.Add(columnUserGroupNameHidden);

                gridGroupAdmin.Columns["User Group Name"].VisibleIndex = 0;
                gridGroupAdmin.Columns["User Group Description"].VisibleIndex = 1;
                gridGroupAdmin.Columns["Override Available Licenses"].VisibleIndex = 2;
                gridGroupAdmin.Columns["User Group Name Hidden"].VisibleIndex = 3;

                gridGroupAdmin.Columns["User Group Name"].ReadOnly = false;
                gridGroupAdmin.Columns["User Group Description"].ReadOnly = false;
                gridGroupAdmin.Columns["Override Available Licenses"].ReadOnly = false;
                gridGroupAdmin.Columns["User Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["User Group Name Hidden"].Visible = false;
                GroupAdminGridStyle();
                objclsGroupAdminData = new clsGroupAdminData();
                DataSet ds = objclsGroupAdminData.GetUserGroupList();

                if (ds.Tables[0].Rows.Count > 0)
                {
                    this.gridGroupAdmin.InitializingNewDataRow -= new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged -= new System.EventHandler(dataRowTemplate1_CellValueChanged);

                    for (int rowIndex = 0; rowIndex < ds.Tables[0].Rows.Count; rowIndex++)
                    {
                        // Insert a new row
                        gridGroupAdmin.BeginInit();
                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[rowIndex].BeginEdit();
                        gridGroupAdmin.DataRows[rowIndex].Cells["User Group Name"].Value = ds.Tables[0].Rows[rowIndex]["GroupName"].ToString();
                        // The group name is stored twice, like the user name above, so the row can
                        // still be matched to its stored group after a rename.
                        gridGroupAdmin.DataRows[rowIndex].Cells["User Group Name Hidden"].Value = ds.Tables[0].Rows[rowIndex]["GroupName"].ToString();
                        gridGroupAdmin.DataRows[rowIndex].Cells["User Group Description"].Value = ds.Tables[0].Rows[rowIndex]["GroupDescription"].ToString();
                        // A null MaxLic is shown as 0, so a stored null and a stored zero look the
                        // same in the grid; any other value goes through Convert.ToInt32, so a
                        // stored 25 shows as 25.
                        if (ds.Tables[0].Rows[rowIndex]["MaxLic"] != System.DBNull.Value)
                        {
                            gridGroupAdmin.DataRows[rowIndex].Cells["Override Available Licenses"].Value = Convert.ToInt32(ds.Tables[0].Rows[rowIndex]["MaxLic"]);
                        }
                        else
                        {
                            gridGroupAdmin.DataRows[rowIndex].Cells["Override Available Licenses"].Value = 0;
                        }
                        gridGroupAdmin.DataRows[rowIndex].EndEdit();
                        gridGroupAdmin.EndInit();
                    }

                    // Focus goes to the group name cell of the last row, entering edit mode only
                    // when that cell is not read-only.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[0];
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }

                    this.gridGroupAdmin.InitializingNewDataRow += new Xceed.Grid.InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    this.dataRowTemplate1.CellValueChanged += new System.EventHandler(dataRowTemplate1_CellValueChanged);
                }
                GridSizeCall();
                // The resize gets this click's own sender and event, as in the other button-driven
                // views.
                gridGroupAdmin_Resize(sender, e);
                Cursor.Current = Cursors.Default;
            }
            catch (Exception ex)
            {
                MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Clears the shared bFilteredButton flag before delegating, so the field records that the
        /// unfiltered button was used while the common user-and-group loader runs.
        /// </summary>
        private void btnUserAndGroup_Click(object sender, EventArgs e)
        {
            bFilteredButton = false;
            UserAndGroupCommon(sender, e, false);
        }

        /// <summary>
        /// Sets the shared bFilteredButton flag before delegating, so the field records that the
        /// filtered button was used, matching the true passed to the common loader.
        /// </summary>
        private void btnUserAndGroupFiltered_Click(object sender, EventArgs e)
        {
            bFilteredButton = true;
            UserAndGroupCommon(sender, e, true);
        }
    }
}
