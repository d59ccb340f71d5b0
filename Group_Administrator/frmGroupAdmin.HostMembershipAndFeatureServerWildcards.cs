/*
 * Builds the shared gridGroupAdmin grid for one of three admin views: host-to-host-group
 * membership (editable or read-only), feature wildcards, or server wildcards. The editable views
 * follow one path. They may prompt to save, mark the clicked ribbon button, and call GridVisible
 * before adding their columns. Rows are then loaded from a fresh clsGroupAdminData with the grid's
 * row handlers detached, and lookup lists become drop-down editors before the columns are sized.
 * Each visible editable value has a hidden, uneditable twin column that holds the value as loaded.
 * All methods share strCurrentItem, objclsGroupAdminData, the combo-box fields and the handler
 * subscriptions on gridGroupAdmin and dataRowTemplate1.
 */
using System;

namespace Group_Administrator
{
    public partial class frmGroupAdmin : DevComponents.DotNetBar.Office2007RibbonForm
    {
        /// <summary>
        /// Editable host membership view. bFiltered chooses between the filtered and the full
        /// host/host-group row list; everything else is the same for both.
        /// </summary>
        private void HostAndGroupCommon(object sender, EventArgs e, bool bFiltered)
        {
            try
            {
                // The save prompt is skipped when e is null, as when called from code rather than
                // an event, or when the sender's ToString is "Read from Options File".
                if ((e != null) && (sender.ToString() != "Read from Options File"))
                {
                    // The prompt runs for any sender except a ButtonX whose Text is "Delete". A
                    // sender whose ToString equals the ButtonX type name is treated as a ButtonX;
                    // the right side of the `|` casts only under that `&&` check, so the cast is
                    // not reached otherwise.
                    if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && (sender as DevComponents.DotNetBar.ButtonX).Text != "Delete"))
                    {
                        DoYouWantToSave(sender, e);
                    }
                }

                // Failures in this block are swallowed. If sender is not a ButtonItem, the cast
                // throws after the wait cursor is set, strCurrentItem keeps its previous value and
                // no button is re-checked, but building the grid still goes on.
                try
                {
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                    var myButton = (DevComponents.DotNetBar.ButtonItem)sender;
                    // This view keys strCurrentItem on the button's Tag, while the wildcard views
                    // use its Text. A null Tag throws here and is caught by the empty catch.
                    strCurrentItem = myButton.Tag.ToString();
                    UncheckAllButtons();
                    myButton.Checked = true;
                }
                catch
                {
                }

                GridVisible();
                // Delete is hidden and disabled in this view, and the Read from Options File
                // button is disabled.
                btnDelete.Enabled = false;
                btnDelete.Visible = false;
                btnHostReadFromOptionFile.Enabled = false;
                gridGroupAdmin.FooterRows.Clear();

                // Host Name
                var HostName = new Xceed.Grid.Column("Host Name", typeof(string));
                // 618 is only a starting width; GridSizeCall and the Resize handler run at the end
                // and the drop-down widths are taken after them.
                HostName.Width = 618;
                gridGroupAdmin.Columns.Add(HostName);

                // Host Group Name
                var HostGroupName = new Xceed.Grid.Column("Host Group Name", typeof(string));
                HostGroupName.Width = 618;
                gridGroupAdmin.Columns.Add(HostGroupName);

                // Host Group Name Hidden
                var HostGroupNameHidden = new Xceed.Grid.Column("Host Group Name Hidden", typeof(string));
                HostGroupNameHidden.Width = 618;
                gridGroupAdmin.Columns.Add(HostGroupNameHidden);

                // Host Name
                gridGroupAdmin.Columns["Host Name"].VisibleIndex = 0;

                // Host Group Name
                gridGroupAdmin.Columns["Host Group Name"].VisibleIndex = 1;

                // Host Group Name Hidden
                gridGroupAdmin.Columns["Host Group Name Hidden"].VisibleIndex = 2;

