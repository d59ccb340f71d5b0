using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using DevComponents.DotNetBar.Rendering;
using Microsoft.Win32;
using System.IO;
using DevComponents.Instrumentation;
using Xceed.Grid;
using Xceed.Editors;
using Xceed.Grid.Editors;
using GroupAdminWildCard_DLL;

namespace Group_Administrator
{
    public partial class frmGroupAdmin : DevComponents.DotNetBar.Office2007RibbonForm
    {
        #region Load wildcard lists

        /// <summary>
        /// Loads the user wildcards into the grid
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        //Button event to ensure User really wants to save before continuing
        private void btnWildCardUser_Click(object sender, EventArgs e)
        {
            //Are they staying on the same file, if not allow save
            try
            {
                //To ensure the focus isn't set when form loads up
                if (e != null && sender.ToString() != "Read from Options File")
                {
                    //Exclude the delete button from this save clause
                    if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && (sender as ButtonX).Text != "Delete"))
                    {
                        // The save prompt runs only for real clicks. A null e, or a sender whose
                        // text is "Read from Options File", skips it. A ButtonX captioned "Delete"
                        // also skips it. The single | evaluates both sides, but it only ever reads
                        // ButtonX text when the sender's type name matches.
                        DoYouWantToSave(sender, e);
                    }
                }
                ButtonItem objSelectedButton;
                // If the sender is not a ButtonItem (a ButtonX, or the options-file caller), the
                // cast throws and this empty catch swallows it. The grid still loads, but
                // strCurrentItem and the checked ribbon button stay as they were. The wait cursor
                // is set before the cast, so it applies either way.
                try
                {
                    //Change cursor to hour-glass until grid has updated
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

                    //Ensures that the current tab stays highlighted
                    objSelectedButton = (DevComponents.DotNetBar.ButtonItem)sender;
                    //Used to check which tab is selected
                    strCurrentItem = objSelectedButton.Text;

                    //Make all ribbon bar buttons unchecked
                    UncheckAllButtons();

                    //Sets selected button to checked
                    objSelectedButton.Checked = true;
                }
                catch
                {

                }
                //Whether the lists will be shown or not
                GridVisible();
                
                //Creates the text columns, their widths, captions, read only etc.
                //Item Type column
                Column ItemType = new Column("Item Type", typeof(System.String)); //Type of wildcard
                // 412 is only a starting width. gridGroupAdmin_Resize recalculates the column
                // widths once loading is done.
                ItemType.Width = 412; //Make grid visible
                ItemType.NullText = "User";
                gridGroupAdmin.Columns.Add(ItemType);
                //Wildcard column
                Column Wildcard = new Column("Wildcard", typeof(System.String)); //Wildcard information
                Wildcard.Width = 412; //Make grid visible
                gridGroupAdmin.Columns.Add(Wildcard);

                // Each hidden column holds a copy of the value loaded from the database, next to
                // its editable twin. A width of 1 plus Visible = false keeps it out of sight.
                Column WildcardHidden = new Column("Wildcard Hidden", typeof(System.String)); //Wildcard information, hidden column
                WildcardHidden.Width = 1; //Make grid hidden
                gridGroupAdmin.Columns.Add(WildcardHidden);

                //Item Group Column 
                Column ItemGroup = new Column("Item Group", typeof(System.String)); //Holds groups information
                ItemGroup.Width = 412; //Make grid visible
                gridGroupAdmin.Columns.Add(ItemGroup);

                Column ItemGroupHidden = new Column("Item Group Hidden", typeof(System.String)); //Hidden grid column
                ItemGroupHidden.Width = 1; //makes grid hidden
                gridGroupAdmin.Columns.Add(ItemGroupHidden);

                //Set the order that the columns get displayed in
                gridGroupAdmin.Columns["Item Type"].VisibleIndex = 0;
                // VisibleIndex sets the display order only. The Columns[n] lookups further down
                // follow the order the columns were added.
                gridGroupAdmin.Columns["Wildcard"].VisibleIndex = 1;
                gridGroupAdmin.Columns["Item Group"].VisibleIndex = 2;
                gridGroupAdmin.Columns["Item Group Hidden"].VisibleIndex = 3;
                gridGroupAdmin.Columns["Wildcard Hidden"].VisibleIndex = 4;

