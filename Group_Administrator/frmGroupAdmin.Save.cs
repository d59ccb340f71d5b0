/*
 * Saves the rows of whichever administration panel strCurrentItem names by turning the grid, or
 * the two selection list boxes, into clsGroupAdminData calls that share one database transaction
 * per save. btnSave_Click opens one connection from DatabaseFactory and picks a switch case by
 * panel name. Each row that qualifies is sent along with the values its " Hidden" columns kept
 * from the previous save; the new values are then copied into those hidden cells before the
 * commit. A snapshot of every hidden cell is taken first and written back if anything throws.
 * After a commit, IsGridReloadAllowed checks the sender to decide whether the panel's own load
 * handler runs again.
 */
using System;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using Microsoft.Practices.EnterpriseLibrary.Data;
using DataRow = Xceed.Grid.DataRow;

namespace Group_Administrator
{
	/// <summary>
	///     This class is the main form for the application. It implements the user interface.
	/// </summary>
	public partial class frmGroupAdmin : Office2007RibbonForm
    {
        #region Methods

        /// <summary>
        ///     This event handler saves the records of the active panel to the database
        ///     and reloads the grid or list boxes of that panel.
        /// </summary>
        /// <param name="sender"></param>
        ///
        /// <param name="e"></param>
        private void btnSave_Click(object sender, EventArgs e)
        {
            // This handler saves the records of the panel that strCurrentItem names. Nothing
            // happens, not even a message, unless grpPanelAdministrator is enabled and
            // gridGroupAdmin is visible. The list-box tabs pass through the same gate, so they
            // save only while the grid is visible and holds at least one row. Each case rolls
            // back its own transaction on an exception and passes it on. That exception, and
            // anything thrown outside those blocks, such as a failure in
            // DatabaseFactory.CreateDatabase or in Open, falls through to the catch at the end of
            // this method and is shown in a message box.
            // Hidden cells hold each row's values as last saved. A case that fails has rolled its
            // transaction back, so the catch at the end puts back the hidden values it changed.
            var hiddenValues = new System.Collections.Generic.Dictionary<Xceed.Grid.Cell, object>();
            // The snapshot is keyed by the cell objects themselves, so the restore in the closing
            // catch writes into the same cells it read. Only columns whose title ends in " Hidden"
            // are captured, for example "Feature Name Hidden" or "Item Type Hidden". Visible
            // columns such as "Feature Name" keep what the user typed. The loop runs before the
            // panel gate, so it reads every row even when the save later does nothing.
            foreach (DataRow dr in gridGroupAdmin.DataRows)
                for (int i = 0; i < dr.Cells.Count; i++)
                    if (dr.Cells[i].ParentColumn.Title.EndsWith(" Hidden"))
                        hiddenValues[dr.Cells[i]] = dr.Cells[i].Value;
            // Everything from the panel gate to the last reload sits in this one try. Any
            // exception thrown by a data call, a rollback, a commit or a reload handler therefore
            // ends in the message box below, after the hidden cells are put back. The early return
            // for duplicates leaves the try normally and never reaches that catch.
            try
            {
                // Check to see if a panel has been activated
                if (grpPanelAdministrator.Enabled && gridGroupAdmin.Visible)
                {
                    // Check to see if the grid has records
                    if (gridGroupAdmin.DataRows.Count > 0)
                    {
                        // Ensure that the current window is a valid save window and check for duplicate records in the grid
                        if (strCurrentItem != "Feature and Group" && 
                            strCurrentItem !="Server and Group" && 
                            strCurrentItem !="User and Group" && 
                            strCurrentItem != "Host and Group" && 
                            strCurrentItem != "tabFeatureAndGroup" && 
                            strCurrentItem != "tabServerAndGroupList" && 
                            strCurrentItem != "tabUserAndGroupList" && 
                            strCurrentItem != "tabHostAndGroupList" && 
                            strCurrentItem != " " && 
                            CheckDuplicationRecord(gridGroupAdmin.DataRows))
                        {
                            // Once duplicates are reported, nothing is written. No connection or
                            // transaction exists yet and no hidden cell has changed, so the user
                            // sees only this message and must press Save again to store the
                            // remaining rows.
                            DevComponents.DotNetBar.MessageBoxEx.Show(this,
                                                                      "Duplicate value(s) removed.",
                                                                      "FENROTOR Group Admin", MessageBoxButtons.OK,
                                                                      MessageBoxIcon.Information);
                            // CanSelect is switched on before CurrentCell is assigned below, so
                            // that assignment runs with selection enabled and leaves the user on
                            // the first cell of the grid.
                            gridGroupAdmin.CanSelect = true;

                            // The earlier DataRows.Count test ran before CheckDuplicationRecord,
                            // so the rows are counted again here. With no rows left, or a first
                            // row without cells, indexing DataRows[0] or Cells[0] would throw, so
                            // the selection is skipped instead.
                            if (gridGroupAdmin.DataRows.Count > 0 && gridGroupAdmin.DataRows[0].Cells.Count > 0)
                            {
                                gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[0].Cells[0];
                            }
                            
                            // Leaving here skips the wait cursor, the database work and the reset
                            // of bNewRowAddCheck. The form keeps its state from before the click,
                            // except for the grid selection made just above.
                            return;
                        }

                        // Create the data access object
                        objclsGroupAdminData = new clsGroupAdminData();

                        // Toggle the form to the SaveInProgress Mode.
                        Cursor.Current = Cursors.WaitCursor;

                        // Create a new database connection and open the database.
                        Database db = DatabaseFactory.CreateDatabase();

                        // db is the default database that
                        // DatabaseFactory.CreateDatabase() built from the application's data
                        // configuration. The using block disposes this connection only after the
                        // switch ends. Every reload handler and list refresh called from the cases
                        // below therefore runs while this connection is still open.
                        using (var objSqlConnection = db.CreateConnection())
                        {
                            // BeginTransaction needs an open connection, and ADO.NET throws
                            // InvalidOperationException on a closed one. Every case begins its
                            // transaction on this connection and passes that same transaction,
                            // together with db, to each clsGroupAdminData call it makes.
                            objSqlConnection.Open();

                            // Save the database record entries.
                            // Decipher each panel and insert the entries in the grid to the database accordingly.
                            switch (strCurrentItem)
                            {
                                #region Update FlexLM

                                // Rows whose Feature Name is null or only whitespace are passed
                                // over without a message. Every other row produces one
                                // AddUpdateAppName call. For example, three rows with one blank
                                // name give two calls, both inside objFeatureAddOrUpdate, followed
                                // by one commit.
                                case "Feature":
                                    // Setup a database transaction for the feature insert block
                                    var objFeatureAddOrUpdate = objSqlConnection.BeginTransaction();
                                    // An exception from any row, or from Commit, lands in the
                                    // catch below. That catch rolls back every row of this save
                                    // and rethrows, so the outer handler shows the message and the
                                    // reload and flag reset below are skipped.
                                    try
                                    {
                                        // Rows are sent in grid order and every call uses the same
                                        // transaction, so a failure on the last row still undoes
                                        // the writes already made for the earlier rows.
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the Feature name records are not empty
                                            if (dr.Cells["Feature Name"].Value != null &&
                                                dr.Cells["Feature Name"].Value.ToString().Trim() != string.Empty)
                                            {
                                                // Both strings start empty so that a null cell
                                                // reaches AddUpdateAppName as an empty string rather
                                                // than null. They are declared inside the row block,
                                                // so no value carries over from the previous row.
                                                string strAppNameHidden = string.Empty;
                                                string strAppDesc = string.Empty;

                                                // The hidden name is the name this row had after the
                                                // last save that reached it. A row that has never
                                                // passed through this loop and was not loaded with a
                                                // hidden value gives null here, so the previous-name
                                                // argument is sent as an empty string.
                                                if (dr.Cells["Feature Name Hidden"].Value != null)
                                                {
                                                    // Feature name hidden
                                                    strAppNameHidden = dr.Cells["Feature Name Hidden"].Value.ToString().Trim();
                                                }

                                                // The call below converts Override Available
                                                // Licenses with Convert.ToInt32. A null cell becomes
                                                // 0 and the value "5" becomes 5. Text that is not a
                                                // whole number, such as "five", throws
                                                // FormatException, which rolls back every row of
                                                // this save and restores the hidden cells.
                                                if (dr.Cells["Feature Description"].Value != null)
                                                {
                                                    // Feature name description
                                                    strAppDesc = dr.Cells["Feature Description"].Value.ToString().Trim();
                                                }

                                                // Add the Feature records to the database
                                                objclsGroupAdminData.AddUpdateAppName(db,
                                                                                      objFeatureAddOrUpdate,
                                                                                      dr.Cells["Feature Name"].Value.
                                                                                          ToString().Trim(),
                                                                                      strAppDesc,
                                                                                      Convert.ToInt32(dr.Cells["Override Available Licenses"].Value),
                                                                                      strAppNameHidden);

                                                // The hidden cell moves to the new name as soon as
                                                // the call returns, before the commit. Example: a
                                                // row renamed from "A" to "B" sends "B" with
                                                // previous name "A". Afterwards the hidden cell
                                                // holds "B", so the next save sends "B" with "B". If
                                                // a later row fails, this cell has already moved,
                                                // which is why the snapshot taken at the top is
                                                // written back in the outer catch.
                                                dr.Cells["Feature Name Hidden"].Value =
                                                    dr.Cells["Feature Name"].Value.ToString().Trim();
                                            }
                                        }
                                        // Commit runs only after every row has been sent. An
                                        // exception thrown by Commit itself is handled by the same
                                        // catch as a failing row.
                                        objFeatureAddOrUpdate.Commit();
                                    }
                                    catch
                                    {
                                        // If Rollback itself throws, that new exception, not the
                                        // original one, reaches the outer catch and the message
                                        // box.
                                        objFeatureAddOrUpdate.Rollback();
                                        // throw; with no argument passes on the original exception
                                        // with its stack trace. The outer catch then shows
                                        // exp.Message from the actual failure and restores the
                                        // hidden cells.
                                        throw;
                                    }

                                    // Reload the feature grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        // The reload receives the sender of this save and a null
                                        // EventArgs. A reload that throws still lands in the outer
                                        // catch, even though the rows are already committed at
                                        // that point.
                                        btnFeature_Click(sender, null);
                                    }

                                    // The flag is cleared after every committed save of this
                                    // panel.
                                    bNewRowAddCheck = false;
                                    break;

                                // Feature Group follows the Feature case using the group columns.
                                // Rows with a null or blank Feature Group Name are skipped, and
                                // the rest go to AddUpdateAppGroupName in one transaction. Its
                                // Override Available Licenses value goes through the same
                                // Convert.ToInt32, so a null cell is sent as 0.
                                case "Feature Group":
                                    // Setup a database transaction for the InsertFeatureGroup insert block
                                    var objFeatureGroupAddOrUpdate = objSqlConnection.BeginTransaction();
                                    // One failing row rolls back all rows of this save, and the
                                    // exception is shown.
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the Feature group name records are not empty
                                            if (dr.Cells["Feature Group Name"].Value != null &&
                                                dr.Cells["Feature Group Name"].Value.ToString().Trim() != string.Empty)
                                            {
                                                // These defaults keep a missing description or
                                                // previous name from being sent as null. Both
                                                // strings are created fresh for each row.
                                                string strAppNameHidden = string.Empty;
                                                string strAppDesc = string.Empty;

                                                if (dr.Cells["Feature Group Name Hidden"].Value != null)
                                                {
                                                    // Feature group name hidden
                                                    strAppNameHidden =
                                                        dr.Cells["Feature Group Name Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Feature Group Description"].Value != null)
                                                {
                                                    // Feature group name description
                                                    strAppDesc =
                                                        dr.Cells["Feature Group Description"].Value.ToString().Trim();
                                                }

                                                // Add the feature group records to the database
                                                objclsGroupAdminData.AddUpdateAppGroupName(db,
                                                                                           objFeatureGroupAddOrUpdate,
                                                                                           dr.Cells["Feature Group Name"]
                                                                                               .Value.ToString().Trim(),
                                                                                           strAppDesc,
                                                                                           Convert.ToInt32(dr.Cells["Override Available Licenses"].Value),
                                                                                           strAppNameHidden);

                                                // Because the hidden cell advances here, a second
                                                // Save with no edits sends each group name as both
                                                // the new name and the previous name.
                                                dr.Cells["Feature Group Name Hidden"].Value =
                                                    dr.Cells["Feature Group Name"].Value.ToString().Trim();
                                            }
                                        }
                                        // The commit is the last statement of the try, so the
                                        // reload below runs only when every row and the commit
                                        // succeeded.
                                        objFeatureGroupAddOrUpdate.Commit();
                                    }
                                    catch
                                    {
                                        // A failure on any row, or on Commit, undoes all group
                                        // rows of this save before the exception travels to the
                                        // outer catch.
                                        objFeatureGroupAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the feature group grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        // btnFeatureGroup_Click is skipped when
                                        // IsGridReloadAllowed rejects the sender, for instance a
                                        // ButtonX whose Text is "Delete". The grid then keeps the
                                        // rows as edited, with their hidden cells already
                                        // advanced.
                                        btnFeatureGroup_Click(sender, null);
                                    }

                                    // bNewRowAddCheck is cleared only on this committed path.
                                    // After an exception the flag keeps its earlier value.
                                    bNewRowAddCheck = false;
                                    break;

                                // Junction rows are tested only for a null Feature Name, not a
                                // blank one, so a name made of spaces is trimmed and sent as an
                                // empty string. The duplicate check above never runs for this
                                // panel.
                                case "Feature and Group":
                                    // These two strings are declared for the whole case but
                                    // reassigned on every row that passes the null test, so no
                                    // group name from one row reaches the next.
                                    string strAppGroupNameHiddenTemp = string.Empty;
                                    string strAppGroupNameTemp = string.Empty;

                                    // Setup a database transaction for the UpdateAppOrAppGroupJunction update block
                                    var objFeatureAndFeatureGroupAddOrUpdate = objSqlConnection.BeginTransaction();
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the feature name entry is not empty
                                            if (dr.Cells["Feature Name"].Value != null)
                                            {
                                                // A null Feature Group Name is sent as an empty
                                                // string. Any other value is sent trimmed, including
                                                // the text "None".
                                                if (dr.Cells["Feature Group Name"].Value == null)
                                                {
                                                    strAppGroupNameTemp = string.Empty;
                                                }
                                                else
                                                {
                                                    strAppGroupNameTemp =
                                                        dr.Cells["Feature Group Name"].Value.ToString().Trim();
                                                }

                                                // strAppGroupNameHiddenTemp takes Feature Group Name
                                                // Hidden, which is the group this row held at the
                                                // last save. It becomes the third argument of the
                                                // junction call.
                                                if (dr.Cells["Feature Group Name Hidden"].Value == null)
                                                {
                                                    strAppGroupNameHiddenTemp = string.Empty;
                                                }
                                                else
                                                {
                                                    strAppGroupNameHiddenTemp =
                                                        dr.Cells["Feature Group Name Hidden"].Value.ToString().Trim();
                                                }

                                                // Update the feature and feature group junction
                                                objclsGroupAdminData.AddUpdateAppGroupsJunction(db,
                                                                                                objFeatureAndFeatureGroupAddOrUpdate,
                                                                                                dr.Cells["Feature Name"]
                                                                                                    .Value.ToString().Trim
                                                                                                    (),
                                                                                                strAppGroupNameTemp,
                                                                                                strAppGroupNameHiddenTemp);


                                                // After the call, the hidden cell records the group
                                                // for the next save, except that a null group or the
                                                // text "None" is stored as empty. Example: a row
                                                // moved from group "G1" to "None" sends "None" with
                                                // previous group "G1". Its hidden cell then holds an
                                                // empty string, so a second save sends "None" with
                                                // an empty previous group.
                                                if (dr.Cells["Feature Group Name"].Value == null ||
                                                    dr.Cells["Feature Group Name"].Value.ToString().Trim() == "None")
                                                {
                                                    dr.Cells["Feature Group Name Hidden"].Value = string.Empty;
                                                }
                                                else
                                                {
                                                    dr.Cells["Feature Group Name Hidden"].Value =
                                                        dr.Cells["Feature Group Name"].Value.ToString().Trim();
                                                }
                                            }
                                        }
                                        // One commit covers every junction row. Nothing from this
                                        // save is kept if any row fails.
                                        objFeatureAndFeatureGroupAddOrUpdate.Commit();
                                    }
                                    catch
                                    {
                                        objFeatureAndFeatureGroupAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the feature and group grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        // bFilteredButton is read but not changed here. Its value
                                        // at the time of saving chooses
                                        // btnFeatureAndGroupFiltered_Click or
                                        // btnFeatureAndGroup_Click, and both receive the same
                                        // sender and a null EventArgs.
                                        if (bFilteredButton)
                                        {
                                            btnFeatureAndGroupFiltered_Click(sender, null);
                                        }
                                        else
                                        {
                                            btnFeatureAndGroup_Click(sender, null);
                                        }
                                    }

