/*
 * Builds the grids on the group admin form for user-to-group membership, hosts and host groups,
 * and also a read-only membership view. Each builder follows the same steps: it may prompt to
 * save, marks the clicked ribbon button and resets the grid through GridVisible. It then adds
 * named columns, loads rows from a new clsGroupAdminData and sizes the grid. Rows are added with
 * the grid's new-row and cell-change handlers detached, and the handlers are reattached
 * afterwards, so they don't run for loaded rows. Hidden read-only columns keep a copy of key
 * values as loaded, next to the editable ones. The form-level fields strCurrentItem,
 * objclsGroupAdminData and bFilteredButton are shared with the rest of the form.
 */
using System;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Data;
using System.IO;
using System.Reflection.Emit;
using System.Drawing;
using DevComponents.DotNetBar;
using Xceed.Grid;
using Xceed.Grid.Editors;
using Xceed.Editors;
using GroupAdminWildCard_DLL;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Group_Administrator
{
    public partial class frmGroupAdmin : Office2007RibbonForm
    {
        #region UserAndGroupCommon
        /// <summary>
        /// Fills the grid with user and group membership pairs, using the filtered list when
        /// bFiltered is true, and gives both visible columns drop-down editors. A null e skips the
        /// save prompt altogether.
        /// </summary>
        private void UserAndGroupCommon(object sender, EventArgs e, bool bFiltered)
        {
            // The outer try covers the whole build. Any exception is reported in a message box and
            // not passed on to the caller.
            try
            {
                // The save prompt runs only for a real event. The sender is matched by its
                // ToString text: a sender reporting "Read from Options File" never prompts. A
                // ButtonX is skipped only when its Text is Delete, and every other sender prompts.
                if (e != null)
                {
                    //Do you want to save prompt is to catch users save of user group
                    if (sender.ToString() != "Read from Options File")
                    {
                        // The non-short-circuit | evaluates both sides. The cast to ButtonX sits
                        // behind &&, so it happens only when the sender's type name matched.
                        if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && ((ButtonX)sender).Text != "Delete"))
                        {
                            DoYouWantToSave(sender, e);
                        }
                    }
                }

                try
                {
                    Cursor.Current = Cursors.WaitCursor;
                    // If the sender isn't a ButtonItem, the cast throws and the empty catch
                    // swallows the exception. strCurrentItem then keeps its previous value and the
                    // ribbon buttons are left as they were, while the build carries on.
                    ButtonItem btnItem = ((ButtonItem)sender);
                    // In this builder the key is the button's Tag; the host builders below use the
                    // button's Text instead.
                    strCurrentItem = btnItem.Tag.ToString();

                    UncheckAllButtons();

                    //I turned it on
                    btnItem.Checked = true;
                }
                catch
                {
                }

                // GridVisible runs before any column is added. The loop below writes row i through
                // DataRows[i], which assumes the grid holds no data rows when loading starts.
                GridVisible();

                btnDelete.Enabled = false;
                btnDelete.Visible = false;

                btnUserReadFromOptionFile.Enabled = false;

                gridGroupAdmin.FooterRows.Clear();
                // All three columns start at width 618. GridSizeCall and gridGroupAdmin_Resize run
                // at the end and can change these widths.
                Xceed.Grid.Column cmbColumn1 = new Xceed.Grid.Column("User Name", typeof(string));
                cmbColumn1.Width = 618;
                gridGroupAdmin.Columns.Add(cmbColumn1);

                Xceed.Grid.Column cmbColumn2 = new Xceed.Grid.Column("User Group Name", typeof(string));
                cmbColumn2.Width = 618;
                gridGroupAdmin.Columns.Add(cmbColumn2);

                // When a row is loaded, the hidden column gets the same GroupName as the visible
                // one. It is read-only and invisible, so it keeps the stored value after the
                // visible group is edited.
                Xceed.Grid.Column cmbColumn3 = new Xceed.Grid.Column("User Group Name Hidden", typeof(string));
                cmbColumn3.Width = 618;
                gridGroupAdmin.Columns.Add(cmbColumn3);

                gridGroupAdmin.Columns["User Name"].VisibleIndex = 0;
                gridGroupAdmin.Columns["User Group Name"].VisibleIndex = 1;
                gridGroupAdmin.Columns["User Group Name Hidden"].VisibleIndex = 2;

                gridGroupAdmin.Columns["User Name"].ReadOnly = false;
                gridGroupAdmin.Columns["User Group Name"].ReadOnly = false;
                gridGroupAdmin.Columns["User Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["User Group Name Hidden"].Visible = false;

                GroupAdminGridStyle();

                // A new clsGroupAdminData is created for each build and kept in the shared field,
                // replacing the instance the form held before.
                objclsGroupAdminData = new clsGroupAdminData();

                DataSet dsObject;

                //Check for filter button and get fitered list if true
                if (bFiltered)
                {
                    dsObject = objclsGroupAdminData.GetUserNameGroupListFiltered();
                }
                else
                {
                    dsObject = objclsGroupAdminData.GetUserNameGroupList();
                }


                // With no rows the grid stays empty, and the two handlers are never detached or
                // reattached.
                if (dsObject.Tables[0].Rows.Count > 0)
                {
                    // Both handlers are detached so that adding and filling rows in code doesn't
                    // run them. Each removal pairs with the += after the loop.
                    gridGroupAdmin.InitializingNewDataRow -= new InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    dataRowTemplate1.CellValueChanged -= new EventHandler(this.dataRowTemplate1_CellValueChanged);

                    for (int i = 0; i < dsObject.Tables[0].Rows.Count; i++)
                    {
                        // Each row gets its own BeginInit/EndInit pair. BeginEdit/EndEdit wraps
                        // the three cell assignments for that row.
                        gridGroupAdmin.BeginInit();

                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[i].BeginEdit();
                        // Every value goes through ToString, so a DBNull from the query becomes an
                        // empty string in the cell.
                        gridGroupAdmin.DataRows[i].Cells["User Name"].Value = dsObject.Tables[0].Rows[i]["UserName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["User Group Name"].Value = dsObject.Tables[0].Rows[i]["GroupName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["User Group Name Hidden"].Value = dsObject.Tables[0].Rows[i]["GroupName"].ToString();
                        gridGroupAdmin.DataRows[i].EndEdit();

                        gridGroupAdmin.EndInit();
                    }

                    // Focus moves to the last loaded row. Cells[1] is the second column by add
                    // order, User Group Name; with 4 rows this is DataRows[3].Cells[1].
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];

                    // EnterEdit is called only when the cell is not read-only.
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }

                    // The handlers are reattached only after every row is in, so rows and edits
                    // made from here on reach them again.
                    gridGroupAdmin.InitializingNewDataRow += new InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    dataRowTemplate1.CellValueChanged += new EventHandler(this.dataRowTemplate1_CellValueChanged);
                }

                // User-name choices are every stored user, once each, in both views. With no
                // users, the column becomes read-only instead.
                comboEditor2 = new ComboBoxEditor();
                // templateComboBox2 is created even when no users come back, so the DropDownSize
                // assignment near the end always has an object to set.
                templateComboBox2 = new WinComboBox();
                dsObject = objclsGroupAdminData.GetUserList();

                if (dsObject.Tables[0].Rows.Count > 0)
                {
                    // Add items to the ComboBox list
                    foreach(System.Data.DataRow dr in dsObject.Tables[0].Rows)
                    {
                        // The items keep the order the user list query returns them in.
                        templateComboBox2.Items.Add(dr["UserName"].ToString());
                    }

                    // Prevent the user from freely typing his own value in the ComboBox
                    templateComboBox2.AllowFreeText = false;

                    // Set the ComboBoxEditor also as the default CellEditorManager for this column
                    comboEditor2 = new ComboBoxEditor(templateComboBox2);
                    // Only User Name gets this editor. When there are no users, comboEditor2 keeps
                    // the empty editor created above and is not attached to any column.
                    cmbColumn1.CellEditorManager = comboEditor2;
                }
                else
                {
                    // With no users to choose from, User Name is made read-only and gets no list.
                    gridGroupAdmin.Columns["User Name"].ReadOnly = true;
                }

                // A second new clsGroupAdminData replaces the one used for the user lists before
                // the group query runs.
                objclsGroupAdminData = new clsGroupAdminData();

                dsObject = objclsGroupAdminData.GetUserGroupList();

                comboEditor = new ComboBoxEditor();
                templateComboBox = new WinComboBox();

                if (dsObject.Tables[0].Rows.Count > 0)
                {
                    // Add items to the ComboBox list
                    templateComboBox.Items.Add("None");
                    // "None" comes first, ahead of every stored group. It is offered only when at
                    // least one group exists; with zero groups the column is made read-only
                    // instead.
                    foreach (System.Data.DataRow dr in dsObject.Tables[0].Rows)
                    {
                        templateComboBox.Items.Add(dr["GroupName"].ToString());
                    }

                    // Prevent the user from freely typing his own value in the ComboBox
                    templateComboBox.AllowFreeText = false;

                    // Set the ComboBoxEditor also as the default CellEditorManager for this column
                    comboEditor = new ComboBoxEditor(templateComboBox);
                    cmbColumn2.CellEditorManager = comboEditor;
                }
                else
                {
                    gridGroupAdmin.Columns["User Group Name"].ReadOnly = true;
                }
                // Sizing runs after both editors are attached. gridGroupAdmin_Resize is called
                // directly with this method's own sender and e.
                GridSizeCall();
                gridGroupAdmin_Resize(sender, e);
                // The drop-down widths are read after sizing, so each list matches its column's
                // current width; Columns[0] and Columns[1] are User Name and User Group Name by
                // add order. The list height is fixed at 98.
                templateComboBox2.DropDownSize = new System.Drawing.Size(gridGroupAdmin.Columns[0].Width, 98);
                templateComboBox.DropDownSize = new System.Drawing.Size(gridGroupAdmin.Columns[1].Width, 98);

                Cursor.Current = Cursors.Default;
            }
            catch (Exception error)
            {
                // A failure stops the build where it was. The columns and rows added so far stay
                // in the grid, and only the exception message is shown.
                MessageBoxEx.Show(this, error.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }
        #endregion

        #region UserAndUserGroupList
        /// <summary>
        /// Shows the same membership pairs as UserAndGroupCommon, but with every column read-only,
        /// no combo editors and no save prompt. strCurrentItem comes from the selected ribbon tab's
        /// Name, not from a button.
        /// </summary>
        private void UserAndUserGroupList() 
        {
            try
            {
                Cursor.Current = Cursors.WaitCursor;
                strCurrentItem = ribbonControl1.SelectedRibbonTabItem.Name;

                GridVisible();
                Xceed.Grid.Column cmbColumn1 = new Xceed.Grid.Column("User Name", typeof(string));
                cmbColumn1.Width = 618;
                gridGroupAdmin.Columns.Add(cmbColumn1);

                Xceed.Grid.Column cmbColumn2 = new Xceed.Grid.Column("User Group Name", typeof(string));
                cmbColumn2.Width = 618;
                gridGroupAdmin.Columns.Add(cmbColumn2);

                Xceed.Grid.Column cmbColumn3 = new Xceed.Grid.Column("User Group Name Hidden", typeof(string));
                cmbColumn3.Width = 618;
                gridGroupAdmin.Columns.Add(cmbColumn3);


                gridGroupAdmin.Columns["User Name"].VisibleIndex = 0;
                gridGroupAdmin.Columns["User Group Name"].VisibleIndex = 1;
                gridGroupAdmin.Columns["User Group Name Hidden"].VisibleIndex = 2;

                // All three columns are read-only here. In UserAndGroupCommon, User Name and User
                // Group Name start out editable.
                gridGroupAdmin.Columns["User Name"].ReadOnly = true;
                gridGroupAdmin.Columns["User Group Name"].ReadOnly = true;
                gridGroupAdmin.Columns["User Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["User Group Name Hidden"].Visible = false;

                GroupAdminGridStyle();

                objclsGroupAdminData = new clsGroupAdminData();

                // This view always loads the unfiltered list.
                DataSet dsObject = objclsGroupAdminData.GetUserNameGroupList();

                if (dsObject.Tables[0].Rows.Count > 0)
                {
                    // Rows load exactly as in UserAndGroupCommon, with both handlers detached for
                    // the loop and reattached after it.
                    gridGroupAdmin.InitializingNewDataRow -= new InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    dataRowTemplate1.CellValueChanged -= new EventHandler(this.dataRowTemplate1_CellValueChanged);

                    for (int i = 0; i < dsObject.Tables[0].Rows.Count; i++)
                    {
                        gridGroupAdmin.BeginInit();

                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[i].BeginEdit();
                        gridGroupAdmin.DataRows[i].Cells["User Name"].Value = dsObject.Tables[0].Rows[i]["UserName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["User Group Name"].Value = dsObject.Tables[0].Rows[i]["GroupName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["User Group Name Hidden"].Value = dsObject.Tables[0].Rows[i]["GroupName"].ToString();
                        gridGroupAdmin.DataRows[i].EndEdit();

                        gridGroupAdmin.EndInit();
                    }

                    // The last row's second cell becomes current. EnterEdit still depends on the
                    // read-only check, and every column here was set read-only.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];

                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }

                    gridGroupAdmin.InitializingNewDataRow += new InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    dataRowTemplate1.CellValueChanged += new EventHandler(this.dataRowTemplate1_CellValueChanged);
                }

                GridSizeCall();
                // Resize is called with a null sender and null arguments. The footer rows are
                // cleared after sizing here, while the editable view clears them before adding
                // columns.
                gridGroupAdmin_Resize(null, null);
                gridGroupAdmin.FooterRows.Clear();

            }
            catch (Exception error)
            {
                MessageBoxEx.Show(this, error.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }
        #endregion


        #region HostAndHostGroupCommon

        /// <summary>
        /// Builds the editable host grid: five visible columns plus three hidden ones that keep the
        /// name and addresses as loaded. The save prompt, button marking and row loading follow the
        /// same steps as UserAndGroupCommon.
        /// </summary>
        private void btnHost_Click(object sender, EventArgs e)
        {
            try
            {
                if (e != null)
                {
                    //Do you want to save prompt is to catch users save of user group
                    if (sender.ToString() != "Read from Options File")
                    {
                        // Same sender test as in UserAndGroupCommon: a ButtonX labelled Delete and
                        // the options-file sender don't prompt.
                        if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && ((ButtonX)sender).Text != "Delete"))
                        {
                            DoYouWantToSave(sender, e);
                        }
                    }
                }

                try
                {
                    Cursor.Current = Cursors.WaitCursor;
                    ButtonItem btnItem = ((ButtonItem)sender);
                    // The host builders take the button's Text, not its Tag, as strCurrentItem.
                    strCurrentItem = btnItem.Text;
                    UncheckAllButtons();

                    //I turned it on
                    btnItem.Checked = true;
                }
                catch
                {
                }

                GridVisible();

                // The user view disables btnUserReadFromOptionFile, but the host views enable
                // reading from the options file.
                btnHostReadFromOptionFile.Enabled = true;

                Xceed.Grid.Column columnHostName = new Xceed.Grid.Column("Host Name", typeof(string));
                columnHostName.Width = 400;
                gridGroupAdmin.Columns.Add(columnHostName);

                Xceed.Grid.Column columnHostDescription1 = new Xceed.Grid.Column("Host Description1", typeof(string));
                columnHostDescription1.Width = 400;
                gridGroupAdmin.Columns.Add(columnHostDescription1);

                Xceed.Grid.Column columnHostDescription2 = new Xceed.Grid.Column("Host Description2", typeof(string));
                columnHostDescription2.Width = 400;
                gridGroupAdmin.Columns.Add(columnHostDescription2);

                Xceed.Grid.Column columnHostIPv4 = new Xceed.Grid.Column("Host IPv4", typeof(string));
                columnHostIPv4.Width = 400;
                gridGroupAdmin.Columns.Add(columnHostIPv4);

                Xceed.Grid.Column columnHostIPv6 = new Xceed.Grid.Column("Host IPv6", typeof(string));
                columnHostIPv6.Width = 400;
                gridGroupAdmin.Columns.Add(columnHostIPv6);

                // The hidden columns are 1 pixel wide as well as invisible and read-only. They
                // keep Host Name, IPv4 and IPv6 as loaded while the visible copies are edited.
                Xceed.Grid.Column columnHostNameHidden = new Xceed.Grid.Column("Host Name Hidden", typeof(string));
                columnHostNameHidden.Width = 1;
                gridGroupAdmin.Columns.Add(columnHostNameHidden);

                Xceed.Grid.Column columnHostIPv4Hidden = new Xceed.Grid.Column("Host IPv4 Hidden", typeof(string));
                columnHostIPv4Hidden.Width = 1;
                gridGroupAdmin.Columns.Add(columnHostIPv4Hidden);

                Xceed.Grid.Column columnHostIPv6Hidden = new Xceed.Grid.Column("Host IPv6 Hidden", typeof(string));
                columnHostIPv6Hidden.Width = 1;
                gridGroupAdmin.Columns.Add(columnHostIPv6Hidden);

                gridGroupAdmin.Columns["Host Name"].VisibleIndex = 0;
                gridGroupAdmin.Columns["Host Description1"].VisibleIndex = 1;
                gridGroupAdmin.Columns["Host Description2"].VisibleIndex = 2;
                gridGroupAdmin.Columns["Host IPv4"].VisibleIndex = 3;
                gridGroupAdmin.Columns["Host IPv6"].VisibleIndex = 4;
                // VisibleIndex places the hidden columns after the five visible ones, at positions
                // 5 to 7.
                gridGroupAdmin.Columns["Host Name Hidden"].VisibleIndex = 5;
                gridGroupAdmin.Columns["Host IPv4 Hidden"].VisibleIndex = 6;
                gridGroupAdmin.Columns["Host IPv6 Hidden"].VisibleIndex = 7;

                gridGroupAdmin.Columns["Host Name"].ReadOnly = false;
                gridGroupAdmin.Columns["Host Description1"].ReadOnly = false;
                gridGroupAdmin.Columns["Host Description2"].ReadOnly = false;
                gridGroupAdmin.Columns["Host IPv4"].ReadOnly = false;
                gridGroupAdmin.Columns["Host IPv6"].ReadOnly = false;
                gridGroupAdmin.Columns["Host Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Host Name Hidden"].Visible = false;
                gridGroupAdmin.Columns["Host IPv4 Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Host IPv4 Hidden"].Visible = false;
                gridGroupAdmin.Columns["Host IPv6 Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Host IPv6 Hidden"].Visible = false;

                objclsGroupAdminData = new clsGroupAdminData();

                DataSet dsObject = objclsGroupAdminData.GetHostList();

                if (dsObject.Tables[0].Rows.Count > 0)
                {
                    // As in the user views, the handlers are off while rows are filled and back on
                    // once the loop ends.
                    gridGroupAdmin.InitializingNewDataRow -= new InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    dataRowTemplate1.CellValueChanged -= new EventHandler(this.dataRowTemplate1_CellValueChanged);

                    for (int i = 0; i < dsObject.Tables[0].Rows.Count; i++)
                    {
                        gridGroupAdmin.BeginInit();

                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[i].BeginEdit();
                        // Each key value is written twice, once to the visible cell and once to
                        // its hidden copy. The two descriptions have no hidden copy.
                        gridGroupAdmin.DataRows[i].Cells["Host Name"].Value = dsObject.Tables[0].Rows[i]["HostName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host Name Hidden"].Value = dsObject.Tables[0].Rows[i]["HostName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host Description1"].Value = dsObject.Tables[0].Rows[i]["HostDescription1"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host Description2"].Value = dsObject.Tables[0].Rows[i]["HostDescription2"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host IPv4"].Value = dsObject.Tables[0].Rows[i]["HostIPv4"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host IPv4 Hidden"].Value = dsObject.Tables[0].Rows[i]["HostIPv4"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host IPv6"].Value = dsObject.Tables[0].Rows[i]["HostIPv6"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host IPv6 Hidden"].Value = dsObject.Tables[0].Rows[i]["HostIPv6"].ToString();
                        gridGroupAdmin.DataRows[i].EndEdit();

                        gridGroupAdmin.EndInit();
                    }

                    // Cells[0] is Host Name, so focus lands on the last host's name cell.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[0];

                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }

                    gridGroupAdmin.InitializingNewDataRow += new InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    dataRowTemplate1.CellValueChanged += new EventHandler(this.dataRowTemplate1_CellValueChanged);
                }

                GridSizeCall();
                // The host grid has no combo editors, so sizing is the last step before the cursor
                // is reset.
                gridGroupAdmin_Resize(sender, e);

                Cursor.Current = Cursors.Default;
            }
            catch (Exception error)
            {
                MessageBoxEx.Show(this, error.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }


        /// <summary>
        /// Builds the editable host group grid with name, description and an integer Override
        /// Available Licenses column, plus a hidden copy of the group name.
        /// </summary>
        private void btnHostGroup_Click(object sender, EventArgs e)
        {
            try
            {
                if (e != null)
                {
                    //Do you want to save prompt is to catch users save of user group
                    if (sender.ToString() != "Read from Options File")
                    {
                        if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && ((ButtonX)sender).Text != "Delete"))
                        {
                            DoYouWantToSave(sender, e);
                        }
                    }
                }


                try
                {
                    Cursor.Current = Cursors.WaitCursor;
                    ButtonItem btnItem = ((ButtonItem)sender);
                    strCurrentItem = btnItem.Text;
                    UncheckAllButtons();

                    //I turned it on
                    btnItem.Checked = true;
                }
                catch
                {
                }

                GridVisible();

                btnHostReadFromOptionFile.Enabled = true;

                Xceed.Grid.Column columnHostGroupName = new Xceed.Grid.Column("Host Group Name", typeof(string));
                columnHostGroupName.Width = 412;
                gridGroupAdmin.Columns.Add(columnHostGroupName);

                Xceed.Grid.Column columnHostGroupDescription = new Xceed.Grid.Column("Host Group Description", typeof(string));
                columnHostGroupDescription.Width = 412;
                gridGroupAdmin.Columns.Add(columnHostGroupDescription);

                // This column is typed int, so its cells hold numbers, not text.
                Xceed.Grid.Column columnMaxLicense = new Xceed.Grid.Column("Override Available Licenses", typeof(int));
                columnMaxLicense.Width = 412;
                gridGroupAdmin.Columns.Add(columnMaxLicense);

                Xceed.Grid.Column columnHostGroupNameHidden = new Xceed.Grid.Column("Host Group Name Hidden", typeof(string));
                columnHostGroupNameHidden.Width = 412;
                gridGroupAdmin.Columns.Add(columnHostGroupNameHidden);

                gridGroupAdmin.Columns["Host Group Name"].VisibleIndex = 0;
                gridGroupAdmin.Columns["Host Group Description"].VisibleIndex = 1;
                gridGroupAdmin.Columns["Override Available Licenses"].VisibleIndex = 2;
                gridGroupAdmin.Columns["Host Group Name Hidden"].VisibleIndex = 3;

                gridGroupAdmin.Columns["Host Group Name"].ReadOnly = false;
                gridGroupAdmin.Columns["Host Group Description"].ReadOnly = false;
                gridGroupAdmin.Columns["Override Available Licenses"].ReadOnly = false;
                gridGroupAdmin.Columns["Host Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Host Group Name Hidden"].Visible = false;

                // A new data object is created before the host group query, as in the other
                // builders.
                objclsGroupAdminData = new clsGroupAdminData();

                DataSet dsObject = objclsGroupAdminData.GetHostGroupList();

                if (dsObject.Tables[0].Rows.Count > 0)
                {
                    gridGroupAdmin.InitializingNewDataRow -= new InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    dataRowTemplate1.CellValueChanged -= new EventHandler(this.dataRowTemplate1_CellValueChanged);

                    for (int i = 0; i < dsObject.Tables[0].Rows.Count; i++)
                    {
                        gridGroupAdmin.BeginInit();

                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[i].BeginEdit();
                        gridGroupAdmin.DataRows[i].Cells["Host Group Name"].Value = dsObject.Tables[0].Rows[i]["HostGroupName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host Group Name Hidden"].Value = dsObject.Tables[0].Rows[i]["HostGroupName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host Group Description"].Value = dsObject.Tables[0].Rows[i]["HostGroupDescription"].ToString();

                        // A DBNull MaxLic is shown as 0, so a group with no stored value looks the
                        // same as one stored as 0. Other values go through Convert.ToInt32; a
                        // stored 25 shows as 25.
                        if (dsObject.Tables[0].Rows[i]["MaxLic"] != System.DBNull.Value)
                        {
                            gridGroupAdmin.DataRows[i].Cells["Override Available Licenses"].Value = Convert.ToInt32(dsObject.Tables[0].Rows[i]["MaxLic"]);
                        }
                        else
                        {
                            gridGroupAdmin.DataRows[i].Cells["Override Available Licenses"].Value = 0;
                        }

                        gridGroupAdmin.DataRows[i].EndEdit();

                        gridGroupAdmin.EndInit();
                    }

                    // Focus goes to the last group's name cell, Cells[0], and editing starts there
                    // if the cell is writable.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[0];

                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }

                    gridGroupAdmin.InitializingNewDataRow += new InitializingNewDataRowEventHandler(this.gridGroupAdmin_InitializingNewDataRow);
                    dataRowTemplate1.CellValueChanged += new EventHandler(this.dataRowTemplate1_CellValueChanged);
                }

                GridSizeCall();
                gridGroupAdmin_Resize(sender, e);

                Cursor.Current = Cursors.Default;
            }
            catch (Exception error)
            {
                MessageBoxEx.Show(this, error.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }


        /// <summary>
        /// Sets the shared bFilteredButton flag before handing off, so the flag matches the
        /// bFiltered argument passed to HostAndGroupCommon.
        /// </summary>
        private void btnHostAndGroup_Click(object sender, EventArgs e)
        {
            bFilteredButton = false;
            HostAndGroupCommon(sender, e, false);
        }

        /// <summary>
        /// Same as btnHostAndGroup_Click, except that the flag and the argument are both true.
        /// </summary>
        private void btnHostAndGroupFiltered_Click(object sender, EventArgs e)
        {
            bFilteredButton = true;
            HostAndGroupCommon(sender, e, true);
        }
        #endregion
    }
}