                // Columns Visibility and Editing
                gridGroupAdmin.Columns["Host Name"].ReadOnly = false;
                gridGroupAdmin.Columns["Host Group Name"].ReadOnly = false;
                // The hidden twin is read-only and invisible, so it keeps the group name exactly
                // as loaded even after the visible Host Group Name cell is edited.
                gridGroupAdmin.Columns["Host Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Host Group Name Hidden"].Visible = false;

                // Get Rows From Database
                objclsGroupAdminData = new clsGroupAdminData();
                // ds is declared here and later reused for the host list and then the host group
                // list, so each lookup overwrites the row data once the rows are copied in.
                System.Data.DataSet ds;
                // true reads GetUserNameHostGroupListFiltered, false reads
                // GetUserNameHostGroupList; both must return a first table with HostName and
                // HostGroupName columns.
                if (bFiltered)
                {
                    ds = objclsGroupAdminData.GetUserNameHostGroupListFiltered();
                }
                else
                {
                    ds = objclsGroupAdminData.GetUserNameHostGroupList();
                }

                // Show Rows From Database onto the grid
                if (ds.Tables[0].Rows.Count > 0)
                {
                    // The new-row and cell-changed handlers are detached so that loading stored
                    // rows does not run their logic as if a user had typed the values. They are
                    // re-attached at the end of this block. If anything throws in between, the
                    // catch does not re-attach them.
                    gridGroupAdmin.InitializingNewDataRow -= gridGroupAdmin_InitializingNewDataRow;
                    dataRowTemplate1.CellValueChanged -= dataRowTemplate1_CellValueChanged;
                    // DataRows[i] is taken to be the row just added by AddNew, so the loop assumes
                    // the grid holds no data rows when it starts.
                    for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
                    {
                        // Each row is added inside its own BeginInit/EndInit pair, and the value
                        // writes sit inside BeginEdit/EndEdit on that row.
                        gridGroupAdmin.BeginInit();
                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[i].BeginEdit();
                        // ToString on a database null yields an empty string, so missing names
                        // show as blank cells rather than failing.
                        gridGroupAdmin.DataRows[i].Cells["Host Name"].Value = ds.Tables[0].Rows[i]["HostName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host Group Name"].Value = ds.Tables[0].Rows[i]["HostGroupName"].ToString();
                        // The hidden twin gets the same HostGroupName value as the visible column
                        // at load time.
                        gridGroupAdmin.DataRows[i].Cells["Host Group Name Hidden"].Value = ds.Tables[0].Rows[i]["HostGroupName"].ToString();
                        gridGroupAdmin.DataRows[i].EndEdit();
                        gridGroupAdmin.EndInit();
                    }

                    // Focuses cell 1, the Host Group Name cell, of the last loaded row. With 5
                    // rows this is DataRows[4]. Editing is entered only if that cell is not
                    // read-only.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];
                    if (gridGroupAdmin.CurrentCell.IsReadOnlyAmbient == false)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }
                    gridGroupAdmin.InitializingNewDataRow += gridGroupAdmin_InitializingNewDataRow;
                    dataRowTemplate1.CellValueChanged += dataRowTemplate1_CellValueChanged;
                }

                // Host name combo box: every stored host, once each, in both views
                comboEditor2 = new Xceed.Grid.Editors.ComboBoxEditor();
                // Both editor fields are replaced each time this view is built; comboEditor2 is
                // set to a bare editor first and only gets the host list if one exists.
                templateComboBox2 = new Xceed.Editors.WinComboBox();
                ds = objclsGroupAdminData.GetHostList();
                // With no stored hosts, Host Name gets no drop-down and is made read-only, so no
                // host can be chosen.
                if (ds.Tables[0].Rows.Count > 0)
                {
                    foreach (System.Data.DataRow Dr in ds.Tables[0].Rows)
                    {
                        templateComboBox2.Items.Add(Dr["HostName"].ToString());
                    }

                    // AllowFreeText false limits the cell to the listed host names.
                    templateComboBox2.AllowFreeText = false;
                    comboEditor2 = new Xceed.Grid.Editors.ComboBoxEditor(templateComboBox2);
                    // HostName is the same column object added to the grid above, so the editor
                    // applies to the grid's Host Name column.
                    HostName.CellEditorManager = comboEditor2;
                }
                else
                {
                    gridGroupAdmin.Columns["Host Name"].ReadOnly = true;
                }