                                    // The flag is cleared whichever of the two loaders ran, and
                                    // also when no reload was allowed.
                                    bNewRowAddCheck = false;
                                    break;

                                // Wildcard rows need both Wildcard and Item Group to be non-blank;
                                // a row with only one of them filled is skipped without a message.
                                // Rows that qualify go to AddWildcardFeatureList with the fixed
                                // type "Feature" and an empty final argument.
                                case "Wildcard Feature":
                                    // Setup a database transaction for the AddWildcardFeatureList update block
                                    var objWildcardFeatureAddOrUpdate = objSqlConnection.BeginTransaction();
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the input fields are not empty and have values
                                            if (dr.Cells["Wildcard"].Value != null &&
                                                dr.Cells["Wildcard"].Value.ToString().Trim() != string.Empty &&
                                                dr.Cells["Item Group"].Value != null &&
                                                dr.Cells["Item Group"].Value.ToString().Trim() != string.Empty)
                                            {
                                                // The previous wildcard and previous group default
                                                // to empty strings for rows that have no hidden
                                                // values yet.
                                                string strWildcardNameHidden = string.Empty;
                                                string strGroupNameHidden = string.Empty;

                                                if (dr.Cells["Wildcard Hidden"].Value != null)
                                                {
                                                    // Wildcard hidden
                                                    strWildcardNameHidden =
                                                        dr.Cells["Wildcard Hidden"].Value.ToString().Trim();
                                                }

                                                // The call below passes the current wildcard, then
                                                // the current group, then the previous group, then
                                                // the previous wildcard. The two hidden values are
                                                // therefore sent in the opposite order to the two
                                                // current ones.
                                                if (dr.Cells["Item Group Hidden"].Value != null)
                                                {
                                                    // Item group hidden
                                                    strGroupNameHidden = dr.Cells["Item Group Hidden"].Value.ToString()
                                                                             .Trim();
                                                }

                                                // Update the wildcard feature list
                                                objclsGroupAdminData.AddWildcardFeatureList(db,
                                                                                            objWildcardFeatureAddOrUpdate,
                                                                                            "Feature",
                                                                                            dr.Cells["Wildcard"].Value.
                                                                                                ToString().Trim(),
                                                                                            dr.Cells["Item Group"].
                                                                                                Value.ToString().Trim(),
                                                                                            strGroupNameHidden,
                                                                                            strWildcardNameHidden,
                                                                                            string.Empty);
                                                // Both hidden cells advance together once the call
                                                // returns. Example: changing the wildcard from "w1"
                                                // to "w2" while the group stays "g" sends "w2", "g",
                                                // "g", "w1". Afterwards the hidden cells hold "w2"
                                                // and "g".
                                                dr.Cells["Wildcard Hidden"].Value = dr.Cells["Wildcard"].Value.ToString().Trim();
                                                dr.Cells["Item Group Hidden"].Value = dr.Cells["Item Group"].Value.ToString().Trim();
                                            }
                                        }
                                        // The whole wildcard list of the grid is committed at
                                        // once. A failing row leaves none of the others written.
                                        objWildcardFeatureAddOrUpdate.Commit();
                                    }
                                    catch
                                    {
                                        objWildcardFeatureAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the wildcard feature grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        // The wildcard feature grid is rebuilt only when
                                        // IsGridReloadAllowed accepts the sender. Otherwise the
                                        // edited rows stay on screen with their advanced hidden
                                        // values.
                                        btnWildCardFeature_Click(sender, null);
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // The list-box tab writes one junction for each pair of a selected
                                // feature and a selected group, with an empty previous group. If
                                // either list has no selection, no transaction is begun and
                                // nothing is written, but the list refresh below still runs.
                                case "tabFeatureAndGroup":
                                    // Ensure the list box controls have selected items
                                    if (lBoxFeatureName.SelectedItems.Count > 0 && lBoxFeatureGroup.SelectedItems.Count > 0)
                                    {
                                        // Setup a database transaction
                                        var objFeatureOrFeatureGroupJunction = objSqlConnection.BeginTransaction();
                                        // One failing pair rolls back every pair of this save, and
                                        // the exception is shown.
                                        try
                                        {
                                            // The nested loops form every pairing of the two
                                            // selections: two features and three groups make six
                                            // AddUpdateAppGroupsJunction calls in one transaction.
                                            // The foreach casts each selected item to string, so a
                                            // list holding items of another type would throw
                                            // InvalidCastException here.
                                            foreach (string strFeatureName in lBoxFeatureName.SelectedItems)
                                            {
                                                foreach (string strFeatureGroupName in lBoxFeatureGroup.SelectedItems)
                                                {
                                                    // Add or update the junction between the feature and the feature group.
                                                    objclsGroupAdminData.AddUpdateAppGroupsJunction(db,
                                                                                                    objFeatureOrFeatureGroupJunction,
                                                                                                    strFeatureName,
                                                                                                    strFeatureGroupName,
                                                                                                    string.Empty);

                                                }
                                            }
                                            // The commit covers all pairs, so in the example above
                                            // a failure on the sixth pair also undoes the first
                                            // five.
                                            objFeatureOrFeatureGroupJunction.Commit();
                                        }
                                        catch
                                        {
                                            objFeatureOrFeatureGroupJunction.Rollback();
                                            throw;
                                        }
                                    }

                                    // This runs after every save of this tab that did not fail,
                                    // whether or not anything was selected, and it is not gated by
                                    // IsGridReloadAllowed.
                                    FeatureAndFeatureGroupList();

                                    bNewRowAddCheck = false;
                                    break;
                                #endregion
                                #region Group Update FlexLM

                                // Add the Server records to the Sql database
                                case "Server":
                                    // Setup a database transaction for the server insert block
                                    var objServerAddOrUpdate = objSqlConnection.BeginTransaction();
                                    // Server follows the same pattern as Feature. A null or blank
                                    // Server Name skips the row. Every other row calls
                                    // AddUpdateServerName with the trimmed name, the description,
                                    // the licence override from Convert.ToInt32 (null becomes 0)
                                    // and the previous name, all inside objServerAddOrUpdate.
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the server name records are not empty
                                            if (dr.Cells["Server Name"].Value != null &&
                                                dr.Cells["Server Name"].Value.ToString().Trim() != string.Empty)
                                            {
                                                string strServerNameHidden = string.Empty;
                                                string strServerDesc = string.Empty;

                                                if (dr.Cells["Server Name Hidden"].Value != null)
                                                {
                                                    // Server name hidden
                                                    strServerNameHidden =
                                                        dr.Cells["Server Name Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Server Description"].Value != null)
                                                {
                                                    // Server name description
                                                    strServerDesc = dr.Cells["Server Description"].Value.ToString().Trim();
                                                }

                                                // Add the Server records to the database
                                                objclsGroupAdminData.AddUpdateServerName(db,
                                                                                         objServerAddOrUpdate,
                                                                                         dr.Cells["Server Name"].Value.
                                                                                             ToString().Trim(),
                                                                                         strServerDesc,
                                                                                         Convert.ToInt32(dr.Cells["Override Available Licenses"].Value),
                                                                                         strServerNameHidden);

                                                // The hidden server name advances only for rows that
                                                // were sent, so a row skipped for a blank name keeps
                                                // whatever hidden value it already had.
                                                dr.Cells["Server Name Hidden"].Value =
                                                    dr.Cells["Server Name"].Value.ToString().Trim();
                                            }
                                        }
                                        objServerAddOrUpdate.Commit();
                                    }

                                    catch
                                    {
                                        // Rolling back here undoes every server row of this save,
                                        // including rows whose hidden cells were already advanced.
                                        // The outer catch then puts those cells back from the
                                        // snapshot.
                                        objServerAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the server grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        // The server grid is rebuilt only when IsGridReloadAllowed
                                        // accepts the sender. A save started by a ButtonX labelled
                                        // "Delete" leaves the grid as it is.
                                        btnServer_Click(sender, null);
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // Add the Server Group records to the Sql database 

                                case "Server Group":
                                    // Setup a database transaction for the Insert Server Group insert block
                                    var objServerGroupAddOrUpdate = objSqlConnection.BeginTransaction();
                                    // Server Group rows follow the same rules as Feature Group.
                                    // AddUpdateServerGroupName receives the trimmed name, the
                                    // description, the Convert.ToInt32 licence override and the
                                    // previous name, and rows with a null or blank name are
                                    // skipped.
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the Server group name records are not empty
                                            if (dr.Cells["Server Group Name"].Value != null &&
                                                dr.Cells["Server Group Name"].Value.ToString().Trim() != string.Empty)
                                            {
                                                string strServerGroupNameHidden = string.Empty;
                                                string strServerGroupDesc = string.Empty;

                                                if (dr.Cells["Server Group Name Hidden"].Value != null)
                                                {
                                                    // Server group name hidden
                                                    strServerGroupNameHidden =
                                                        dr.Cells["Server Group Name Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Server Group Description"].Value != null)
                                                {
                                                    // Server group name description
                                                    strServerGroupDesc =
                                                        dr.Cells["Server Group Description"].Value.ToString().Trim();
                                                }

                                                // Add the Server Group records to the database
                                                objclsGroupAdminData.AddUpdateServerGroupName(db,
                                                                                              objServerGroupAddOrUpdate,
                                                                                              dr.Cells[
                                                                                                  "Server Group Name"].
                                                                                                  Value.ToString().Trim
                                                                                                  (),
                                                                                              strServerGroupDesc,
                                                                                              Convert.ToInt32(dr.Cells["Override Available Licenses"].Value),
                                                                                              strServerGroupNameHidden);

                                                // Once set here, the hidden name equals the visible
                                                // name, so an unchanged row sends the same name
                                                // twice on the next save.
                                                dr.Cells["Server Group Name Hidden"].Value =
                                                    dr.Cells["Server Group Name"].Value.ToString().Trim();
                                            }
                                        }
                                        // The commit is reached only after the last row has been
                                        // sent without an exception.
                                        objServerGroupAddOrUpdate.Commit();
                                    }

                                    catch
                                    {
                                        objServerGroupAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the server group grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        btnServerGroup_Click(sender, null);
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // Server and Group repeats the junction scheme of Feature and
                                // Group. A row is sent whenever Server Name is not null, together
                                // with its current server group (empty when null) and the group
                                // held in Server Group Name Hidden.
                                case "Server and Group":
                                    string strServerGroupNameTemp = string.Empty;
                                    string strServerGroupNameHiddenTemp = string.Empty;

                                    // Setup a database transaction for the server and server group junction update block
                                    var objServerAndServerGroupAddOrUpdate = objSqlConnection.BeginTransaction();
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the Server name entry is not empty
                                            if (dr.Cells["Server Name"].Value != null)
                                            {
                                                if (dr.Cells["Server Group Name"].Value == null)
                                                {
                                                    strServerGroupNameTemp = string.Empty;
                                                }
                                                else
                                                {
                                                    strServerGroupNameTemp =
                                                        dr.Cells["Server Group Name"].Value.ToString().Trim();
                                                }

                                                // strServerGroupNameHiddenTemp takes Server Group
                                                // Name Hidden, the group this row held at the last
                                                // save.
                                                if (dr.Cells["Server Group Name Hidden"].Value == null)
                                                {
                                                    strServerGroupNameHiddenTemp = string.Empty;
                                                }
                                                else
                                                {
                                                    strServerGroupNameHiddenTemp =
                                                        dr.Cells["Server Group Name Hidden"].Value.ToString().Trim();
                                                }

                                                // Update the Server and Server group junction
                                                objclsGroupAdminData.AddUpdateServerGroupsJunction(
                                                                                                   db,
                                                                                                   objServerAndServerGroupAddOrUpdate,
                                                                                                   dr.Cells["Server Name"]
                                                                                                       .Value.ToString().
                                                                                                       Trim(),
                                                                                                   strServerGroupNameTemp,
                                                                                                   strServerGroupNameHiddenTemp);


                                                // As in the feature junction, a null group or the
                                                // literal text "None" leaves the hidden cell empty,
                                                // and any other group is copied in trimmed. So from
                                                // the second save on, a row whose group stays "None"
                                                // sends "None" with an empty previous group.
                                                if (dr.Cells["Server Group Name"].Value == null ||
                                                    dr.Cells["Server Group Name"].Value.ToString().Trim() == "None")
                                                {
                                                    dr.Cells["Server Group Name Hidden"].Value = string.Empty;
                                                }
                                                else
                                                {
                                                    dr.Cells["Server Group Name Hidden"].Value =
                                                        dr.Cells["Server Group Name"].Value.ToString().Trim();
                                                }
                                            }
                                        }
                                        // One commit covers every server junction row of the grid.
                                        objServerAndServerGroupAddOrUpdate.Commit();
                                    }
                                    catch
                                    {
                                        objServerAndServerGroupAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the server and group grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        // The flag's current value selects the filtered or
                                        // unfiltered server and group loader; the flag itself is
                                        // not changed here.
                                        if (bFilteredButton)
                                        {
                                            btnServerAndGroupFiltered_Click(sender, null);
                                        }
                                        else
                                        {
                                            btnServerAndGroup_Click(sender, null);
                                        }
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // Server wildcards use the same AddWildcardFeatureList call as
                                // feature wildcards, but with "Server" as the third argument and
                                // an empty final argument. A row needs both Wildcard and Item
                                // Group filled in to be sent.
                                case "Wildcard Server":
                                    // Setup a database transaction for the AddWildcardServerList update block
                                    var objWildcardServerAddOrUpdate = objSqlConnection.BeginTransaction();
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the input fields are not empty and have values
                                            if (dr.Cells["Wildcard"].Value != null &&
                                                dr.Cells["Wildcard"].Value.ToString().Trim() != string.Empty &&
                                                dr.Cells["Item Group"].Value != null &&
                                                dr.Cells["Item Group"].Value.ToString().Trim() != string.Empty)
                                            {
                                                string strWildcardNameHidden = string.Empty;
                                                string strGroupNameHidden = string.Empty;

                                                if (dr.Cells["Wildcard Hidden"].Value != null)
                                                {
                                                    // Wildcard hidden
                                                    strWildcardNameHidden =
                                                        dr.Cells["Wildcard Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Item Group Hidden"].Value != null)
                                                {
                                                    // Item group hidden
                                                    strGroupNameHidden = dr.Cells["Item Group Hidden"].Value.ToString()
                                                                             .Trim();
                                                }

                                                // Update the wildcard server list
                                                objclsGroupAdminData.AddWildcardFeatureList(db,
                                                                                            objWildcardServerAddOrUpdate,
                                                                                            "Server",
                                                                                            dr.Cells["Wildcard"].Value.
                                                                                                ToString().Trim(),
                                                                                            dr.Cells["Item Group"].
                                                                                                Value.ToString().Trim(),
                                                                                            strGroupNameHidden,
                                                                                            strWildcardNameHidden,
                                                                                            string.Empty);
                                                // The hidden wildcard and group advance only for
                                                // rows that were sent; skipped rows keep their old
                                                // hidden values.
                                                dr.Cells["Wildcard Hidden"].Value = dr.Cells["Wildcard"].Value.ToString().Trim();
                                                dr.Cells["Item Group Hidden"].Value = dr.Cells["Item Group"].Value.ToString().Trim();

                                                
                                            }
                                        }
                                        // A single commit stores every server wildcard row, or
                                        // none of them if any row failed.
                                        objWildcardServerAddOrUpdate.Commit();
                                    }
                                    catch
                                    {
                                        objWildcardServerAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the wildcard server grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        btnWildCardServer_Click(sender, null);
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // The server list tab pairs every selected server with every
                                // selected server group and sends string.Empty as the previous
                                // group. If either selection is empty, the block is skipped
                                // without a transaction and only the list refresh runs.
                                case "tabServerAndGroupList":
                                    // Ensure the list box controls have selected items
                                    if (lBoxServerName.SelectedItems.Count > 0 && lBoxServerGroup.SelectedItems.Count > 0)
                                    {
                                        // Setup a database transaction
                                        var objServerOrServerGroupJunction = objSqlConnection.BeginTransaction();
                                        // One failing pair rolls back every pair, and the exception
                                        // is shown.
                                        try
                                        {
                                           
                                            // Three servers and two groups selected give six
                                            // AddUpdateServerGroupsJunction calls, ordered by
                                            // server and then by group, all inside
                                            // objServerOrServerGroupJunction.
                                            foreach (string strServerName in lBoxServerName.SelectedItems)
                                            {
                                                foreach (string strServerGroupName in lBoxServerGroup.SelectedItems)
                                                {
                                                    // Add or update the junction between the server and the server group.
                                                    objclsGroupAdminData.AddUpdateServerGroupsJunction(db,
                                                                                                       objServerOrServerGroupJunction,
                                                                                                       strServerName,
                                                                                                       strServerGroupName,
                                                                                                       string.Empty);

                                                }
                                            }
                                            // The commit covers every pair, so one failing pair
                                            // leaves none of them written.
                                            objServerOrServerGroupJunction.Commit();

                                        }
                                        catch
                                        {
                                            objServerOrServerGroupJunction.Rollback();
                                            throw;
                                        }

                                       
                                    }

                                    // This runs after every save of this tab that did not fail,
                                    // whatever the selection, with no IsGridReloadAllowed check.
                                    ServerAndServerGroupList();

                                    bNewRowAddCheck = false;
                                    break;

                                #endregion FlexLM

                                #region Group Update UserHost

                                // Add the User records to the Sql database
                                case "User":
                                    // Setup a database transaction for the user insert block


                                    var objUserAddOrUpdate = objSqlConnection.BeginTransaction();
                                    // User rows are sent only when User Name is neither null nor
                                    // blank. The three description cells and the previous name are
                                    // each read with a null test, so an empty description cell is
                                    // sent as an empty string. Unlike the group panels, no licence
                                    // override is read here.
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the User name records are not empty
                                            if (dr.Cells["User Name"].Value != null &&
                                                dr.Cells["User Name"].Value.ToString().Trim() != string.Empty)
                                            {
                                                string strUserDesc1 = string.Empty;
                                                string strUserDesc2 = string.Empty;
                                                string strUserDesc3 = string.Empty;
                                                string strUserNameHidden = string.Empty;
                                                string strUserName = string.Empty;

                                                // The enclosing test has already ruled out a null or
                                                // blank User Name, so this test always passes and
                                                // strUserName always receives the trimmed name.
                                                if (dr.Cells["User Name"].Value != null)
                                                {
                                                    // User name
                                                    strUserName = dr.Cells["User Name"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["User Name Hidden"].Value != null)
                                                {
                                                    // User name hidden
                                                    strUserNameHidden =
                                                        dr.Cells["User Name Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["User Description1"].Value != null)
                                                {
                                                    // User description 1
                                                    strUserDesc1 = dr.Cells["User Description1"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["User Description2"].Value != null)
                                                {
                                                    // User description 2
                                                    strUserDesc2 = dr.Cells["User Description2"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["User Description3"].Value != null)
                                                {
                                                    // User description 3
                                                    strUserDesc3 = dr.Cells["User Description3"].Value.ToString().Trim();
                                                }

                                                // Add the user name records to the database
                                                objclsGroupAdminData.AddUpdateUserName(db, objUserAddOrUpdate,
                                                                                       strUserName,
                                                                                       strUserDesc1,
                                                                                       strUserDesc2,
                                                                                       strUserDesc3,
                                                                                       strUserNameHidden);
                                                // The hidden user name advances before the commit,
                                                // as in the other panels. A later failure is undone
                                                // by the snapshot restore in the outer catch.
                                                dr.Cells["User Name Hidden"].Value =
                                                    dr.Cells["User Name"].Value.ToString().Trim();
                                            }
                                        }
                                        // All user rows are committed together once every row has
                                        // been sent.
                                        objUserAddOrUpdate.Commit();

                                    }
                                    catch
                                    {
                                        objUserAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the user grid
                                    if (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && ((ButtonX) sender).Text != "Delete")
                                    {
                                        // The user grid is reloaded by its own test rather than by
                                        // IsGridReloadAllowed. Only a sender whose ToString text
                                        // is the ButtonX type name and whose Text is not "Delete"
                                        // triggers btnUser_Click. Any other sender, including one
                                        // that is not a ButtonX at all, leaves the grid as it is.
                                        btnUser_Click(sender, null);
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // Add the User Group records to the Sql database
                                case "User Group":
                                    // Setup a database transaction for the InsertUserGroup insert block
                                    var objUserGroupAddOrUpdate = objSqlConnection.BeginTransaction();
                                    // User Group rows need a non-blank name.
                                    // AddUpdateUserGroupName receives the trimmed name, the
                                    // description, the licence override from Convert.ToInt32 and
                                    // the previous name.
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the User group name records are not empty
                                            if (dr.Cells["User Group Name"].Value != null &&
                                                dr.Cells["User Group Name"].Value.ToString().Trim() != string.Empty)
                                            {
                                                string strUserGroupDesc = string.Empty;
                                                string strUserGroupNameHidden = string.Empty;

                                                if (dr.Cells["User Group Name Hidden"].Value != null)
                                                {
                                                    // User group name hidden
                                                    strUserGroupNameHidden =
                                                        dr.Cells["User Group Name Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["User Group Description"].Value != null)
                                                {
                                                    // User group name description
                                                    strUserGroupDesc =
                                                        dr.Cells["User Group Description"].Value.ToString().Trim();
                                                }

                                                // Add the User Group records to the database
                                                objclsGroupAdminData.AddUpdateUserGroupName(db,
                                                                                            objUserGroupAddOrUpdate,
                                                                                            dr.Cells["User Group Name"].
                                                                                                Value.ToString().Trim(),
                                                                                            strUserGroupDesc,
                                                                                            Convert.ToInt32(
                                                                                                dr.Cells[
                                                                                                    "Override Available Licenses"
                                                                                                    ].Value),
                                                                                            strUserGroupNameHidden);

                                                // After this assignment, the next save of the row
                                                // sends the current name as its previous name.
                                                dr.Cells["User Group Name Hidden"].Value =
                                                    dr.Cells["User Group Name"].Value.ToString().Trim();
                                            }
                                        }
                                        // The user group rows are committed in one step; a failure
                                        // on any of them rolls back all of them.
                                        objUserGroupAddOrUpdate.Commit();

                                    }
                                    catch
                                    {
                                        objUserGroupAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the user group grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        btnUserGroup_Click(sender, null);
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // Add the User and User Group records to the Sql database
                                case "User and Group":
                                    
                                    // strUserGroupNameHiddenTemp will hold the previous group from
                                    // User Group Name Hidden. Both variables are reassigned for
                                    // every row.
                                    string strUserGroupNameHiddenTemp = string.Empty;
                                    string strUserGroupNameTemp = string.Empty;

                                    // Setup a database transaction for the user and user group junction update block
                                    var objUserAndUserGroupAddOrUpdate = objSqlConnection.BeginTransaction();
                                    // Each row with a non-null User Name sends its current user
                                    // group (empty when null) and its previous group from the
                                    // hidden cell to AddUpdateUserNameGroupJunction. Only null is
                                    // tested, so a blank user name is sent as an empty string.
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the User name entry is not empty
                                            if (dr.Cells["User Name"].Value != null)
                                            {
                                                if (dr.Cells["User Group Name"].Value == null)
                                                {
                                                    strUserGroupNameTemp = string.Empty;
                                                }
                                                else
                                                {
                                                    strUserGroupNameTemp =
                                                        dr.Cells["User Group Name"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["User Group Name Hidden"].Value == null)
                                                {
                                                    strUserGroupNameHiddenTemp = string.Empty;
                                                }
                                                else
                                                {
                                                    strUserGroupNameHiddenTemp =
                                                        dr.Cells["User Group Name Hidden"].Value.ToString().Trim();
                                                }

                                                // Update the User and User group junction
                                                objclsGroupAdminData.AddUpdateUserNameGroupJunction(db,
                                                                                                    objUserAndUserGroupAddOrUpdate,
                                                                                                    dr.Cells["User Name"]
                                                                                                        .Value.ToString().
                                                                                                        Trim(),
                                                                                                    strUserGroupNameTemp,
                                                                                                    strUserGroupNameHiddenTemp);


                                                // The hidden group follows the same rule as the
                                                // other junction panels: null or "None" stores an
                                                // empty string, and anything else stores the trimmed
                                                // group name.
                                                if (dr.Cells["User Group Name"].Value == null ||
                                                    dr.Cells["User Group Name"].Value.ToString().Trim() == "None")
                                                {
                                                    dr.Cells["User Group Name Hidden"].Value = string.Empty;
                                                }
                                                else
                                                {
                                                    dr.Cells["User Group Name Hidden"].Value =
                                                        dr.Cells["User Group Name"].Value.ToString().Trim();
                                                }
                                            }
                                        }
                                        // One commit covers every user junction row of the grid.
                                        objUserAndUserGroupAddOrUpdate.Commit();
                                    }
                                    catch
                                    {
                                        objUserAndUserGroupAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the user and group grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        if (bFilteredButton)
                                        {
                                            // The flag's value at save time chooses between the
                                            // filtered and unfiltered user and group loaders.
                                            btnUserAndGroupFiltered_Click(sender, null);
                                        }
                                        else
                                        {
                                            btnUserAndGroup_Click(sender, null);
                                        }
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // User wildcards pass "User" as the type. A row needs both
                                // Wildcard and Item Group filled in; otherwise it is skipped and
                                // its hidden cells stay as they were.
                                case "Wildcard User":
                                    // Setup a database transaction for the AddWildcardUserList update block
                                    var objWildcardUserAddOrUpdate = objSqlConnection.BeginTransaction();
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the input fields are not empty and have values
                                            if (dr.Cells["Wildcard"].Value != null &&
                                                dr.Cells["Wildcard"].Value.ToString().Trim() != string.Empty &&
                                                dr.Cells["Item Group"].Value != null &&
                                                dr.Cells["Item Group"].Value.ToString().Trim() != string.Empty)
                                            {
                                                string strWildcardNameHidden = string.Empty;
                                                string strGroupNameHidden = string.Empty;

                                                if (dr.Cells["Wildcard Hidden"].Value != null)
                                                {
                                                    // Wildcard hidden
                                                    strWildcardNameHidden =
                                                        dr.Cells["Wildcard Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Item Group Hidden"].Value != null)
                                                {
                                                    // Item group hidden
                                                    strGroupNameHidden = dr.Cells["Item Group Hidden"].Value.ToString()
                                                                             .Trim();
                                                }

                                                // Update the wildcard User list
                                                objclsGroupAdminData.AddWildcardFeatureList(db,
                                                                                             objWildcardUserAddOrUpdate,
                                                                                             "User",
                                                                                             dr.Cells["Wildcard"].Value.
                                                                                                 ToString().Trim(),
                                                                                             dr.Cells["Item Group"]
                                                                                                 .Value.ToString().Trim(),
                                                                                             strGroupNameHidden,
                                                                                             strWildcardNameHidden,
                                                                                             string.Empty);
                                                // Both hidden cells take the trimmed values just
                                                // sent, so an unchanged row later sends identical
                                                // current and previous values.
                                                dr.Cells["Wildcard Hidden"].Value = dr.Cells["Wildcard"].Value.ToString().Trim();
                                                dr.Cells["Item Group Hidden"].Value = dr.Cells["Item Group"].Value.ToString().Trim();

                                        
                                            }
                                        }
                                        // Every user wildcard row is committed together.
                                        objWildcardUserAddOrUpdate.Commit();
                                    }
                                    catch
                                    {
                                        objWildcardUserAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the wildcard user grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        btnWildCardUser_Click(sender, null);
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // Unlike the feature and server list tabs, this tab begins its
                                // transaction before testing anything. A save with no usable
                                // selection and no options-file rows still begins and commits a
                                // transaction that holds no writes.
                                case "tabUserAndGroupList":
                                    // Setup a database transaction
                                    var objUserOrUserGroupJunction = objSqlConnection.BeginTransaction();
                                    // Any failure in either branch rolls back everything written
                                    // in this transaction, and the exception is shown.
                                    try
                                    {
                                        // Ensure the list box controls for the user and userGroup have selected items
                                        if (ribBarUserName.Enabled && lBoxUserName.SelectedItems.Count > 0 && ribBarUserGroup.Enabled && lBoxUserGroup.SelectedItems.Count > 0)
                                        {

                                            // Go to each list box
                                            foreach (string strUserName in lBoxUserName.SelectedItems)
                                            {
                                                // Every selected user is paired with every selected
                                                // user group, and string.Empty is passed as the
                                                // previous group. Both ribbon bars must be enabled
                                                // for this branch to be taken.
                                                foreach (string strUserGroupName in lBoxUserGroup.SelectedItems)
                                                {
                                                    // Add or update the junction between the user and the user group.
                                                    objclsGroupAdminData.AddUpdateUserNameGroupJunction(db,
                                                                                                        objUserOrUserGroupJunction,
                                                                                                        strUserName,
                                                                                                        strUserGroupName,
                                                                                                        string.Empty);

                                                }
                                            }
                                        }
                                        // Update from OptionsFile
                                        else if (ribBarUserName.Enabled == false && ribBarUserGroup.Enabled == false && gridGroupAdmin.DataRows.Count > 0)
                                        {
                                            // This branch runs only when both ribbon bars are
                                            // disabled and the grid holds rows; with one bar
                                            // enabled and the other disabled, neither branch runs.
                                            // Each row with a non-null User Name goes to
                                            // AddUpdateUserOptionFileData with its group, empty
                                            // when the cell is null. User Group Name Hidden is
                                            // neither read nor updated here.
                                            string strUserGroupTemp = string.Empty;

                                            foreach (DataRow dr in gridGroupAdmin.DataRows)
                                            {
                                                // Ensure the User name entry is not empty
                                                if (dr.Cells["User Name"].Value != null)
                                                {
                                                    if (dr.Cells["User Group Name"].Value == null)
                                                    {
                                                        strUserGroupTemp = string.Empty;
                                                    }
                                                    else
                                                    {
                                                        strUserGroupTemp =
                                                            dr.Cells["User Group Name"].Value.ToString().Trim();
                                                    }


                                                    // Update or add the User Id to the database
                                                    objclsGroupAdminData.AddUpdateUserOptionFileData(db,
                                                                                                     objUserOrUserGroupJunction,
                                                                                                     dr.Cells["User Name"]
                                                                                                         .Value.ToString().
                                                                                                         Trim(),
                                                                                                     strUserGroupTemp);
                                                }
                                            }

                                            // Enable the delete button on save actions for overwriting the current options file
                                           
                                            btnDelete.Enabled = true;
                                            // btnDelete becomes enabled and visible only on this
                                            // options-file path; the selection path leaves it
                                            // unchanged.
                                            btnDelete.Visible = true;
                                        }
                                        // One commit covers whichever branch ran; when neither
                                        // branch ran, it commits an empty transaction.
                                        objUserOrUserGroupJunction.Commit();
                                    }
                                   
                                    catch
                                    {
                                     
                                        // Rolling back undoes both the selection writes and the
                                        // options-file writes of this save, whichever branch
                                        // produced them.
                                        objUserOrUserGroupJunction.Rollback();
                                        throw;
                                    }

                                    // This runs after every save of this tab that was committed,
                                    // even an empty one.
                                    UserListBox();

                                    bNewRowAddCheck = false;
                                    break;

                                 #endregion UserHost

                                #region Update UserHost

                                // Add the Host records to the Sql database
                                case "Host":
                                    // Setup a database transaction for the host insert block
                                    var objHostAddOrUpdate = objSqlConnection.BeginTransaction();
                                    // Host rows need a non-blank Host Name. Unlike the other
                                    // panels, three hidden values travel with each row: the
                                    // previous name, the previous IPv4 and the previous IPv6.
                                    // AddUpdateHostName receives them after the current name, the
                                    // two descriptions, the IPv4 and the IPv6.
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the Host name records are not empty
                                            if (dr.Cells["Host Name"].Value != null &&
                                                dr.Cells["Host Name"].Value.ToString().Trim() != string.Empty)
                                            {
                                                // All eight strings start empty, so any null cell,
                                                // hidden or visible, is sent as an empty string.
                                                string strHostDesc1 = string.Empty;
                                                string strHostDesc2 = string.Empty;
                                                string strHostIpv6 = string.Empty;
                                                string strHostIpv4 = string.Empty;
                                                string strHostNameHidden = string.Empty;
                                                string strHostIpv4Hidden = string.Empty;
                                                string strHostIpv6Hidden = string.Empty;
                                                string strHostName = string.Empty;

                                                // The surrounding test has already excluded a null
                                                // or blank Host Name, so strHostName always receives
                                                // the trimmed name.
                                                if (dr.Cells["Host Name"].Value != null)
                                                {
                                                    // Host name
                                                    strHostName = dr.Cells["Host Name"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Host Name Hidden"].Value != null)
                                                {
                                                    // Host name hidden
                                                    strHostNameHidden = dr.Cells["Host Name Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Host Description1"].Value != null)
                                                {
                                                    // Host  description 1
                                                    strHostDesc1 = dr.Cells["Host Description1"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Host Description2"].Value != null)
                                                {
                                                    // Host description 2
                                                    strHostDesc2 = dr.Cells["Host Description2"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Host IPv4 Hidden"].Value != null)
                                                {
                                                    // Host IPv4 hidden
                                                    strHostIpv4Hidden = dr.Cells["Host IPv4 Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Host IPv4"].Value != null)
                                                {
                                                    // Host IPv4
                                                    strHostIpv4 = dr.Cells["Host IPv4"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Host IPv6 Hidden"].Value != null)
                                                {
                                                    // Host IPv6 hidden
                                                    strHostIpv6Hidden = dr.Cells["Host IPv6 Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Host IPv6"].Value != null)
                                                {
                                                    // Host IPv6
                                                    strHostIpv6 = dr.Cells["Host IPv6"].Value.ToString().Trim();
                                                }

                                                // Add the host name records to the database
                                                objclsGroupAdminData.AddUpdateHostName(db,
                                                                                       objHostAddOrUpdate,
                                                                                       strHostName,
                                                                                       strHostDesc1,
                                                                                       strHostDesc2,
                                                                                       strHostIpv4,
                                                                                       strHostIpv6,
                                                                                       strHostNameHidden,
                                                                                       strHostIpv4Hidden,
                                                                                       strHostIpv6Hidden);

                                                dr.Cells["Host Name Hidden"].Value =
                                                    dr.Cells["Host Name"].Value.ToString().Trim();
                                                // The address hidden cells take the trimmed strings
                                                // already read rather than the cell values, so a
                                                // null IPv4 or IPv6 cell leaves an empty string in
                                                // its hidden cell. Example: an IPv4 cell emptied
                                                // after holding "old" sends an empty IPv4 with
                                                // previous "old", and the hidden cell then holds an
                                                // empty string.
                                                dr.Cells["Host IPv4 Hidden"].Value = strHostIpv4;
                                                dr.Cells["Host IPv6 Hidden"].Value = strHostIpv6;
                                            }
                                        }

                                        // The commit is reached only when every host row, with its
                                        // three hidden values, has been sent.
                                        objHostAddOrUpdate.Commit();
                                    }

                                    catch
                                    {
                                        objHostAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the host grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        // The host grid is reloaded only when IsGridReloadAllowed
                                        // accepts the sender.
                                        btnHost_Click(sender, null);
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // Add the host Group records to the Sql database

                                case "Host Group":
                                    // Setup a database transaction for the host group insert block
                                    var objHostGroupAddOrUpdate = objSqlConnection.BeginTransaction();
                                    // Host Group rows go to AddUpdateUserHostGroupName with the
                                    // trimmed name, the description, the Convert.ToInt32 licence
                                    // override and the previous name. Rows with a null or blank
                                    // name are skipped.
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the host group name records are not empty
                                            if (dr.Cells["Host Group Name"].Value != null &&
                                                dr.Cells["Host Group Name"].Value.ToString().Trim() != string.Empty)
                                            {
                                                string strHostGroupDesc = string.Empty;
                                                string strHostGroupNameHidden = string.Empty;

                                                if (dr.Cells["Host Group Name Hidden"].Value != null)
                                                {
                                                    // Host group name hidden
                                                    strHostGroupNameHidden =
                                                        dr.Cells["Host Group Name Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Host Group Description"].Value != null)
                                                {
                                                    // Host group name description
                                                    strHostGroupDesc =
                                                        dr.Cells["Host Group Description"].Value.ToString().Trim();
                                                }

                                                // Add the Host Group records to the database
                                                objclsGroupAdminData.AddUpdateUserHostGroupName(db,
                                                                                                objHostGroupAddOrUpdate,
                                                                                                dr.Cells["Host Group Name"]
                                                                                                    .Value.ToString().Trim
                                                                                                    (),
                                                                                                strHostGroupDesc,
                                                                                                Convert.ToInt32(
                                                                                                    dr.Cells[
                                                                                                        "Override Available Licenses"
                                                                                                        ].Value),
                                                                                                strHostGroupNameHidden);
                                                // The hidden group name moves to the name just sent,
                                                // before the commit, and is restored from the
                                                // snapshot if the save later fails.
                                                dr.Cells["Host Group Name Hidden"].Value = dr.Cells["Host Group Name"].Value.ToString().Trim();
                                            }
                                        }
                                        // All host group rows are committed together.
                                        objHostGroupAddOrUpdate.Commit();
                                    
                                    }

                                    catch
                                    {
                                        objHostGroupAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the host group grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        btnHostGroup_Click(sender, null);
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // Add the Host and Host Group records to the Sql database
                                case "Host and Group":
                                    // strHostGroupNameHiddenTemp will hold the previous host group
                                    // from Host Group Name Hidden. Both variables are reassigned
                                    // for every row.
                                    string strHostGroupNameTemp = string.Empty;
                                    string strHostGroupNameHiddenTemp = string.Empty;

                                    // Setup a database transaction for the host and host group junction update block
                                    var objHostAndHostGroupAddOrUpdate = objSqlConnection.BeginTransaction();
                                    // Each row with a non-null Host Name calls
                                    // AddUpdateUserNameHostGroupJunction with the host, its
                                    // current group (empty when null) and the group held in Host
                                    // Group Name Hidden.
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the Host name entry is not empty
                                            if (dr.Cells["Host Name"].Value != null)
                                            {
                                                if (dr.Cells["Host Group Name"].Value == null)
                                                {
                                                    strHostGroupNameTemp = string.Empty;
                                                }
                                                else
                                                {
                                                    strHostGroupNameTemp =
                                                        dr.Cells["Host Group Name"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Host Group Name Hidden"].Value == null)
                                                {
                                                    strHostGroupNameHiddenTemp = string.Empty;
                                                }
                                                else
                                                {
                                                    strHostGroupNameHiddenTemp =
                                                        dr.Cells["Host Group Name Hidden"].Value.ToString().Trim();
                                                }

                                                // Update the Host and Host group junction
                                                objclsGroupAdminData.AddUpdateUserNameHostGroupJunction(db,
                                                                                                        objHostAndHostGroupAddOrUpdate,
                                                                                                        dr.Cells["Host Name"
                                                                                                            ].Value.ToString
                                                                                                            ().Trim(),
                                                                                                        strHostGroupNameTemp,
                                                                                                        strHostGroupNameHiddenTemp);


                                                // Example: a host moved from "G1" to "G2" sends "G2"
                                                // with previous group "G1" and then stores "G2" as
                                                // hidden. Moving it later to "None" sends "None"
                                                // with previous "G2" and stores an empty string.
                                                if (dr.Cells["Host Group Name"].Value == null ||
                                                    dr.Cells["Host Group Name"].Value.ToString().Trim() == "None")
                                                {
                                                    dr.Cells["Host Group Name Hidden"].Value = string.Empty;
                                                }
                                                else
                                                {
                                                    dr.Cells["Host Group Name Hidden"].Value =
                                                        dr.Cells["Host Group Name"].Value.ToString().Trim();
                                                }
                                            }
                                        }
                                        // One commit covers every host junction row of the grid.
                                        objHostAndHostGroupAddOrUpdate.Commit();
                                    }
                                    catch
                                    {
                                        objHostAndHostGroupAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the host and group grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        // bFilteredButton chooses the filtered or unfiltered host
                                        // and group loader; its value is not changed here.
                                        if (bFilteredButton)
                                        {
                                            btnHostAndGroupFiltered_Click(sender, null);
                                        }
                                        else
                                        {
                                            btnHostAndGroup_Click(sender, null);
                                        }
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // Add the wildcard host records to the Sql database
                                case "Wildcard Host":
                                    // Setup a database transaction for the AddWildcardHostList update block
                                    var objWildcardHostAddOrUpdate = objSqlConnection.BeginTransaction();
                                    // Host wildcards are the only ones whose type comes from the
                                    // row. The Item Type cell, defaulting to "Host", replaces the
                                    // fixed type, and the previous type fills the final argument
                                    // that the other wildcard cases leave empty.
                                    try
                                    {
                                        foreach (DataRow dr in gridGroupAdmin.DataRows)
                                        {
                                            // Ensure the input fields are not empty and have values
                                            if (dr.Cells["Wildcard"].Value != null &&
                                                dr.Cells["Wildcard"].Value.ToString().Trim() != string.Empty &&
                                                dr.Cells["Item Group"].Value != null &&
                                                dr.Cells["Item Group"].Value.ToString().Trim() != string.Empty)
                                            {
                                                string strWildcardNameHidden = string.Empty;
                                                string strGroupNameHidden = string.Empty;

                                                string strWildcardItemType; //Host or host group.
                                                string strWildcardItemType_Hidden;

                                                if (dr.Cells["Wildcard Hidden"].Value != null)
                                                {
                                                    // Wildcard hidden
                                                    strWildcardNameHidden =
                                                        dr.Cells["Wildcard Hidden"].Value.ToString().Trim();
                                                }

                                                if (dr.Cells["Item Group Hidden"].Value != null)
                                                {
                                                    // Item group hidden
                                                    strGroupNameHidden = dr.Cells["Item Group Hidden"].Value.ToString()
                                                                             .Trim();
                                                }

                                                // The cast (string) requires the Item Type cell to
                                                // hold a string or null. Null falls back to "Host"
                                                // through ??, and any other object type throws
                                                // InvalidCastException, which rolls back the save.
                                                // The previous type falls back to the current type
                                                // when its hidden cell is null, so a new row with no
                                                // Item Type sends "Host" as both the type and the
                                                // previous type.
                                                strWildcardItemType = (string) dr.Cells["Item Type"].Value ?? "Host";
                                                strWildcardItemType_Hidden = (string) dr.Cells["Item Type Hidden"].Value ??
                                                                             strWildcardItemType;

                                                // Update the wildcard host list
                                                objclsGroupAdminData.AddWildcardFeatureList(db,
                                                                                            objWildcardHostAddOrUpdate,
                                                                                            strWildcardItemType,
                                                                                            dr.Cells["Wildcard"].Value.
                                                                                                ToString().Trim(),
                                                                                            dr.Cells["Item Group"].
                                                                                                Value.ToString().Trim(),
                                                                                            strGroupNameHidden,
                                                                                            strWildcardNameHidden,
                                                                                            strWildcardItemType_Hidden);
                                                dr.Cells["Wildcard Hidden"].Value = dr.Cells["Wildcard"].Value.ToString().Trim();
                                                dr.Cells["Item Group Hidden"].Value = dr.Cells["Item Group"].Value.ToString().Trim();
                                                // Item Type Hidden is set to the type that was sent,
                                                // including the "Host" default, so the next save of
                                                // an unchanged row sends the same value as both the
                                                // current and the previous type.
                                                dr.Cells["Item Type Hidden"].Value = strWildcardItemType;
                                            }
                                        }
                                        // Every host wildcard row is committed at once, or none if
                                        // any row or the commit failed.
                                        objWildcardHostAddOrUpdate.Commit();
                                    }
                                    catch
                                    {
                                        objWildcardHostAddOrUpdate.Rollback();
                                        throw;
                                    }

                                    // Reload the wildcard host grid
                                    if (IsGridReloadAllowed(sender))
                                    {
                                        btnWildCardHost_Click(sender, null);
                                    }

                                    bNewRowAddCheck = false;
                                    break;

                                // Like the user list tab, the host list tab begins its transaction
                                // before deciding which branch applies. A save that matches
                                // neither branch commits an empty transaction and still refreshes
                                // the host list.
                                case "tabHostAndGroupList":
                                    // Setup a database transaction
                                    var objHostOrHostGroupJunction = objSqlConnection.BeginTransaction();
                                    // Any failure in either branch rolls back everything in this
                                    // transaction, and the exception is shown.
                                    try
                                    {
                                        // Ensure the list box controls for the host and host group have selected items
                                        if (ribBarHostName.Enabled && lBoxHostName.SelectedItems.Count > 0 && ribBarHostGroup.Enabled && lBoxHostGroup.SelectedItems.Count > 0)
                                        {

                                            // Go to each list box
                                            foreach (string strHostName in lBoxHostName.SelectedItems)
                                            {
                                                // Every selected host is paired with every selected
                                                // host group. Two hosts and two groups give four
                                                // AddUpdateUserNameHostGroupJunction calls, each
                                                // with an empty previous group.
                                                foreach (string strHostGroupName in lBoxHostGroup.SelectedItems)
                                                {
                                                    // Add or update the junction between the host and the host group.
                                                    objclsGroupAdminData.AddUpdateUserNameHostGroupJunction(db,
                                                                                                      objHostOrHostGroupJunction,
                                                                                                      strHostName,
                                                                                                      strHostGroupName,
                                                                                                      string.Empty);

                                                }
                                            }
                                        }
                                        // Update from OptionsFile
                                        else if (ribBarHostName.Enabled == false && ribBarHostGroup.Enabled == false && gridGroupAdmin.DataRows.Count > 0)
                                        {
                                            // Options-file branch: it needs both ribbon bars
                                            // disabled and at least one grid row. Rows with a null
                                            // Host Name are skipped. The others go to
                                            // AddUpdateHostOptionFileData with the trimmed host
                                            // name and the group, empty when null. Host Group Name
                                            // Hidden is neither read nor updated here.
                                            string strHostGroupTemp = string.Empty;

                                            foreach (DataRow dr in gridGroupAdmin.DataRows)
                                            {
                                                // Ensure the Host name entry is not empty
                                                if (dr.Cells["Host Name"].Value != null)
                                                {
                                                    if (dr.Cells["Host Group Name"].Value == null)
                                                    {
                                                        strHostGroupTemp = string.Empty;
                                                    }
                                                    else
                                                    {
                                                        strHostGroupTemp =
                                                            dr.Cells["Host Group Name"].Value.ToString().Trim();
                                                    }

                                                    // Update or add the Host Name to the database
                                                    objclsGroupAdminData.AddUpdateHostOptionFileData(db,
                                                                                                     objHostOrHostGroupJunction, dr.Cells["Host Name"].Value.ToString().Trim(), strHostGroupTemp);
                                                }
                                            }

                                            // Enable the delete button for overwriting the current options file
                                            btnDelete.Enabled = true;
                                            // btnDelete is enabled and made visible only after all
                                            // options-file rows have been sent without an
                                            // exception.
                                            btnDelete.Visible = true;
                                        }
                                        // One commit covers whichever branch ran, including the
                                        // case where no write was made.
                                        objHostOrHostGroupJunction.Commit();
                                    }
                                    catch
                                    {
                                        objHostOrHostGroupJunction.Rollback();
                                        throw;
                                    }

                                    // This runs after every save of this tab that did not fail.
                                    HostListBox();

                                    bNewRowAddCheck = false;
                                    break;

                                #endregion UpdateUserHost
                            }
                        }

                        // Toggle the form to a normal mode.
                        Cursor.Current = Cursors.Default;
                    }
                    else
                    {
                        // This message appears only when the panel gate passed but the grid has no
                        // rows. That includes the list-box tabs, whose selections are then not
                        // saved.
                        DevComponents.DotNetBar.MessageBoxEx.Show(this, "There is no data for save.",
                                                                  "FENROTOR Group Admin",
                                                                  MessageBoxButtons.OK,
                                                                  MessageBoxIcon.Information);
                    }
                }
            }
            catch (Exception exp)
            {
                // This reports any exception not caught by a case's own handler, such as a failure
                // creating the database object or opening the connection. Failures inside a case's
                // transaction are rolled back there and then shown here.
                foreach (var hidden in hiddenValues)
                    hidden.Key.Value = hidden.Value;
                // Only exp.Message is shown, with an Information icon. The exception is not passed
                // on, so the click handler returns normally after the hidden cells are restored.
                DevComponents.DotNetBar.MessageBoxEx.Show(this, exp.Message, "FENROTOR Group Admin",
                                                          MessageBoxButtons.OK,
                                                          MessageBoxIcon.Information);
            }
        }

        /// <summary>
        ///     Checks whether the grid of the current panel may be reloaded after a save.
        ///     Saves started from the options file or by the delete button do not reload the grid.
        /// </summary>
        /// <param name="sender"></param>
        /// <returns></returns>
        private static bool IsGridReloadAllowed(object sender)
        {
            // The result depends only on sender.ToString(). "Read from Options File" gives false.
            // A sender whose text is the ButtonX type name gives true unless its Text is "Delete".
            // Any other sender gives true. The repeated ButtonX comparison is true whenever it is
            // reached, so it does not change the outcome. A null sender throws
            // NullReferenceException, which btnSave_Click reports through its outer catch.
            return sender.ToString() != "Read from Options File" &&
                   (sender.ToString() != "DevComponents.DotNetBar.ButtonX" ||
                    (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && ((ButtonX) sender).Text != "Delete"));
        }

        #endregion
    }
}
