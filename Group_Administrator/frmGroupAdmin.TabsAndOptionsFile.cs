/*
 * Handles the group administration form's ribbon tabs, grid column sizing, leaving the form and
 * importing groups from an .OPT options file. Changing tabs or importing first goes through
 * DoYouWantToSave, which commits pending grid edits and offers to save. After that the tab handler
 * resets the shared flags and controls and fills the list boxes for the chosen tab. Several
 * members coordinate through shared form fields. bNewRowAddCheck marks rows the user added and is
 * what triggers the save prompt. bNewRowByCode stops rows added by code from setting that mark.
 * strCurrentItem must be non-empty for the save prompt to run at all. The options-file import
 * parses GROUP, USER_GROUP and HOST_GROUP entries and adds grid rows according to the panel
 * caption and the grid's first column title.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using Xceed.UI;
using Microsoft.Win32;
using Xceed.Grid;
using System.IO;

namespace Group_Administrator
{
    public partial class frmGroupAdmin : DevComponents.DotNetBar.Office2007RibbonForm
    {
        /// <summary>
        /// While closing try to call the RowEndEdit Method for the last Selected DataRow
        /// after that when user changes the ribbon tabs do the same procedure
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>

        private void DoYouWantToSave(object sender, EventArgs e)
        {
            // An insertion row still being edited is committed first, so its values count as
            // pending changes; any error from committing it is swallowed and the method continues.
            Row row = gridGroupAdmin.CurrentRow;
            if (row is InsertionRow && ((CellRow)row).IsBeingEdited)
            {
                try
                {
                    ((CellRow)row).EndEdit();
                }
                catch
                {

                }
            }
            // The remaining steps run only when the grid has data rows and strCurrentItem holds a
            // value. The tab handler clears strCurrentItem after calling this method, so nothing
            // is prompted again until strCurrentItem is set once more.
            try
            {
                if (gridGroupAdmin.DataRows.Count > 0 && strCurrentItem != string.Empty)
                {
                    ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).EndEdit();
                    // The last data row's edit is ended and the grid's initialization is closed.
                    // Rows added by InitializingNewDataRow and the import code go through
                    // BeginInit and EndInit, and this step does the same.
                    gridGroupAdmin.EndInit();
                    // The current cell is moved within the first data row to whichever of cells 0
                    // and 1 it is not already on. This makes the grid leave the cell it was in, so
                    // any edit still open there is closed before the prompt.
                    if (gridGroupAdmin.CurrentCell == ((CellRow)gridGroupAdmin.DataRows[0]).Cells[0])
                        gridGroupAdmin.CurrentCell = ((CellRow)gridGroupAdmin.DataRows[0]).Cells[1];
                    else
                        gridGroupAdmin.CurrentCell = ((CellRow)gridGroupAdmin.DataRows[0]).Cells[0];
                    // The prompt appears only after gridGroupAdmin_InitializingNewDataRow has
                    // flagged a row added by the user. This method leaves the flag set, and the
                    // tab handler clears it afterwards.
                    if (bNewRowAddCheck == true)
                    {
                        // Defaults to No, so if neither message box were shown the save would be
                        // skipped.
                        DialogResult dRes = DialogResult.No;
                        // The wording about saving first is used only when the sender's string
                        // form matches the ButtonX type name and its Text is "Delete"; every other
                        // caller gets the plain save question.
                        if (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && ((sender as DevComponents.DotNetBar.ButtonX).Text == "Delete"))
                            dRes = MessageBoxEx.Show(this, "Do you want to save pending changes to the database first?", "JTB Group Admin", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
                        else
                            dRes = MessageBoxEx.Show(this, "Do you want to save the changes?", "JTB Group Admin", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
                        // Only an explicit Yes saves. Answering No keeps the grid as it is and
                        // does not discard the pending rows.
                        if (dRes == System.Windows.Forms.DialogResult.Yes)
                        {
                            // The original sender and arguments are passed on unchanged to the
                            // save handler.
                            btnSave_Click(sender, e);
                        }
                    }
                }
            }
            catch (Exception err)
            {
                // Errors from ending edits, moving the current cell or saving are shown to the
                // user rather than thrown to the caller.
                MessageBoxEx.Show(this, err.Message, "JTB Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Closes the application from the Exit button.
        /// </summary>
        private void btnExit_Click(object sender, EventArgs e)
        {
            // The flag is set before Application.Exit because Exit raises the open forms' closing
            // events before it returns, so those handlers can already read it.
            bExitClick = true;
            try
            {
                Application.Exit();
            }
            catch (Exception)
            {
                // If Application.Exit throws, ExitThread ends the message loop on the current
                // thread instead.
                Application.ExitThread();
            }
        }

        /// <summary>
        /// Shares the grid width among the visible columns whenever the grid is resized.
        /// </summary>
        private void gridGroupAdmin_Resize(object sender, EventArgs e)
        {
            try
            {
                if (gridGroupAdmin.Columns != null && gridGroupAdmin.Columns.Count > 0)
                {
                    // WidthChanged handlers are detached first so the widths assigned below do not
                    // start column_WidthChangedGrid for every column. Removing with a new delegate
                    // works because delegates on the same method and target compare equal.
                    foreach (Column col in gridGroupAdmin.Columns)
                        col.WidthChanged -= new EventHandler(column_WidthChangedGrid);
                    // 34 pixels are held back from the grid width before dividing it among the
                    // columns.
                    int gridWidth = gridGroupAdmin.Size.Width;
                    gridWidth = gridWidth - 34;
                    int width = 0;
                    // Integer division truncates, so any remainder
                    // stays unused. For example, (834 - 34) / 3 = 266 for a 5-column grid whose
                    // last column is hidden. With the last column visible, every column counts.
                    // Otherwise the divisor depends only on the column count: 5 gives Count - 2, 6
                    // or 8 gives Count - 3, and any other count gives Count - 1.
                    if (gridGroupAdmin.Columns[gridGroupAdmin.Columns.Count - 1].Visible == true)
                        width = gridWidth / gridGroupAdmin.Columns.Count;
                    else if (gridGroupAdmin.Columns.Count == 5)
                        width = gridWidth / (gridGroupAdmin.Columns.Count - 2);
                    else if (gridGroupAdmin.Columns.Count == 6 || gridGroupAdmin.Columns.Count == 8)
                        width = gridWidth / (gridGroupAdmin.Columns.Count - 3);
                    else
                        width = gridWidth / (gridGroupAdmin.Columns.Count - 1);
                    // Hidden columns keep their width; only visible columns get the computed
                    // share.
                    foreach (Column col in gridGroupAdmin.Columns)
                    {
                        // A single column that is hidden makes the divisor Count - 1 equal to
                        // zero. The resulting exception is shown by the catch below and no widths
                        // change.
                        if (col.Visible == true)
                            col.Width = width;
                    }
                    // Handlers are reattached only after all widths are set, so later manual
                    // resizes are handled again.
                    foreach (Column col in gridGroupAdmin.Columns)
                        col.WidthChanged += new EventHandler(column_WidthChangedGrid);
                }
            }
            catch (Exception err)
            {
                MessageBoxEx.Show(this, err.Message, "JTB Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Runs after a user resizes a column: the resized column keeps its new width and the rest
        /// of the usable width is split evenly among the other visible columns.
        /// </summary>
        private void column_WidthChangedGrid(object sender, EventArgs e)
        {
            try
            {
                // The sender is the column whose width changed; it is excluded from both the width
                // pool and the reassignment.
                Column col = (Column)sender;
                if (gridGroupAdmin.Columns != null && gridGroupAdmin.Columns.Count > 0)
                {
                    // Detaching first stops the width changes below from calling this handler
                    // again for every column.
                    foreach (Column col1 in gridGroupAdmin.Columns)
                        col1.WidthChanged -= new EventHandler(column_WidthChangedGrid);
                    int gridWidth = gridGroupAdmin.Size.Width;
                    gridWidth = gridWidth - 34;
                    // The resized column's width comes out of the pool, so each divisor is one
                    // less than the matching one in the resize handler. For example, with an
                    // 834-pixel grid, 4 columns with the last visible and the resized column at
                    // 200, the others get (834 - 34 - 200) / 3 = 200 each.
                    gridWidth = gridWidth - col.Width;
                    int width = 0;
                    // With 5 columns and the last hidden, the same numbers give (600) / 2 = 300
                    // for each remaining visible column.
                    if (gridGroupAdmin.Columns[gridGroupAdmin.Columns.Count - 1].Visible == true) 
                        width = gridWidth / (gridGroupAdmin.Columns.Count - 1);
                    // If the gridGroupAdmin does not contain all the columns but some of the columns then below else if blocks are used
                    else if (gridGroupAdmin.Columns.Count == 5)
                        width = gridWidth / (gridGroupAdmin.Columns.Count - 3);
                    else if (gridGroupAdmin.Columns.Count == 6 || gridGroupAdmin.Columns.Count == 8)
                        width = gridWidth / (gridGroupAdmin.Columns.Count - 4);
                    else
                        width = gridWidth / (gridGroupAdmin.Columns.Count - 2);
                    // Comparing by Index keeps the user's chosen width on the resized column.
                    foreach (Column col1 in gridGroupAdmin.Columns)
                    {
                        if (col1.Index != col.Index && col1.Visible == true)
                            col1.Width = width;
                    }
                    // Reattached so the next manual resize is handled again.
                    foreach (Column col1 in gridGroupAdmin.Columns)
                        col1.WidthChanged += new EventHandler(column_WidthChangedGrid);
                }
            }
            catch (Exception err)
            {
                MessageBoxEx.Show(this, err.Message, "JTB Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        #region Read From The OptionsFile

        /// <summary>
        /// Runs when the ribbon tab changes. It resets the editing state and fills the list boxes
        /// that belong to the newly selected tab.
        /// </summary>
        private void ribbonControl1_SelectedRibbonTabChanged(object sender, EventArgs e)
        {
            try
            {
                // A null EventArgs skips the save prompt, so code can call this handler to refresh
                // a tab without asking about pending changes.
                if (e != null)
                {
                    DoYouWantToSave(sender, e);
                }
                // The reset must follow DoYouWantToSave, which still needs bNewRowAddCheck and
                // strCurrentItem as they were before the switch.
                UncheckAllButtons();
                // Both row flags start cleared on each tab, so rows added on the previous tab
                // cannot cause a prompt here.
                bNewRowAddCheck = false;
                bNewRowByCode = false;
                // The grid is hidden and saving and deleting are disabled until an item is chosen
                // on the new tab.
                gridGroupAdmin.Visible = false;
                grpPanelAdministrator.Enabled = false;
                btnSave.Enabled = false;
                btnDelete.Enabled = false;
                // Clearing the current item keeps DoYouWantToSave from acting until a new item is
                // selected.
                strCurrentItem = string.Empty;
                // Sets the data row template height to 20 pixels before any rows are created for
                // the new tab.
                gridGroupAdmin.DataRowTemplate.Height = 20;
                // The caption starts as the tab's own text. The four known tabs overwrite it
                // below, and any other tab keeps it. The import handler chooses its parsing path
                // from this caption.
                grpPanelAdministrator.Text = ribbonControl1.SelectedRibbonTabItem.Text;
                // Both options-file import buttons start disabled on every tab change.
                btnUserReadFromOptionFile.Enabled = false;
                btnHostReadFromOptionFile.Enabled = false;
                // Tabs are told apart by the ribbon item's Name, not by its displayed text.
                if (ribbonControl1.SelectedRibbonTabItem.Name == "tabFeatureAndGroup")
                {
                    grpPanelAdministrator.Text = "Feature and Group List";
                    // The list boxes are cleared before they are refilled, so returning to a tab
                    // does not duplicate items.
                    lBoxFeatureName.Items.Clear();
                    lBoxFeatureGroup.Items.Clear();
                    // A fresh data object is created for each refill, and the list queries below
                    // read only the first table of each returned DataSet.
                    objclsGroupAdminData = new clsGroupAdminData();
                    DataSet dsAppName = objclsGroupAdminData.GetAppNameList();
                    // An empty table leaves the list box empty; each row's AppName value is added
                    // in table order.
                    if (dsAppName.Tables[0].Rows.Count > 0)
                    {
                        foreach (System.Data.DataRow dr in dsAppName.Tables[0].Rows)
                        {
                            lBoxFeatureName.Items.Add(dr["AppName"]);
                        }
                    }
                    // Feature groups are loaded the same way from the AppGroupName column of the
                    // group list.
                    DataSet dsAppGroupName = objclsGroupAdminData.GetAppGroupList();
                    if (dsAppGroupName.Tables[0].Rows.Count > 0)
                    {
                        foreach (System.Data.DataRow dr1 in dsAppGroupName.Tables[0].Rows)
                        {
                            lBoxFeatureGroup.Items.Add(dr1["AppGroupName"]);
                        }
                    }
                    // Called only after both feature list boxes have been filled.
                    FeatureAndFeatureGroupList();
                } //feature and group list
                else if (ribbonControl1.SelectedRibbonTabItem.Name == "tabServerAndGroupList")
                {
                    // Mirrors the feature tab, using ServerName and ServerGroupName as the
                    // columns.
                    grpPanelAdministrator.Text = "Server and Group List";
                    lBoxServerName.Items.Clear();
                    lBoxServerGroup.Items.Clear();
                    // Again a new data object is created before querying the server lists.
                    objclsGroupAdminData = new clsGroupAdminData();
                    DataSet dsServerName = objclsGroupAdminData.GetServerNameList();
                    if (dsServerName.Tables[0].Rows.Count > 0)
                    {
                        foreach (System.Data.DataRow dr in dsServerName.Tables[0].Rows)
                        {
                            lBoxServerName.Items.Add(dr["ServerName"]);
                        }
                    }
                    DataSet dsServerGroupName = objclsGroupAdminData.GetServerGroupList();
                    if (dsServerGroupName.Tables[0].Rows.Count > 0)
                    {
                        foreach (System.Data.DataRow dr1 in dsServerGroupName.Tables[0].Rows)
                        {
                            lBoxServerGroup.Items.Add(dr1["ServerGroupName"]);
                        }
                    }
                    // Called only after both server list boxes have been filled.
                    ServerAndServerGroupList();                    
                } // Server and group list
                else if (ribbonControl1.SelectedRibbonTabItem.Name == "tabUserAndGroupList")
                {
                    // The user and host tabs set their caption and then delegate to their own
                    // list-filling methods.
                    grpPanelAdministrator.Text = "User and Group List";
                    UserListBox();                    
                } // User and group list
                else if (ribbonControl1.SelectedRibbonTabItem.Name == "tabHostAndGroupList")
                {
                    grpPanelAdministrator.Text = "Host and Group List";
                    HostListBox();
                } // Host and group list
            }
            catch (Exception err)
            {
                MessageBoxEx.Show(this, err.Message, "JTB Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Imports user or host groups from a chosen .OPT file into the grid. The branch taken
        /// depends on the panel caption, which is "User", "Host" or one of the combined list
        /// captions.
        /// </summary>
        private void btnHostReadFromOptionFile_Click(object sender, EventArgs e)
        {
            // Pending edits are offered for saving before the import, which may clear the grid.
            DoYouWantToSave(sender, e);
            try
            {
                // Collects all lines first, then parses them by index, so a continued entry can
                // consume the lines that follow it.
                OpenFileDialog loFileDialog = new OpenFileDialog();
                string strOptFilePath = string.Empty, strLine = string.Empty;
                ArrayList loLines = new ArrayList();
                string[] strArrCols;

                int i = 0;
                try
                {
                    loFileDialog.DereferenceLinks = true;
                    loFileDialog.Filter = "OPT files|*.OPT";
                    // The dialog opens with an empty file name, because strOptFilePath is still
                    // empty at this point.
                    loFileDialog.FileName = strOptFilePath;
                    DialogResult retVal = loFileDialog.ShowDialog();
                    // Cancelling the dialog skips the import and changes nothing.
                    if (retVal.Equals(DialogResult.OK))
                    {
                        Cursor.Current = Cursors.WaitCursor;
                        // Set before any rows are added, so gridGroupAdmin_InitializingNewDataRow
                        // does not mark imported rows as user additions.
                        bNewRowByCode = true;
                        if (loFileDialog.FileName != string.Empty)
                        {
                            strOptFilePath = loFileDialog.FileName;
                            // The whole file is read into loLines one line at a time until
                            // ReadLine returns null.
                            StreamReader loReaderLine = new StreamReader(strOptFilePath);
                            strLine = "";
                            while (strLine != null)
                            {
                                strLine = loReaderLine.ReadLine();
                                if (strLine != null)
                                    loLines.Add(strLine);
                            }
                            loReaderLine.Close();
                            // An empty file adds nothing and leaves the grid as it is.
                            if (loLines.Count > 0)
                            {
                                // In the combined list views the grid is replaced rather than
                                // extended. Name and group ribbon bars and Delete are disabled
                                // while it holds imported rows.
                                if (grpPanelAdministrator.Text == "User and Group List")
                                {
                                    ribBarUserName.Enabled = false;
                                    ribBarUserGroup.Enabled = false;
                                    btnDelete.Enabled = false;
                                    gridGroupAdmin.DataRows.Clear();
                                }
                                else if (grpPanelAdministrator.Text == "Host and Group List")
                                {
                                    ribBarHostName.Enabled = false;
                                    ribBarHostGroup.Enabled = false;
                                    btnDelete.Enabled = false;
                                    gridGroupAdmin.DataRows.Clear();
                                }
                                // The loop index is advanced inside the loop when a continued
                                // entry is joined, so the lines it consumed are not parsed again.
                                for (i = 0; i < loLines.Count; i++)
                                {
                                    // Captions that match neither the user nor the host branches
                                    // ignore every line.
                                    if (grpPanelAdministrator.Text == "User" || grpPanelAdministrator.Text == "User and Group List")
                                    {
                                        //Here if the User Group Name column or User Name & User Group Name added to grid then if we read the USER_GROUP strings separately and updating into grid then error message will be raised.
                                        // In the above case we have to concat the 2 GROUP strings and then Updated that one into grid. 
                                        strLine = loLines[i].ToString();
                                        // The prefix must be followed by a space, so "GROUP" or
                                        // "USER_GROUP" with nothing after it is skipped. Both
                                        // GROUP and USER_GROUP lines are read as user groups.
                                        if ((strLine.Trim() != string.Empty) && ((strLine.Length >= 6 && strLine.Substring(0, 6) == "GROUP ") || (strLine.Length >= 11 && strLine.Substring(0, 11) == "USER_GROUP ")))
                                        {
                                            // A line containing " \" continues onto the following
                                            // lines. Every following line that contains a
                                            // backslash is appended, and the first line without
                                            // one ends the entry and is appended too, unless the
                                            // file ends first. For example,
                                            // "USER_GROUP g1 a \" followed by "b c" becomes
                                            // "USER_GROUP g1 a  b c". Backslashes are stripped at
                                            // each step, and quotes are stripped only when lines
                                            // were joined.
                                            if (strLine.Contains(" \\")) // when we have GROUP string(s) in the next line(s) 
                                            {
                                                // Only the first line needs " \" with a leading
                                                // space to start a continuation. Following lines
                                                // need only a backslash somewhere in them to keep
                                                // going.
                                                string strnew = strLine;                                                
                                                strnew = strnew.Replace("\\", "");
                                                // When the loop stops, i points at the terminating
                                                // line that was just appended. The for loop's own
                                                // increment then moves past it.
                                                i++;
                                                while (i < loLines.Count && loLines[i].ToString().Contains("\\"))
                                                {
                                                    strnew = strnew + " " + loLines[i].ToString();
                                                    strnew = strnew.Replace("\\", "");
                                                    i++;                                                    
                                                }
                                                // If the file ends inside a continuation, nothing
                                                // more is appended and the outer loop ends.
                                                if (i < loLines.Count)
                                                    strnew = strnew + " " + loLines[i].ToString();
                                                strnew = strnew.Replace("\"", "");                                               
                                                strLine = strnew;
                                            }
                                            // Trimming before splitting keeps token 0 as the
                                            // keyword. A line like "USER_GROUP  " whose name was
                                            // removed leaves only one token, so reading
                                            // strArrCols[1] throws; the message reaches the user
                                            // through the outer catch.
                                            strLine = strLine.Trim();
                                            // Runs of spaces give no empty tokens. Token 0 is the
                                            // keyword, token 1 is the group name, and tokens 2
                                            // onward are the members.
                                            strArrCols = strLine.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                                            // "User" adds either groups or users, depending on the
                                            // first column's title. The combined view adds one row
                                            // per member and group pair.
                                            if (grpPanelAdministrator.Text == "User")
                                            {
                                                // With groups as the first column, one row is added
                                                // per entry, holding only the group name.
                                                if (gridGroupAdmin.Columns[0].Title == "User Group Name")
                                                { 
                                                    // The group is added only when CheckValue returns
                                                    // false for its name in that column, so repeated
                                                    // entries add a single row. The description starts
                                                    // empty and the override count starts at 0.
                                                    if (strArrCols[1].Trim() != string.Empty && CheckValue(gridGroupAdmin.DataRows, "User Group Name", strArrCols[1]) == false)
                                                    {
                                                        gridGroupAdmin.BeginInit();
                                                        // The new row is always the last data row, which is
                                                        // why it is reached through Count - 1.
                                                        gridGroupAdmin.DataRows.AddNew();
                                                        ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).BeginEdit();
                                                        ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                        .Cells["User Group Name"].Value = strArrCols[1];
                                                        ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                          .Cells["User Group Description"].Value = string.Empty;
                                                        ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                          .Cells["Override Available Licenses"].Value = 0;
                                                        ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).EndEdit();
                                                        // Each added row gets its own matching pair of
                                                        // BeginInit and EndInit calls.
                                                        gridGroupAdmin.EndInit();
                                                    }
                                                }
                                                else if (gridGroupAdmin.Columns[0].Title == "User Name")
                                                {
                                                    // Members start at token 2. For "USER_GROUP eng
                                                    // alice bob", alice and bob are the candidates.
                                                    for (int j = 2; j < strArrCols.Length; j++)
                                                    {                                                        
                                                        // Each member gets a row with three empty
                                                        // descriptions unless CheckValue returns true for
                                                        // that name, which keeps repeated names out.
                                                        if (strArrCols[j].Trim() != string.Empty && CheckValue(gridGroupAdmin.DataRows, "User Name", strArrCols[j]) == false)
                                                        {
                                                            gridGroupAdmin.BeginInit();
                                                            gridGroupAdmin.DataRows.AddNew();
                                                            ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).BeginEdit();
                                                            ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                            .Cells["User Name"].Value = strArrCols[j];
                                                            ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                              .Cells["User Description1"].Value = string.Empty;
                                                            ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                              .Cells["User Description2"].Value = string.Empty;
                                                            ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                              .Cells["User Description3"].Value = string.Empty;                                                           
                                                            ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).EndEdit();
                                                            gridGroupAdmin.EndInit();
                                                        }
                                                    }
                                                }
                                            }
                                            else if (grpPanelAdministrator.Text == "User and Group List")
                                            {
                                                // Rows are added without a CheckValue test. A user
                                                // listed in two groups therefore appears once per
                                                // group.
                                                if (strArrCols[1].Trim() != string.Empty)
                                                {
                                                    // For "USER_GROUP eng alice bob" this adds (alice,
                                                    // eng) and (bob, eng). Both name cells are made
                                                    // read-only, so imported pairs cannot be edited in
                                                    // the grid.
                                                    for (int j = 2; j < strArrCols.Length; j++)
                                                    {
                                                            if (strArrCols[j].Trim() != string.Empty)
                                                            {
                                                                gridGroupAdmin.BeginInit();
                                                                gridGroupAdmin.DataRows.AddNew();
                                                                ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).BeginEdit();
                                                                ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                                .Cells["User Name"].ReadOnly = true;
                                                                ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                                .Cells["User Name"].Value = strArrCols[j];

                                                                    ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).Cells["User Group Name"].ReadOnly = true;
                                                                    ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                                    .Cells["User Group Name"].Value = strArrCols[1];
                                                                ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).EndEdit();
                                                                gridGroupAdmin.EndInit();
                                                            }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    else if (grpPanelAdministrator.Text == "Host" || grpPanelAdministrator.Text == "Host and Group List")
                                    {                                        
                                        
                                        // The host path parses the same way as the user path, but
                                        // accepts only HOST_GROUP lines.
                                        strLine = loLines[i].ToString();
                                        // Plain GROUP lines are not accepted here; only lines
                                        // beginning with "HOST_GROUP " followed by a space are
                                        // read.
                                        if (strLine.Trim() != string.Empty && strLine.Length >= 11 && strLine.Substring(0, 11) == "HOST_GROUP ")
                                        {
                                            // Continuation joining works just as in the user
                                            // branch. i is left on the terminating line, and the
                                            // for loop then steps past it.
                                            if (strLine.Contains(" \\")) // when we have GROUP string(s) in the next line(s) 
                                            {
                                                string strnew = strLine;
                                                strnew = strnew.Replace("\\", "");
                                                i++;
                                                while (i < loLines.Count && loLines[i].ToString().Contains("\\"))
                                                {
                                                    strnew = strnew + " " + loLines[i].ToString();
                                                    strnew = strnew.Replace("\\", "");
                                                    i++;
                                                }
                                                if (i < loLines.Count)
                                                    strnew = strnew + " " + loLines[i].ToString();
                                                strnew = strnew.Replace("\"", "");
                                                strLine = strnew;
                                            }
                                            // The tokens are laid out as before: keyword, group
                                            // name, then hosts.
                                            strLine = strLine.Trim();
                                            strArrCols = strLine.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                                            // "Host" adds groups or hosts depending on the first
                                            // column title, while the combined view adds host and
                                            // group pairs.
                                            if (grpPanelAdministrator.Text == "Host")
                                            {
                                                if (gridGroupAdmin.Columns[0].Title == "Host Group Name")
                                                {
                                                    // A host group is added once, when CheckValue
                                                    // returns false for its name. Its description starts
                                                    // empty and its override count starts at 0.
                                                    if (strArrCols[1].Trim() != string.Empty && CheckValue(gridGroupAdmin.DataRows, "Host Group Name", strArrCols[1]) == false)
                                                    {
                                                        gridGroupAdmin.BeginInit();
                                                        gridGroupAdmin.DataRows.AddNew();
                                                        ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).BeginEdit();
                                                        ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                          .Cells["Host Group Name"].Value = strArrCols[1];
                                                        ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                          .Cells["Host Group Description"].Value = string.Empty;
                                                        ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                          .Cells["Override Available Licenses"].Value = 0;
                                                        ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).EndEdit();
                                                        gridGroupAdmin.EndInit();
                                                    }
                                                }
                                                else if (gridGroupAdmin.Columns[0].Title == "Host Name")
                                                {
                                                    // Hosts start at token 2 of the joined line.
                                                    for (int j = 2; j < strArrCols.Length; j++)
                                                    {                                                       
                                                        // Each host not found by CheckValue gets a row with
                                                        // two empty descriptions.
                                                        if (strArrCols[j].Trim() != string.Empty && CheckValue(gridGroupAdmin.DataRows, "Host Name", strArrCols[j]) == false)
                                                        {
                                                            gridGroupAdmin.BeginInit();
                                                            gridGroupAdmin.DataRows.AddNew();
                                                            ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).BeginEdit();
                                                            ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                            .Cells["Host Name"].Value = strArrCols[j];
                                                            ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                              .Cells["Host Description1"].Value = string.Empty;
                                                            ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                              .Cells["Host Description2"].Value = string.Empty;                                                            
                                                            ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).EndEdit();
                                                            gridGroupAdmin.EndInit();
                                                        }
                                                    }
                                                }
                                            }
                                            else if (grpPanelAdministrator.Text == "Host and Group List")
                                            {
                                                // As in the user list view, there is no duplicate
                                                // test, so the grid gets one read-only row per host
                                                // and group pair.
                                                if (strArrCols[1].Trim() != string.Empty)
                                                {
                                                    for (int j = 2; j < strArrCols.Length; j++)
                                                    {
                                                            if (strArrCols[j].Trim() != string.Empty)
                                                            {
                                                                // Each pair is written into a newly added last row,
                                                                // between BeginInit and EndInit.
                                                                gridGroupAdmin.BeginInit();
                                                                gridGroupAdmin.DataRows.AddNew();
                                                                ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).BeginEdit();
                                                                ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                                .Cells["Host Name"].ReadOnly = true;
                                                                ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                                .Cells["Host Name"].Value = strArrCols[j];
                                                                    ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).Cells["Host Group Name"].ReadOnly = true;
                                                                    ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1])
                                                                    .Cells["Host Group Name"].Value = strArrCols[1];
                                                                ((CellRow)gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1]).EndEdit();
                                                                gridGroupAdmin.EndInit();
                                                            }
                                                    }
                                                }
                                            }
                                        }
                                    }                                    
                                }
                            }
                        }
                    }
                }
                catch (ArgumentOutOfRangeException aorExp)
                { throw aorExp; }
                catch (IOException ioExp)
                { throw ioExp; }
                catch (Exception ex)
                { throw ex; }
                // Restores the cursor and clears bNewRowByCode, so rows the user adds later are
                // flagged again for the save prompt.
                Cursor.Current = Cursors.Default;
                bNewRowByCode = false;
            }
            catch (Exception err)
            {
                // Exceptions rethrown by the inner handlers, from reading the file or parsing it,
                // end up here and are shown as a message.
                MessageBoxEx.Show(this, err.Message, "JTB Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        #endregion
        #region Grid Control Events

        /// <summary>
        /// While adding New Row to the Grid Control, When the Grid is Saved First time the InitilizinNewDataRow will be raised And it will stop He executing the SaveToDatabase
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void gridGroupAdmin_InitializingNewDataRow(object sender, InitializingNewDataRowEventArgs e)
        {
            // Only rows the user adds through the grid are marked. Rows added while bNewRowByCode
            // is set, such as during an import, are not.
            if (bNewRowByCode == false)
            {
                // This mark is what makes DoYouWantToSave ask about saving on the next tab change,
                // import or Delete.
                bNewRowAddCheck = true;
                // Ends the grid's initialization and redraws it so the new row is shown.
                gridGroupAdmin.EndInit();
                gridGroupAdmin.Refresh();
            }
        }

        #endregion
    }
}