                // Host Group Name combo box
                objclsGroupAdminData = new clsGroupAdminData();
                // ds is reused here. From this point it holds host groups, not host
                // rows.
                ds = objclsGroupAdminData.GetHostGroupList();
                // comboEditor and templateComboBox are shared fields; the wildcard views replace
                // them too, so they hold whichever view was built last.
                comboEditor = new Xceed.Grid.Editors.ComboBoxEditor();
                templateComboBox = new Xceed.Editors.WinComboBox();
                if (ds.Tables[0].Rows.Count > 0)
                {
                    // "None" is put first in the list, and only when at least one host group
                    // exists; with no groups the column is read-only instead.
                    templateComboBox.Items.Add("None");
                    foreach (System.Data.DataRow Dr in ds.Tables[0].Rows)
                    {
                        // Host groups follow "None" in the order the data set returns them.
                        templateComboBox.Items.Add(Dr["HostGroupName"].ToString());
                    }

                    templateComboBox.AllowFreeText = false;
                    comboEditor = new Xceed.Grid.Editors.ComboBoxEditor(templateComboBox);
                    HostGroupName.CellEditorManager = comboEditor;
                }
                else
                {
                    // With no host groups the Host Group Name column cannot be edited, even for
                    // rows already loaded.
                    gridGroupAdmin.Columns["Host Group Name"].ReadOnly = true;
                }

