/*
 * Deletes the selected rows of whichever list the grid is showing, and builds the Feature and
 * Feature Group lists in the shared grid. It also keeps one ribbon list button checked and sends
 * the feature-and-group association views to a common loader with a filtered or unfiltered flag.
 * The field strCurrentItem ties the two halves together: a list button's click copies its text
 * into it, and the delete handler later switches on that value to pick the columns and data method
 * to use. Each list loader follows the same order: prompt to save, record the choice, prepare the
 * grid, add and configure columns, style it, read a DataSet through a new clsGroupAdminData, fill
 * rows with the row handlers detached, reattach them, then size the grid. Deletion wraps every
 * selected row of one list in a single transaction and only removes grid rows after the commit
 * succeeds.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.IO;
using DevComponents.DotNetBar;
using GroupAdminWildCard_DLL;
using Xceed.Grid;

namespace Group_Administrator
{
    public partial class frmGroupAdmin : DevComponents.DotNetBar.Office2007RibbonForm
    {
		/// <summary>
		/// Handles the Delete button for every list. The value of strCurrentItem picks which grid
		/// cells are read and which clsGroupAdminData delete method is called. Each selected row
		/// becomes one call, and all the calls share the transaction begun for that list.
		/// </summary>
		private void btnDelete_Click(object sender, EventArgs e)
		{
            // added 12/11/09 to ask for Save as user could be deleted from system file and periodic tasks (or other changes made) then accidently delete deleted row later
            DoYouWantToSave(sender, e);
            try
            {
                // With no rows selected the handler does nothing more: it shows no confirmation
                // and no message.
                if (gridGroupAdmin.SelectedRows.Count > 0)
                {
                    // The four association views get the word "association(s)" and every other
                    // list gets "record(s)". The same four tab names reappear as cases in the
                    // switch below.
                    DialogResult result;
                    // added 12/11/09 to support message box change for selecting groups across platforms since I removed the button on group list tab
                    if (strCurrentItem == "tabFeatureAndGroup" || strCurrentItem == "tabServerAndGroupList" || strCurrentItem == "tabUserAndGroupList"
                        || strCurrentItem == "tabHostAndGroupList")
						result = DevComponents.DotNetBar.MessageBoxEx.Show(this, "Do you want to delete selected association(s)?", "FENROTOR Group Admin",
							MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
					else
						result = DevComponents.DotNetBar.MessageBoxEx.Show(this, "Do you want to delete selected record(s)?", "FENROTOR Group Admin",
							MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);
                    // Only Yes continues. Button2 (No) is the default, so pressing Enter at the
                    // prompt cancels the delete.
                    if (result == DialogResult.Yes)
							{
                        // The wait cursor is put back to the default after the switch, once the
                        // using block has closed the connection.
                        Cursor.Current = Cursors.WaitCursor;
                        // CreateDatabase with no name returns the default database that the
                        // application's Enterprise Library data configuration names.
                        Microsoft.Practices.EnterpriseLibrary.Data.Database db = Microsoft.Practices.EnterpriseLibrary.Data.DatabaseFactory.CreateDatabase();
                        DbConnection conn = db.CreateConnection();
                        // The using block disposes the connection when the switch ends normally
                        // and also when a case rethrows, so the connection is closed before the
                        // outer catch shows the error.
                        using (conn)
                        {
                            conn.Open();
                            
                            // required to use: System.Data.Common
                            DbTransaction tran;
                            // The cases match the text of the list buttons ("Feature", "Server
                            // Group", ...) and the association tab names. A value that matches no
                            // case deletes nothing, although the connection is still opened and
                            // closed.
                            switch (strCurrentItem)
                            {
                                // Feature list: each row is identified by its trimmed "Feature
                                // Name" cell. A null cell value makes ToString throw, which rolls
                                // back the rows already processed.
                                case "Feature":
                                    // A new transaction is begun per click. Every DeleteAppName
                                    // call in the loop is handed the same tran, and the commit
                                    // happens only after the loop completes.
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteAppName(db, tran, dataRow.Cells["Feature Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        // Grid rows are removed only after Commit returns. If the
                                        // commit or any delete throws, the grid still shows the
                                        // rows.
                                        DeleteGridRows();
                                        // A break inside try leaves the switch. Every catch ends
                                        // in throw, so no case can fall through into the next one.
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        // On any failure the batch is rolled back, the grid
                                        // rows are kept, and the outer catch reports the error,
                                        // or Rollback's own if Rollback itself throws.
                                        tran.Rollback();
                                        // A bare throw keeps the original stack trace and sends
                                        // the exception on to the outer catch at the end of the
                                        // method.
                                        throw;
                                    }
                                // Feature Group list: each row is identified by its trimmed
                                // "Feature Group Name" cell. It follows the same begin, loop,
                                // commit and remove-rows order as the Feature case.
                                case "Feature Group":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            // The batch is committed only if every group delete in
                                            // the loop returns without throwing.
                                            objclsGroupAdminData.DeleteAppGroup(db, tran, dataRow.Cells["Feature Group Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // Wildcard Feature list: the item type argument is read from the
                                // cell's NullText. The wildcard and item group arguments are read
                                // from the cells' Value.
                                case "Wildcard Feature":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            // DeleteWildcardFeatureList serves all four wildcard
                                            // lists. The three arguments come from the row's "Item
                                            // Type", "Wildcard" and "Item Group" cells.
                                            objclsGroupAdminData.DeleteWildcardFeatureList(db, tran, dataRow.Cells["Item Type"].NullText.Trim(),
                                                dataRow.Cells["Wildcard"].Value.ToString().Trim(), dataRow.Cells["Item Group"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // Feature-and-group association view: each call gets the pair of
                                // trimmed feature and feature group names from the same row,
                                // through DeleteAppGroupsJunction.
                                case "tabFeatureAndGroup":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteAppGroupsJunction(db, tran, dataRow.Cells["Feature Name"].Value.ToString().Trim(),
                                                dataRow.Cells["Feature Group Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // Server list: each row is identified by its trimmed "Server Name"
                                // cell and passed to DeleteServerName.
                                case "Server":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteServerName(db, tran, dataRow.Cells["Server Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // Server Group list: each row is identified by its trimmed "Server
                                // Group Name" cell.
                                case "Server Group":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteServerGroup(db, tran, dataRow.Cells["Server Group Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // Wildcard Server list: this uses the same wildcard delete method
                                // and the same cell sources as the Wildcard Feature case, with the
                                // item type read from NullText.
                                case "Wildcard Server":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteWildcardFeatureList(db, tran, dataRow.Cells["Item Type"].NullText.Trim(),
                                                dataRow.Cells["Wildcard"].Value.ToString().Trim(), dataRow.Cells["Item Group"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // Server-and-group association view: each call gets the pair of
                                // server and server group names from one row, through
                                // DeleteServerGroupsJunction.
                                case "tabServerAndGroupList":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteServerGroupsJunction(db, tran, dataRow.Cells["Server Name"].Value.ToString().Trim(),
                                                dataRow.Cells["Server Group Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // User list: each row is identified by its trimmed "User Name"
                                // cell.
                                case "User":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteUserName(db, tran, dataRow.Cells["User Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // User Group list: each row is identified by its trimmed "User
                                // Group Name" cell and passed to DeleteUserGroupName.
                                case "User Group":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteUserGroupName(db, tran, dataRow.Cells["User Group Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // Wildcard User list: this uses the same wildcard delete method as
                                // the other wildcard cases, with the item type read from NullText.
                                case "Wildcard User":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteWildcardFeatureList(db, tran, dataRow.Cells["Item Type"].NullText.Trim(),
                                                dataRow.Cells["Wildcard"].Value.ToString().Trim(), dataRow.Cells["Item Group"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // User-and-group association view: each call gets the user name
                                // and user group name pair, through DeleteUserNameGroupList.
                                case "tabUserAndGroupList":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteUserNameGroupList(db, tran, dataRow.Cells["User Name"].Value.ToString().Trim(),
                                                dataRow.Cells["User Group Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // Host list: each row is identified by its trimmed "Host Name"
                                // cell.
                                case "Host":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteHostName(db, tran, dataRow.Cells["Host Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // Host Group list: each row is identified by its trimmed "Host
                                // Group Name" cell.
                                case "Host Group":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteHostGroupName(db, tran, dataRow.Cells["Host Group Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // Wildcard Host list: unlike the other three wildcard cases, here
                                // the item type argument is read from the cell's Value.
                                case "Wildcard Host":
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteWildcardFeatureList(db, tran, dataRow.Cells["Item Type"].Value.ToString().Trim(),
                                                dataRow.Cells["Wildcard"].Value.ToString().Trim(), dataRow.Cells["Item Group"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                                // Host-and-group association view: each call gets the host name
                                // and host group name pair, through DeleteHostNameGroupList.
                                case "tabHostAndGroupList":        
                                    tran = conn.BeginTransaction();
                                    try
                                    {
                                        foreach (Xceed.Grid.DataRow dataRow in gridGroupAdmin.SelectedRows)
                                        {
                                            objclsGroupAdminData.DeleteHostNameGroupList(db, tran, dataRow.Cells["Host Name"].Value.ToString().Trim(),
                                                dataRow.Cells["Host Group Name"].Value.ToString().Trim());
                                        }
                                        tran.Commit();
                                        DeleteGridRows();
                                        break;
                                    }
                                    catch (Exception ex)
                                    {
                                        tran.Rollback();
                                        throw;
                                    }
                            }
                        }
                        // This is reached only when the switch completes without an exception.
                        Cursor.Current = Cursors.Default;
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors from the per-list try blocks, after their rollback, end up here, as do
                // creating the database, opening the connection and beginning the transaction.
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK,
                    MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Builds the Feature list in the shared grid. It is called by the ribbon button, and the
        /// checks below also allow for a null e, a ButtonX sender, and a sender whose text is "Read
        /// from Options File". Any failure is reported in a message box.
        /// </summary>
        private void btnFeature_Click(object sender, EventArgs e)
        {
            // Failures in the save prompt, column setup, data load or row filling all land in the
            // catch at the end of this method.
            try
            {
                // possibly called from write to options file, so ignore when called by this click
                // when this click occurs from group save save the grid, so choose yes and ignore
                // if sender is a DevComponents.DotNetBar.ButtonX then new is clicked
                if (e != null && sender.ToString() != "Read from Options File")
                {
                    // we don't want it to ask to save for delete so not dependent on e alone
                    if (!(sender.ToString() == "DevComponents.DotNetBar.ButtonX") |
                        (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && (sender as DevComponents.DotNetBar.ButtonX).Text != "Delete"))
                            DoYouWantToSave(sender, e);
                }
                // ignore the correct uncheck of buttons since it errors out when called from more than one button
                try
                {
                    // The cursor is set before the cast. If the cast fails, the wait cursor is
                    // still shown and is reset after loading.
                    Cursor.Current = Cursors.WaitCursor;
                    DevComponents.DotNetBar.ButtonItem itemClicked;
                    // When the sender is not a ButtonItem, this cast throws and the empty catch
                    // swallows the error. strCurrentItem and the checked button then keep their
                    // earlier values, so a later delete still follows the last ribbon choice.
                    itemClicked = (ButtonItem)sender;
                    strCurrentItem = itemClicked.Text;
                    // Clearing every button before checking the clicked one leaves exactly one
                    // list button checked, like a radio group.
                    UncheckAllButtons();
                    itemClicked.Checked = true;
                }
                catch
                {
                }
                // The columns below are added after GridVisible runs.
                GridVisible();
                // Three visible columns are created at 412 pixels each.
                // Type.GetType("System.String") resolves to the same type as typeof(string).
                Xceed.Grid.Column columnAppName = new Column("Feature Name", System.Type.GetType("System.String"));
                columnAppName.Width = 412;
                gridGroupAdmin.Columns.Add(columnAppName);
                Xceed.Grid.Column columnAppDescription = new Column("Feature Description", System.Type.GetType("System.String"));
                columnAppDescription.Width = 412;
                gridGroupAdmin.Columns.Add(columnAppDescription);
                // The Int32 column type means this cell holds an int, which is why the loader
                // converts MaxLic and stores 0 in place of a database null.
                Xceed.Grid.Column columnMaxLicense = new Column("Override Available Licenses", System.Type.GetType("System.Int32"));
                columnMaxLicense.Width = 412;
                gridGroupAdmin.Columns.Add(columnMaxLicense);
                // This hidden, read-only column holds a second copy of the name as it was loaded.
                // It keeps that value even after the visible Feature Name cell is edited.
                Xceed.Grid.Column columnAppNameHidden = new Column("Feature Name Hidden", System.Type.GetType("System.String"));
                columnAppNameHidden.Width = 1;
                gridGroupAdmin.Columns.Add(columnAppNameHidden);
                // set the visible index
                gridGroupAdmin.Columns["Feature Name"].VisibleIndex = 0;
                // The visible order is name, description, licenses, then the hidden copy last.
                gridGroupAdmin.Columns["Feature Description"].VisibleIndex = 1;
                gridGroupAdmin.Columns["Override Available Licenses"].VisibleIndex = 2;
                gridGroupAdmin.Columns["Feature Name Hidden"].VisibleIndex = 3;
                // set readonly
                gridGroupAdmin.Columns["Feature Name"].ReadOnly = false;
                // The three visible columns are editable. Only the hidden copy is locked.
                gridGroupAdmin.Columns["Feature Description"].ReadOnly = false;
                gridGroupAdmin.Columns["Override Available Licenses"].ReadOnly = false;
                gridGroupAdmin.Columns["Feature Name Hidden"].ReadOnly = true;
                // The hidden copy is also made invisible, on top of its 1-pixel width.
                gridGroupAdmin.Columns["Feature Name Hidden"].Visible = false;
                // set the grid style
                GroupAdminGridStyle();
                // load grid
                objclsGroupAdminData = new clsGroupAdminData();
                // Only Tables[0] is read, using its AppName, Description and MaxLic columns.
                DataSet dstFeature = objclsGroupAdminData.GetAppNameList();
                // An empty table skips the fill, the current-cell move and the handler swap, which
                // avoids indexing DataRows at Count - 1 = -1. The grid is still sized below.
                if (dstFeature.Tables[0].Rows.Count > 0)
                {
                    // remove dataRowTemplate1 from calling Feature Item CellValueChanged
                    // applies to all list controls (Feature, Server, User, Feature/Server/User/Host Groups)
                    gridGroupAdmin.InitializingNewDataRow -= gridGroupAdmin_InitializingNewDataRow;
                    // Removing a handler that is not attached does nothing, so this is harmless on
                    // the first load.
                    dataRowTemplate1.CellValueChanged -= dataRowTemplate1_CellValueChanged;
                    // The loop writes to DataRows[i], so it assumes the grid starts this load with
                    // no data rows and each AddNew lands at index i. For example, with three table
                    // rows, i runs 0, 1, 2.
                    for (int i = 0; i <= (dstFeature.Tables[0].Rows.Count - 1); i++)
                    {
                        // must do this as commands wait to work until grid filter is loaded
                        gridGroupAdmin.BeginInit();
                        gridGroupAdmin.DataRows.AddNew();
                        // Edits are bracketed by BeginEdit and EndEdit so that all four cells of a
                        // row are committed together.
                        gridGroupAdmin.DataRows[i].BeginEdit();
                        // DBNull.ToString returns an empty string, so a null AppName or
                        // Description shows as an empty cell rather than throwing.
                        gridGroupAdmin.DataRows[i].Cells["Feature Name"].Value = dstFeature.Tables[0].Rows[i]["AppName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Feature Name Hidden"].Value = dstFeature.Tables[0].Rows[i]["AppName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Feature Description"].Value = dstFeature.Tables[0].Rows[i]["Description"].ToString();
                        // MaxLic is converted when present. For example, a stored 25 shows as 25,
                        // and a database null shows as 0.
                        if (dstFeature.Tables[0].Rows[i]["MaxLic"] != System.DBNull.Value)
                        {
                            gridGroupAdmin.DataRows[i].Cells["Override Available Licenses"].Value = Convert.ToInt32(dstFeature.Tables[0].Rows[i]["MaxLic"]);
                        }
                        else
                        {
                            // set to zero in background in case user wants to change value on open data file
                            gridGroupAdmin.DataRows[i].Cells["Override Available Licenses"].Value = 0;
                        }
                        // EndEdit commits the row before EndInit ends this row's initialization
                        // pass.
                        gridGroupAdmin.DataRows[i].EndEdit();
                        gridGroupAdmin.EndInit();
                    }
                    // After loading, the current cell moves to the first cell of the last row. For
                    // example, with three rows that is DataRows[2].Cells[0].
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[0];
                    // IsReadOnlyAmbient takes in read-only settings inherited from the column or
                    // grid, so edit mode starts only when the cell is actually editable.
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    // add dataRowTemplate1 to calling Feature Item CellValueChanged after load complete
                    gridGroupAdmin.InitializingNewDataRow += gridGroupAdmin_InitializingNewDataRow;
                    dataRowTemplate1.CellValueChanged += dataRowTemplate1_CellValueChanged;
                }
                // need to put here else server list does not show
                GridSizeCall();
                // The resize handler is called directly with this click's sender and e, rather
                // than waiting for a resize event.
                gridGroupAdmin_Resize(sender, e);
                Cursor.Current = Cursors.Default;
            }
            catch (Exception ex)
            {
                // The text of any exception is shown in a message box, and the grid keeps whatever
                // columns and rows were added before the failure.
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK,
                    MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Clears the checked state of all twenty list buttons, five for each of feature, server,
        /// user and host. Callers then check the one that was clicked.
        /// </summary>
        private void UncheckAllButtons()
        {
            // uncheck all other buttons
            btnFeature.Checked = false;
            btnFeatureGroup.Checked = false;
            btnFeatureAndGroup.Checked = false;
            btnFeatureAndGroupFiltered.Checked = false;
            btnWildCardFeature.Checked = false;
            btnServer.Checked = false;
            btnServerGroup.Checked = false;
            btnServerAndGroup.Checked = false;
            btnServerAndGroupFiltered.Checked = false;
            btnWildCardServer.Checked = false;
            btnUser.Checked = false;
            btnUserGroup.Checked = false;
            btnUserAndGroup.Checked = false;
            btnUserAndGroupFiltered.Checked = false;
            btnWildCardUser.Checked = false;
            btnHost.Checked = false;
            btnHostGroup.Checked = false;
            btnHostAndGroup.Checked = false;
            btnHostAndGroupFiltered.Checked = false;
            btnWildCardHost.Checked = false;
        }

        /// <summary>
        /// Builds the Feature Group list, following the same save-prompt, button-check,
        /// column-build and fill sequence as btnFeature_Click. Here the group name, description,
        /// license override and hidden name copy come from GetAppGroupList.
        /// </summary>
        private void btnFeatureGroup_Click(object sender, EventArgs e)
        {
            try
            {
                // possibly called from write to options file, so ignore when called by this click
                // when this click occurs from group save save the grid, so choose yes and ignore
                // if sender is a DevComponents.DotNetBar.ButtonX then new is clicked
                if (e != null && sender.ToString() != "Read from Options File")
                {
                    // we don't want it to ask to save for delete so not dependent on e alone
                    if (!(sender.ToString() == "DevComponents.DotNetBar.ButtonX") |
                        (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && (sender as DevComponents.DotNetBar.ButtonX).Text != "Delete"))
                            DoYouWantToSave(sender, e);
                }
                // ignore the correct uncheck of buttons since it errors out when called from more than one button
				try
				{
					Cursor.Current = Cursors.WaitCursor;
				    DevComponents.DotNetBar.ButtonItem itemClicked;
				    // A sender that is not a ButtonItem throws here. The empty catch leaves
				    // strCurrentItem and the checked button as they were.
				    itemClicked = (ButtonItem)sender;
                    strCurrentItem = itemClicked.Text;
				    UncheckAllButtons();
					itemClicked.Checked = true;
				}
				catch
				{
				}
                // The group columns are added after GridVisible, in the same layout as the Feature
                // list.
                GridVisible();
                Xceed.Grid.Column columnAppGroupName = new Column("Feature Group Name", System.Type.GetType("System.String"));
                columnAppGroupName.Width = 412;
                gridGroupAdmin.Columns.Add(columnAppGroupName);
                Xceed.Grid.Column columnAppGroupDescription = new Column("Feature Group Description", System.Type.GetType("System.String"));
                columnAppGroupDescription.Width = 412;
                gridGroupAdmin.Columns.Add(columnAppGroupDescription);
                Xceed.Grid.Column columnMaxLicense = new Column("Override Available Licenses", System.Type.GetType("System.Int32"));
                columnMaxLicense.Width = 412;
                gridGroupAdmin.Columns.Add(columnMaxLicense);
                // The hidden, read-only copy of the loaded group name stays unchanged if the
                // visible name is edited.
                Xceed.Grid.Column columnAppGroupNameHidden = new Column("Feature Group Name Hidden", System.Type.GetType("System.String"));
                columnAppGroupNameHidden.Width = 1;
                gridGroupAdmin.Columns.Add(columnAppGroupNameHidden);
                // set the visible index
                gridGroupAdmin.Columns["Feature Group Name"].VisibleIndex = 0;
                gridGroupAdmin.Columns["Feature Group Description"].VisibleIndex = 1;
                gridGroupAdmin.Columns["Override Available Licenses"].VisibleIndex = 2;
                gridGroupAdmin.Columns["Feature Group Name Hidden"].VisibleIndex = 3;
                // set readonly
                gridGroupAdmin.Columns["Feature Group Name"].ReadOnly = false;
                gridGroupAdmin.Columns["Feature Group Description"].ReadOnly = false;
                gridGroupAdmin.Columns["Override Available Licenses"].ReadOnly = false;
                gridGroupAdmin.Columns["Feature Group Name Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Feature Group Name Hidden"].Visible = false;
                // set the grid style
                GroupAdminGridStyle();
                // load grid
                objclsGroupAdminData = new clsGroupAdminData();
                // The group rows come from Tables[0], using its AppGroupName, Description and
                // MaxLic columns.
                DataSet dstFeatureGroup = objclsGroupAdminData.GetAppGroupList();
                // With no rows the fill, the cursor move and the handler swap are all skipped.
                if (dstFeatureGroup.Tables[0].Rows.Count > 0)
                {
                    // remove dataRowTemplate1 from calling Feature Item CellValueChanged
                    // applies to all list controls (Feature, Server, User, Feature/Server/User/Host Groups)
                    gridGroupAdmin.InitializingNewDataRow -= gridGroupAdmin_InitializingNewDataRow;
                    dataRowTemplate1.CellValueChanged -= dataRowTemplate1_CellValueChanged;
                    // Each AddNew is expected at index i, which assumes the grid holds no data
                    // rows when the fill begins.
                    for (int i = 0; i <= (dstFeatureGroup.Tables[0].Rows.Count - 1); i++)
                    {
                        // must do this as commands wait to work until grid filter is loaded
                        gridGroupAdmin.BeginInit();
                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[i].BeginEdit();
                        gridGroupAdmin.DataRows[i].Cells["Feature Group Name"].Value = dstFeatureGroup.Tables[0].Rows[i]["AppGroupName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Feature Group Name Hidden"].Value = dstFeatureGroup.Tables[0].Rows[i]["AppGroupName"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Feature Group Description"].Value = dstFeatureGroup.Tables[0].Rows[i]["Description"].ToString();
                        // A database null in MaxLic becomes 0, because the column is typed Int32.
                        if (dstFeatureGroup.Tables[0].Rows[i]["MaxLic"] != System.DBNull.Value)
                        {
                            gridGroupAdmin.DataRows[i].Cells["Override Available Licenses"].Value = Convert.ToInt32(dstFeatureGroup.Tables[0].Rows[i]["MaxLic"]);
                        }
                        else
                        {
                            // set to zero in background in case user wants to change value on open data file
                            gridGroupAdmin.DataRows[i].Cells["Override Available Licenses"].Value = 0;
                        }
                        gridGroupAdmin.DataRows[i].EndEdit();
                        gridGroupAdmin.EndInit();
                    }
                    // The current cell is placed on the first cell of the last loaded row, and
                    // edit mode starts only if that cell is editable.
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[0];
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    // add dataRowTemplate1 to calling Feature Item CellValueChanged after load complete
                    gridGroupAdmin.InitializingNewDataRow += gridGroupAdmin_InitializingNewDataRow;
                    dataRowTemplate1.CellValueChanged += dataRowTemplate1_CellValueChanged;
                }
                // need to put here else server list does not show
                GridSizeCall();
                gridGroupAdmin_Resize(sender, e);
                Cursor.Current = Cursors.Default;
            }
            catch (Exception ex)
            {
                // Any failure during the group load is reported with the exception's message.
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK,
                    MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Shows the feature-and-group associations without filtering. The same false flag goes
        /// into both the field and the argument.
        /// </summary>
        private void btnFeatureAndGroup_Click(object sender, EventArgs e)
        {
            // The field is set before the call, so anything that reads bFilteredButton during
            // FeatureAndGroupCommon sees this view's value.
            bFilteredButton = false;
            FeatureAndGroupCommon(sender, e, false);
        }

        /// <summary>
        /// Shows the filtered feature-and-group view. It sets bFilteredButton to true before
        /// passing true to the same common loader.
        /// </summary>
        private void btnFeatureAndGroupFiltered_Click(object sender, EventArgs e)
        {
            bFilteredButton = true;
            FeatureAndGroupCommon(sender, e, true);
        }
	}
}