                //Set which columns are read only and which are hidden
                //Item Type column
                gridGroupAdmin.Columns["Item Type"].ReadOnly = true;

                //Wildcard column
                gridGroupAdmin.Columns["Wildcard"].ReadOnly = false;

                //Item Group column
                gridGroupAdmin.Columns["Item Group"].ReadOnly = false;

                //Hidden columns
                //Item Group Hidden column
                gridGroupAdmin.Columns["Item Group Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Item Group Hidden"].Visible = false;

                gridGroupAdmin.Columns["Wildcard Hidden"].Visible = false;

                objclsGroupAdminData = new clsGroupAdminData();
                // Only Tables[0] of the returned set is read. A set with no tables throws here and
                // ends up in the outer catch's message box.
                DataSet objDataSet = objclsGroupAdminData.GetWildcardList("User");

                //Only add data to grid if there is some to add
                if (objDataSet.Tables[0].Rows.Count > 0)
                {
                    //turn off row initialising
                    gridGroupAdmin.InitializingNewDataRow -= new InitializingNewDataRowEventHandler(gridGroupAdmin_InitializingNewDataRow);
                    //turn off cell changed event
                    dataRowTemplate1.CellValueChanged -= new System.EventHandler(dataRowTemplate1_CellValueChanged);
                    //Put data retrieved into Grid
                    for (Int32 i = 0; i < objDataSet.Tables[0].Rows.Count; i++)
                    {
                        // Addressing the new row as DataRows[i] assumes the grid had no data rows
                        // before this loop. Table row i then lands on grid row i. The row-init and
                        // cell-changed handlers are detached around the loop so that loading does
                        // not look like user edits. They are only detached and re-attached when
                        // there is at least one row to load.
                        gridGroupAdmin.BeginInit();
                        //Get new row working
                        gridGroupAdmin.DataRows.AddNew();
                        gridGroupAdmin.DataRows[i].BeginEdit();

                        //Wildcard
                        gridGroupAdmin.DataRows[i].Cells["Wildcard"].Value = objDataSet.Tables[0].Rows[i]["Wildcard"].ToString();
                        // The value is written to both the visible and the hidden column, so the
                        // two match right after loading.
                        gridGroupAdmin.DataRows[i].Cells["Wildcard Hidden"].Value = objDataSet.Tables[0].Rows[i]["Wildcard"].ToString();

                        //Item Group
                        gridGroupAdmin.DataRows[i].Cells["Item Group"].Value = objDataSet.Tables[0].Rows[i]["ItemGroup"].ToString();
                        gridGroupAdmin.DataRows[i].Cells["Item Group Hidden"].Value = objDataSet.Tables[0].Rows[i]["ItemGroup"].ToString();

                        //Commit new data
                        gridGroupAdmin.DataRows[i].EndEdit();
                        // EndInit pairs with the BeginInit at the top of the same iteration. Keep
                        // the two together if rows are ever loaded in a batch.
                        gridGroupAdmin.EndInit();
                    }
                    //Set last row to be selected
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];
                    //Set current cell to be on an editable cell
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        // EnterEdit is only tried when the selected cell, on the last row, is
                        // editable.
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }
                    //restrt cell row initialising event
                    gridGroupAdmin.InitializingNewDataRow += new InitializingNewDataRowEventHandler(gridGroupAdmin_InitializingNewDataRow);
                    //turn back on cell changed event
                    dataRowTemplate1.CellValueChanged += new System.EventHandler(dataRowTemplate1_CellValueChanged);
                }

                // A new data object and a new combo are created on every load, so the previous
                // tab's group list is not carried over.
                objclsGroupAdminData = new clsGroupAdminData();
                objDataSet = objclsGroupAdminData.GetUserGroupList();
                //Used to create combo control
                comboEditor = new ComboBoxEditor();
                templateComboBox = new WinComboBox();

                //Track if any groups are present to add to comboBox
                if (objDataSet.Tables[0].Rows.Count > 0)
                {
                    // "None" is always the first entry. It is only offered when at least one group
                    // exists.
                    templateComboBox.Items.Add("None");

                    foreach (System.Data.DataRow objDataRow in objDataSet.Tables[0].Rows)
                    {
                        templateComboBox.Items.Add(objDataRow["GroupName"].ToString());
                    }

                    // With free text turned off, the group cell only accepts entries from this
                    // list.
                    templateComboBox.AllowFreeText = false;
                    comboEditor = new Xceed.Grid.Editors.ComboBoxEditor(templateComboBox);
                    ItemGroup.CellEditorManager = comboEditor;
                }
                else
                {
                    // With no groups in the database there is nothing to choose from, so the group
                    // column becomes read-only instead of getting an empty drop-down.
                    gridGroupAdmin.Columns["Item Group"].ReadOnly = true;
                }


                GridSizeCall(); //Reset grid sizing once reading in has occured
                // This must run before DropDownSize is set, because the drop-down width is read
                // from the recalculated column widths.
                gridGroupAdmin_Resize(sender, e); //Resetting grid size and column widths

                //Making comboBox widths fit inside of user control window
                templateComboBox.DropDownSize = new Size(gridGroupAdmin.Columns[1].Width, 98);

                //Reset cursor to normal
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            }
            catch (Exception ex)
            {
                //Display any system generated messages in an error message
                MessageBoxEx.Show(this, ex.Message == "Invalid object name 'tblWildcard'." ? "'tblWildcard'- Table not found in Data base." : ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }

        }

        /// <summary>
        /// Loads the host wildcards into the grid
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        //Button event to ensure User really wants to save before continuing
        private void btnWildCardHost_Click(object sender, EventArgs e)
        {
                        //Are they staying on the same file, if not allow save
            try
            {
                //To ensure the focus isn't set when form loads up
                if (e != null && sender.ToString() != "Read from Options File")
                {
                    //Exclude the delete button from this save clause
                    if (sender.ToString() != "DevComponents.DotNetBar.ButtonX" | (sender.ToString() == "DevComponents.DotNetBar.ButtonX" && (sender as ButtonX).Text != "Delete"))
                    {
                        DoYouWantToSave(sender, e);
                    }
                }

                ButtonItem objSelectedButton;

                try
                {
                    //Change cursor to hour-glass until grid has updated
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

                    //Ensures that the current tab stays highlighted
                    objSelectedButton = (DevComponents.DotNetBar.ButtonItem)sender;
                    //Used to check which tab is selected
                    strCurrentItem = objSelectedButton.Text;

                    //Make all ribbon bar buttons unchecked
                    UncheckAllButtons();

                    //Sets selected button to checked
                    objSelectedButton.Checked = true;
                }
                catch
                {

                }

                //Whether the lists will be shown or not
                GridVisible();

                //Creates the text columns, their widths, captions, read only etc.
                //Item Type column
                Column ItemType = new Column("Item Type", typeof(System.String)); //Type of wildcard
                ItemType.Width = 412; //Make grid visible
                gridGroupAdmin.Columns.Add(ItemType);

                // The host view also lets the item type be chosen. The user view keeps it
                // read-only and shows "User" as the null text.
                templateComboBoxItemType = new WinComboBox();

                templateComboBoxItemType.Items.Add("Host");
                templateComboBoxItemType.Items.Add("HostIPv4");
                templateComboBoxItemType.Items.Add("HostIPv6");
                templateComboBoxItemType.AllowFreeText = false;
                comboEditorItemType = new Xceed.Grid.Editors.ComboBoxEditor(templateComboBoxItemType);
                ItemType.CellEditorManager = comboEditorItemType;
                // Empty item-type cells display "Host" but do not store it.
                ItemType.NullText = "Host";

                //Wildcard column
                Column Wildcard = new Column("Wildcard", typeof(System.String)); //Wildcard information
                Wildcard.Width = 412; //Make grid visible
                gridGroupAdmin.Columns.Add(Wildcard);

                // Only the host view keeps a hidden copy of the loaded item type, because only
                // here is the type editable.
                Column WildcardHiddenItemType = new Column("Item Type Hidden", typeof(System.String)); //Item type information, hidden column
                WildcardHiddenItemType.Width = 1; //Make grid hidden
                gridGroupAdmin.Columns.Add(WildcardHiddenItemType);

                Column WildcardHidden = new Column("Wildcard Hidden", typeof(System.String)); //Wildcard information, hidden column
                WildcardHidden.Width = 1; //Make grid hidden
                gridGroupAdmin.Columns.Add(WildcardHidden);

                #region Item Group
                //Item Group Column 
                Column ItemGroup = new Column("Item Group", typeof(System.String)); //Holds groups information
                ItemGroup.Width = 412; //Make grid visible
                gridGroupAdmin.Columns.Add(ItemGroup);

                Column ItemGroupHidden = new Column("Item Group Hidden", typeof(System.String)); //Hidden grid column
                ItemGroupHidden.Width = 1; //makes grid hidden
                gridGroupAdmin.Columns.Add(ItemGroupHidden);
                #endregion

                //Set the order that the columns get displayed in
                gridGroupAdmin.Columns["Item Type"].VisibleIndex = 0;
                gridGroupAdmin.Columns["Wildcard"].VisibleIndex = 1;
                gridGroupAdmin.Columns["Item Group"].VisibleIndex = 2;
                gridGroupAdmin.Columns["Item Type Hidden"].VisibleIndex = 3;
                gridGroupAdmin.Columns["Item Group Hidden"].VisibleIndex = 4;
                gridGroupAdmin.Columns["Wildcard Hidden"].VisibleIndex = 5;

                //Set which columns are read only and which are hidden
                //Item Type column
                gridGroupAdmin.Columns["Item Type"].ReadOnly = false;

                //Wildcard column
                gridGroupAdmin.Columns["Wildcard"].ReadOnly = false;

                //Item Group column
                gridGroupAdmin.Columns["Item Group"].ReadOnly = false;

                //Hidden columns
                //Item Group Hidden column
                gridGroupAdmin.Columns["Item Type Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Item Group Hidden"].ReadOnly = true;
                gridGroupAdmin.Columns["Item Group Hidden"].Visible = false;

                gridGroupAdmin.Columns["Item Type Hidden"].Visible = false;
                gridGroupAdmin.Columns["Wildcard Hidden"].Visible = false;

                objclsGroupAdminData = new clsGroupAdminData();
                DataSet objDataSet = objclsGroupAdminData.GetWildcardList("Host");

                //Only add data to grid if there is some to add
                if (objDataSet.Tables[0].Rows.Count > 0)
                {
                    //turn off row initialising
                    gridGroupAdmin.InitializingNewDataRow -= new InitializingNewDataRowEventHandler(gridGroupAdmin_InitializingNewDataRow);
                    //turn off cell changed event
                    dataRowTemplate1.CellValueChanged -= new System.EventHandler(dataRowTemplate1_CellValueChanged);
                    //Put data retrieved into Grid
                    for (Int32 i = 0; i < objDataSet.Tables[0].Rows.Count; i++)
                    {
                        gridGroupAdmin.BeginInit();
                    //Get new row working
                    gridGroupAdmin.DataRows.AddNew();
                    // As in the user load, DataRows[i] assumes the grid had no rows before this
                    // loop.
                    gridGroupAdmin.DataRows[i].BeginEdit();

                    //ItemType
                    gridGroupAdmin.DataRows[i].Cells["Item Type"].Value = objDataSet.Tables[0].Rows[i]["ItemType"].ToString();
                    gridGroupAdmin.DataRows[i].Cells["Item Type Hidden"].Value = objDataSet.Tables[0].Rows[i]["ItemType"].ToString();

                    //Wildcard
                    gridGroupAdmin.DataRows[i].Cells["Wildcard"].Value = objDataSet.Tables[0].Rows[i]["Wildcard"].ToString();
                    gridGroupAdmin.DataRows[i].Cells["Wildcard Hidden"].Value = objDataSet.Tables[0].Rows[i]["Wildcard"].ToString();

                    //Item Group
                    gridGroupAdmin.DataRows[i].Cells["Item Group"].Value = objDataSet.Tables[0].Rows[i]["ItemGroup"].ToString();
                    gridGroupAdmin.DataRows[i].Cells["Item Group Hidden"].Value = objDataSet.Tables[0].Rows[i]["ItemGroup"].ToString();

                    //Commit new data
                    gridGroupAdmin.DataRows[i].EndEdit();
                        gridGroupAdmin.EndInit();
                    }
                    //Set last row to be selected
                    gridGroupAdmin.CurrentCell = gridGroupAdmin.DataRows[gridGroupAdmin.DataRows.Count - 1].Cells[1];
                    //Set current cell to be on an editable cell
                    if (!gridGroupAdmin.CurrentCell.IsReadOnlyAmbient)
                    {
                        gridGroupAdmin.CurrentCell.EnterEdit();
                    }
                    //restrt cell row initialising event
                    gridGroupAdmin.InitializingNewDataRow += new InitializingNewDataRowEventHandler(gridGroupAdmin_InitializingNewDataRow);
                    //turn back on cell changed event
                    dataRowTemplate1.CellValueChanged += new System.EventHandler(dataRowTemplate1_CellValueChanged);
                }

                objclsGroupAdminData = new clsGroupAdminData();
                objDataSet = objclsGroupAdminData.GetHostGroupList();
                //Used to create combo control
                comboEditor = new ComboBoxEditor();
                templateComboBox = new WinComboBox();

                //Track if any groups are present to add to comboBox
                if (objDataSet.Tables[0].Rows.Count > 0)
                {
                    templateComboBox.Items.Add("None");

                    foreach (System.Data.DataRow objDataRow in objDataSet.Tables[0].Rows)
                    {
                        // Host groups are read from "HostGroupName", while user groups are read
                        // from "GroupName".
                        templateComboBox.Items.Add(objDataRow["HostGroupName"].ToString());
                    }

                    templateComboBox.AllowFreeText = false;
                    comboEditor = new Xceed.Grid.Editors.ComboBoxEditor(templateComboBox);
                    ItemGroup.CellEditorManager = comboEditor;
                }
                else
                {
                    gridGroupAdmin.Columns["Item Group"].ReadOnly = true;
                }


                GridSizeCall(); //Reset grid sizing once reading in has occured
                gridGroupAdmin_Resize(sender, e); //Resetting grid size and column widths

                //Making comboBox widths fit inside of user control window
                templateComboBoxItemType.DropDownSize = new Size(gridGroupAdmin.Columns[0].Width, 98);
                // Columns[0] (Item Type) sets the type drop-down width. Columns[1] (Wildcard) sets
                // the group drop-down width. Both are 98 pixels tall.
                templateComboBox.DropDownSize = new Size(gridGroupAdmin.Columns[1].Width, 98);

                //Reset cursor to normal
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            }
            catch (Exception ex)
            {
            //Display any system generated messages in an error message
            MessageBoxEx.Show(this, ex.Message == "Invalid object name 'tblWildcard'." ? "'tblWildcard'- Table not found in Data base." : ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        #endregion

        #region Button clicks

        /// <summary>
        /// Runs the wildcard process
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnWildcard_Click(object sender, EventArgs e)
        {
            //Run wildcard process
            try
            {
                //Change cursor to hour-glass until process has finished
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

                GroupAdminWildCard objGroupAdminWildCard = new GroupAdminWildCard();
                // The process runs on the UI thread, so the form does not respond until it
                // returns. Any exception goes to the message box below.
                objGroupAdminWildCard.GroupAdminWildcardProcess();

                //Reset cursor to normal
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;

            }
            catch (Exception ex)
            {
                MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        #endregion

        #region Form Events

        /// <summary>
        /// on exiting the program give opportunity to save
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmGroupAdmin_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            // Every close path, whether user, code or system, passes through the save prompt with
            // a non-null e.
            DoYouWantToSave(sender, e);
        }

        #endregion Form events

        #region Panel resizing events, for resizing of tabbed list panels

        /// <summary>
        /// Whenever a tab is selected make sure all ribbon buttons are unchecked
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void tabFeatureAndGroup_Click(object sender, EventArgs e)
        {
            // Switching tabs unchecks all ribbon buttons. That way no wildcard button stays
            // highlighted for a view that is no longer shown.
            UncheckAllButtons();
        }

        private void tabServerAndGroupList_Click(object sender, EventArgs e)
        {
            UncheckAllButtons();
        }

        private void tabUserAndGroupList_Click(object sender, EventArgs e)
        {
            UncheckAllButtons();
        }

        private void tabHostAndGroupList_Click(object sender, EventArgs e)
        {
            UncheckAllButtons();
        }

        private void ribbonControl1_SizeChanged(object sender, EventArgs e)
        {
            // Each list box gets 95 pixels at a ribbon height of 201 and grows one pixel for every
            // pixel above that. For example, a 300-pixel ribbon gives 300 - 201 + 95 = 194. Below
            // 201 the heights are left unchanged, so they never go below 95 from this handler.
            if (ribbonControl1.Height >= 201)
            {
                //QueryType Names
                lBoxFeatureName.Height = ribbonControl1.Height - 201 + 95;
                //Query Group Names
                lBoxFeatureGroup.Height = ribbonControl1.Height - 201 + 95;
                //Server Names
                lBoxServerName.Height = ribbonControl1.Height - 201 + 95;
                //Server Group
                lBoxServerGroup.Height = ribbonControl1.Height - 201 + 95;
                //User Names
                lBoxUserName.Height = ribbonControl1.Height - 201 + 95;
                //User Groups
                lBoxUserGroup.Height = ribbonControl1.Height - 201 + 95;
                //Host Names
                lBoxHostName.Height = ribbonControl1.Height - 201 + 95;
                //Host Groups
                lBoxHostGroup.Height = ribbonControl1.Height - 201 + 95;
            }
        }
        /// <summary>
        /// If ribbon drops below 202 set ribbon bar back up
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void expandableSplitter1_SplitterMoved(object sender, SplitterEventArgs e)
        {
            // 202 is the minimum ribbon height after a splitter move. It gives list boxes of 96
            // pixels through the size-changed handler.
            if (ribbonControl1.Height < 202)
            {
                ribbonControl1.Height = 202;
            }
        }
        /// <summary>
        /// While resizing the form and grid are going to get out of sync and buttosn disappear
        /// this sorts that out by shrinking the ribbon along with the size change
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmGroupAdmin_Resize(object sender, EventArgs e)
        {
            try
            {
                // The ribbon is shrunk so that it, the administrator panel and a 100-pixel margin
                // fit inside the active form. For example, a 600-pixel form with a 200-pixel panel
                // caps the ribbon at 300.
                if (Form.ActiveForm.Height < (ribbonControl1.Height + (panelAdministrator.Height) + 100))
                {
                    // This reads Form.ActiveForm, which can be another form or null when the
                    // application is not active.
                    ribbonControl1.Height = Form.ActiveForm.Height - ((panelAdministrator.Height) + 100);
                }
            }
            catch (Exception) 
            {
                // A null ActiveForm throws inside the try. The empty catch absorbs it, and the
                // ribbon keeps its height.
            }
        }
        #endregion

        #region Right click function

        /// <summary>
        /// Deletes row when selected and right clicks grid from user control pane
        /// </summary>
        private void DeleteGridRows()
        {
            //Clears out all selected rows after delete takes place as well
            SelectedRowList objSelectedRowList = gridGroupAdmin.SelectedRows;

            // Rows are removed from the grid itself, not just deselected.
            if (objSelectedRowList != null)
            {
                // i only advances past rows that are kept. The loop relies on Remove taking the
                // row out of the selected list, so the next selected row moves into slot i.
                for (Int32 i = 0; i < objSelectedRowList.Count; )
                {
                    if (objSelectedRowList[i].IsSelected)
                        objSelectedRowList[i].Remove();
                    else
                        i++;
                }
            }
        }
        #endregion

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // components is the designer's container. It is only disposed on an explicit Dispose,
            // not during finalization.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }




    }
}