                // Sizing runs before the drop-down widths are set, so the lists match the columns'
                // final widths and not the 618 start width.
                GridSizeCall();
                gridGroupAdmin_Resize(sender, e);
                // Each drop-down is as wide as its column and 98 pixels tall.
                templateComboBox2.DropDownSize = new System.Drawing.Size(gridGroupAdmin.Columns[0].Width, 98);
                templateComboBox.DropDownSize = new System.Drawing.Size(gridGroupAdmin.Columns[1].Width, 98);
                // The cursor is reset only on this path; if an exception reaches the catch, no
                // reset happens here.
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            }
            catch (Exception ex)
            {
                // Any failure while building the view, including database errors, is shown as an
                // information message box and the grid is left as far as it got.
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
            }
        }

        // Host window
        private void HostAndHostGroupList()
        {
            // Read-only host membership view: no save prompt, no button handling, every column
            // read-only and no drop-down editors, always using the unfiltered list.
            try
            {
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                // Here strCurrentItem comes from the selected ribbon tab's Name rather than from a
                // clicked button.
                strCurrentItem = ribbonControl1.SelectedRibbonTabItem.Name;
                GridVisible();

                // Host Name
                var HostName = new Xceed.Grid.Column("Host Name", typeof(string));
                HostName.Width = 618;
                gridGroupAdmin.Columns.Add(HostName);

                // Host Group Name
                var HostGroupName = new Xceed.Grid.Column("Host Group Name", typeof(string));
                HostGroupName.Width = 618;
                gridGroupAdmin.Columns.Add(HostGroupName);

                // Host Group Name Hidden
                var HostGroupNameHidden = new Xceed.Grid.Column("Host Group Name Hidden", typeof(string));
                HostGroupNameHidden.Width = 618;
                gridGroupAdmin.Columns.Add(HostGroupNameHidden);

                // Host Name
                gridGroupAdmin.Columns["Host Name"].VisibleIndex = 0;

                // Host Group Name
                gridGroupAdmin.Columns["Host Group Name"].VisibleIndex = 1;

                // Host Group Name Hidden
                gridGroupAdmin.Columns["Host Group Name Hidden"].VisibleIndex = 2;

                // Columns Visibility and Editing
                gridGroupAdmin.Columns["Host Name"].ReadOnly = true;
                // All three columns are read-only, so nothing loaded here can be changed in the
                // grid.
                gridGroupAdmin.Columns["Host Group Name"].ReadOnly = true;
                gridGroupAdmin.Columns["Host Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Host Group Name Hidden"].Visible = false;

                // Get Rows From Database
                objclsGroupAdminData = new clsGroupAdminData();
                // Unlike HostAndGroupCommon, this view has no filtered option and reads
                // GetUserNameHostGroupList.
                System.Data.DataSet ds = objclsGroupAdminData.GetUserNameHostGroupList();

                // Show Rows From Database onto the grid
                if (ds.Tables[0].Rows.Count > 0)
                {
                    // The handlers are detached and re-attached in the same way as in the editable
                    // view, so a throw during loading leaves them detached.
                    gridGroupAdmin.InitializingNewDataRow -= gridGroupAdmin_InitializingNewDataRow;
                    dataRowTemplate1.CellValueChanged -= dataRowTemplate1_CellValueChanged;
                    for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
                    {
                        gridGroupAdmin.BeginInit();
                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[i].BeginEdit();
                        gridGroupAdmin.DataRows[i].Cells["Host Name"].Value = ds.Tables[0].Rows[i]["HostName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host Group Name"].Value = ds.Tables[0].Rows[i]["HostGroupName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Host Group Name Hidden"].Value = ds.Tables[0].Rows[i]["HostGroupName"].ToString();
                        gridGroupAdmin.DataRows[i].EndEdit();
                        gridGroupAdmin.EndInit();
                    }

                    // The same focus step as the editable view; EnterEdit runs only if the cell is
                    // not read-only.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];
                    if (gridGroupAdmin.CurrentCell.IsReadOnlyAmbient == false)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }
                    gridGroupAdmin.InitializingNewDataRow += gridGroupAdmin_InitializingNewDataRow;
                    dataRowTemplate1.CellValueChanged += dataRowTemplate1_CellValueChanged;
                }

                GridSizeCall();
                // The Resize handler is called with null sender and args, so it must not depend on
                // either.
                gridGroupAdmin_Resize(null, null);
                // Footer rows are cleared after sizing here, whereas HostAndGroupCommon clears
                // them before adding columns.
                gridGroupAdmin.FooterRows.Clear();
            }
            catch (Exception ex)
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Feature wildcard view: lists the stored wildcards of type "Feature" with their item
        /// group, and offers the app group names as the group drop-down.
        /// </summary>
        private void btnWildCardFeature_Click(object sender, EventArgs e)
        {
            try
            {
                // Same save-prompt rule as the host view: skipped for a null e or a "Read from
                // Options File" sender, and for a ButtonX labelled "Delete".
                if ((e != null) && (sender.ToString() != "Read from Options File"))
                {
                    if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && (sender as DevComponents.DotNetBar.ButtonX).Text != "Delete"))
                    {
                        DoYouWantToSave(sender, e);
                    }
                }

                try
                {
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                    var myButton = (DevComponents.DotNetBar.ButtonItem)sender;
                    // The wildcard views key strCurrentItem on the button's Text, not its Tag.
                    strCurrentItem = myButton.Text;
                    UncheckAllButtons();
                    myButton.Checked = true;
                }
                catch
                {
                }

                GridVisible();

                // Item type
                var ItemType = new Xceed.Grid.Column("Item Type", typeof(string));
                ItemType.Width = 412;
                // Item Type is never given a value when rows are loaded, so every row shows
                // "Feature" through NullText.
                ItemType.NullText = "Feature";
                gridGroupAdmin.Columns.Add(ItemType);

                // Wild Card
                var WildCard = new Xceed.Grid.Column("Wildcard", typeof(string));
                WildCard.Width = 412;
                gridGroupAdmin.Columns.Add(WildCard);

                // Wild Card Hidden
                var WildCardHidden = new Xceed.Grid.Column("Wildcard Hidden", typeof(string));
                // Both hidden twins are 1 pixel wide and also made invisible below; they keep the
                // wildcard and the group as loaded.
                WildCardHidden.Width = 1;
                gridGroupAdmin.Columns.Add(WildCardHidden);

                // Wild Card Group Name
                var WildCardGroup = new Xceed.Grid.Column("Item Group", typeof(string));
                WildCardGroup.Width = 412;
                gridGroupAdmin.Columns.Add(WildCardGroup);

                // Wild Card Group Name Hidden
                var WildCardGroupHidden = new Xceed.Grid.Column("Item Group Hidden", typeof(string));
                WildCardGroupHidden.Width = 1;
                gridGroupAdmin.Columns.Add(WildCardGroupHidden);

                // Item type
                gridGroupAdmin.Columns["Item Type"].VisibleIndex = 0;

                // Wild Card
                gridGroupAdmin.Columns["Wildcard"].VisibleIndex = 1;

                // Wild Card Group Name
                gridGroupAdmin.Columns["Item Group"].VisibleIndex = 2;

                // Wild Card Group Name Hidden
                gridGroupAdmin.Columns["Item Group Hidden"].VisibleIndex = 3;

                // Wild Card Hidden
                gridGroupAdmin.Columns["Wildcard Hidden"].VisibleIndex = 4;

                // Columns Visibility and Editing
                gridGroupAdmin.Columns["Item Type"].ReadOnly = true;
                // Only the wildcard text and the item group can be edited; the type and both twins
                // cannot.
                gridGroupAdmin.Columns["Wildcard"].ReadOnly = false;
                gridGroupAdmin.Columns["Item Group"].ReadOnly = false;
                gridGroupAdmin.Columns["Item Group Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Item Group Hidden"].Visible = false;
                gridGroupAdmin.Columns["Wildcard Hidden"].Visible = false;

                // Get Rows From Database
                objclsGroupAdminData = new clsGroupAdminData();
                // The type string passed here picks which wildcards come back; the first table
                // must have Wildcard and ItemGroup columns.
                System.Data.DataSet ds = objclsGroupAdminData.GetWildcardList("Feature");

                // Show Rows From Database onto the grid
                if (ds.Tables[0].Rows.Count > 0)
                {
                    // Handlers are detached during loading as in the host views and re-attached
                    // after the loop.
                    gridGroupAdmin.InitializingNewDataRow -= gridGroupAdmin_InitializingNewDataRow;
                    dataRowTemplate1.CellValueChanged -= dataRowTemplate1_CellValueChanged;
                    for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
                    {
                        gridGroupAdmin.BeginInit();
                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[i].BeginEdit();
                        gridGroupAdmin.DataRows[i].Cells["Wildcard"].Value = ds.Tables[0].Rows[i]["Wildcard"].ToString();
                        // The twin gets the same value as the visible Wildcard cell.
                        gridGroupAdmin.DataRows[i].Cells["Wildcard Hidden"].Value = ds.Tables[0].Rows[i]["Wildcard"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Item Group"].Value = ds.Tables[0].Rows[i]["ItemGroup"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Item Group Hidden"].Value = ds.Tables[0].Rows[i]["ItemGroup"].ToString();
                        gridGroupAdmin.DataRows[i].EndEdit();
                        gridGroupAdmin.EndInit();
                    }

                    // Focuses cell 1 of the last loaded row and enters editing if that cell can be
                    // edited.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];
                    if (gridGroupAdmin.CurrentCell.IsReadOnlyAmbient == false)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }
                    gridGroupAdmin.InitializingNewDataRow += gridGroupAdmin_InitializingNewDataRow;
                    dataRowTemplate1.CellValueChanged += dataRowTemplate1_CellValueChanged;
                }

                // Feature Name combo box
                objclsGroupAdminData = new clsGroupAdminData();
                // App group names fill the Item Group drop-down; unlike host groups, no "None"
                // entry is added.
                ds = objclsGroupAdminData.GetAppGroupList();
                comboEditor = new Xceed.Grid.Editors.ComboBoxEditor();
                templateComboBox = new Xceed.Editors.WinComboBox();
                if (ds.Tables[0].Rows.Count > 0)
                {
                    foreach (System.Data.DataRow Dr in ds.Tables[0].Rows)
                    {
                        templateComboBox.Items.Add(Dr["AppGroupName"].ToString());
                    }

                    templateComboBox.AllowFreeText = false;
                    comboEditor = new Xceed.Grid.Editors.ComboBoxEditor(templateComboBox);
                    // The editor is set on WildCardGroup, the Item Group column, so only listed
                    // app groups can be picked there.
                    WildCardGroup.CellEditorManager = comboEditor;
                }
                else
                {
                    // With no app groups, Item Group becomes read-only and stored groups cannot be
                    // changed.
                    gridGroupAdmin.Columns["Item Group"].ReadOnly = true;
                }

                GridSizeCall();
                gridGroupAdmin_Resize(sender, e);
                // The drop-down size is set after sizing so it follows the final width of grid
                // column 1.
                templateComboBox.DropDownSize = new System.Drawing.Size(gridGroupAdmin.Columns[1].Width, 98);
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            }
            catch (Exception ex)
            {
                // A missing tblWildcard table produces that exact message, which is swapped for a
                // plainer one; other errors are shown unchanged.
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message == "Invalid object name 'tblWildcard'." ? "'tblWildcard'- Table not found in Data base." : ex.Message, "FENROTOR Group Admin", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Server wildcard view: the same layout and flow as the feature view, but it reads
        /// wildcards of type "Server" and offers server group names.
        /// </summary>
        private void btnWildCardServer_Click(object sender, EventArgs e)
        {
            try
            {
                if ((e != null) && (sender.ToString() != "Read from Options File"))
                {
                    // Same rule as the other views: the save prompt is skipped for a null e, a
                    // "Read from Options File" sender or a ButtonX labelled "Delete".
                    if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && (sender as DevComponents.DotNetBar.ButtonX).Text != "Delete"))
                    {
                        DoYouWantToSave(sender, e);
                    }
                }

                try
                {
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                    var myButton = (DevComponents.DotNetBar.ButtonItem)sender;
                    // As in the feature view, strCurrentItem is the button's Text; a
                    // non-ButtonItem sender leaves it unchanged.
                    strCurrentItem = myButton.Text;
                    UncheckAllButtons();
                    myButton.Checked = true;
                }
                catch
                {
                }

                GridVisible();

                // Item type
                var ItemType = new Xceed.Grid.Column("Item Type", typeof(string));
                ItemType.Width = 412;
                // Rows never set Item Type, so every row displays "Server" through NullText.
                ItemType.NullText = "Server";
                gridGroupAdmin.Columns.Add(ItemType);

                // Wild Card
                var WildCard = new Xceed.Grid.Column("Wildcard", typeof(string));
                WildCard.Width = 412;
                gridGroupAdmin.Columns.Add(WildCard);

                // Wild Card Hidden
                var WildCardHidden = new Xceed.Grid.Column("Wildcard Hidden", typeof(string));
                // A 1-pixel, invisible twin column holding the wildcard as loaded.
                WildCardHidden.Width = 1;
                gridGroupAdmin.Columns.Add(WildCardHidden);

                // Wild Card Group Name
                var WildCardGroup = new Xceed.Grid.Column("Item Group", typeof(string));
                WildCardGroup.Width = 412;
                gridGroupAdmin.Columns.Add(WildCardGroup);

                // Wild Card Group Name Hidden
                var WildCardGroupHidden = new Xceed.Grid.Column("Item Group Hidden", typeof(string));
                WildCardGroupHidden.Width = 1;
                gridGroupAdmin.Columns.Add(WildCardGroupHidden);

                // Item type
                gridGroupAdmin.Columns["Item Type"].VisibleIndex = 0;

                // Wild Card
                gridGroupAdmin.Columns["Wildcard"].VisibleIndex = 1;

                // Wild Card Group Name
                gridGroupAdmin.Columns["Item Group"].VisibleIndex = 2;

                // Wild Card Group Name Hidden
                gridGroupAdmin.Columns["Item Group Hidden"].VisibleIndex = 3;

                // Wild Card Hidden
                gridGroupAdmin.Columns["Wildcard Hidden"].VisibleIndex = 4;

                // Columns Visibility and Editing
                gridGroupAdmin.Columns["Item Type"].ReadOnly = true;
                // The editable columns are the same as in the feature view: Wildcard and Item
                // Group.
                gridGroupAdmin.Columns["Wildcard"].ReadOnly = false;
                gridGroupAdmin.Columns["Item Group"].ReadOnly = false;
                gridGroupAdmin.Columns["Item Group Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Item Group Hidden"].Visible = false;
                gridGroupAdmin.Columns["Wildcard Hidden"].Visible = false;

                // Get Rows From Database
                objclsGroupAdminData = new clsGroupAdminData();
                // "Server" selects the server wildcards from the same source used by the feature
                // view.
                System.Data.DataSet ds = objclsGroupAdminData.GetWildcardList("Server");

                // Show Rows From Database onto the grid
                if (ds.Tables[0].Rows.Count > 0)
                {
                    // The handlers are detached while stored rows are copied in and re-attached
                    // after the loop.
                    gridGroupAdmin.InitializingNewDataRow -= gridGroupAdmin_InitializingNewDataRow;
                    dataRowTemplate1.CellValueChanged -= dataRowTemplate1_CellValueChanged;
                    for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
                    {
                        gridGroupAdmin.BeginInit();
                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[i].BeginEdit();
                        gridGroupAdmin.DataRows[i].Cells["Wildcard"].Value = ds.Tables[0].Rows[i]["Wildcard"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Wildcard Hidden"].Value = ds.Tables[0].Rows[i]["Wildcard"].ToString();
                        // Item Group and its twin both get ItemGroup at load time; later edits
                        // change only the visible one.
                        gridGroupAdmin.DataRows[i].Cells["Item Group"].Value = ds.Tables[0].Rows[i]["ItemGroup"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Item Group Hidden"].Value = ds.Tables[0].Rows[i]["ItemGroup"].ToString();
                        gridGroupAdmin.DataRows[i].EndEdit();
                        gridGroupAdmin.EndInit();
                    }

                    // Focuses the last row's cell 1 and enters editing if that cell is editable.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];
                    if (gridGroupAdmin.CurrentCell.IsReadOnlyAmbient == false)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }
                    gridGroupAdmin.InitializingNewDataRow += gridGroupAdmin_InitializingNewDataRow;
                    dataRowTemplate1.CellValueChanged += dataRowTemplate1_CellValueChanged;
                }

                // Server Group Name combo box
                objclsGroupAdminData = new clsGroupAdminData();
                // Server group names fill the Item Group drop-down, replacing the shared combo
                // fields set by any earlier view.
                ds = objclsGroupAdminData.GetServerGroupList();
                comboEditor = new Xceed.Grid.Editors.ComboBoxEditor();
                templateComboBox = new Xceed.Editors.WinComboBox();
                if (ds.Tables[0].Rows.Count > 0)
                {
                    foreach (System.Data.DataRow Dr in ds.Tables[0].Rows)
                    {
                        // Items follow the order the data set returns, with no "None" entry added.
                        templateComboBox.Items.Add(Dr["ServerGroupName"].ToString());
                    }

                    templateComboBox.AllowFreeText = false;
                    comboEditor = new Xceed.Grid.Editors.ComboBoxEditor(templateComboBox);
                    WildCardGroup.CellEditorManager = comboEditor;
                }
                else
                {
                    // With no server groups, Item Group is read-only and no editor is attached.
                    gridGroupAdmin.Columns["Item Group"].ReadOnly = true;
                }

                GridSizeCall();
                // The current sender and e are passed on to the Resize handler, as in the other
                // editable views.
                gridGroupAdmin_Resize(sender, e);
                templateComboBox.DropDownSize = new System.Drawing.Size(gridGroupAdmin.Columns[1].Width, 98);
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            }
            catch (Exception ex)
            {
                // Same error handling as the feature view: the missing-tblWildcard message is
                // reworded and anything else is shown as is.
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message == "Invalid object name 'tblWildcard'." ? "'tblWildcard'- Table not found in Data base." : ex.Message, "FENROTOR Group Admin", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
            }
        }
    }
}
