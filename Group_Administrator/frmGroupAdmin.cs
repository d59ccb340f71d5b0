/*
 * Runs the group-administration window, a ribbon form with tabs and list boxes for features,
 * servers, users and hosts beside one shared editable grid. The constructor fills one stylesheet
 * and applies it to the grid. The Load handler then hides the grid and disables the panel and the
 * Save and Delete buttons. GridVisible turns them back on, empties the grid and resets the new-row
 * flags, and GridSizeCall re-adds the insertion row and hooks column width changes once columns
 * exist. CheckDuplicationRecord and CheckValue inspect the grid rows, the first choosing its rules
 * from strCurrentItem. UserListBox and HostListBox refill the left-side lists from
 * clsGroupAdminData.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using System.Data;
using Xceed.Grid;
using Xceed.Grid.Editors;
using Xceed.UI;
using Xceed.Editors;

namespace Group_Administrator
{
    public partial class frmGroupAdmin : Office2007RibbonForm
    {
        #region === Class Variable Declaration ===
        /// <summary>
        /// Data-access object; UserListBox and HostListBox each replace it with a fresh instance
        /// before reading, so nothing from an earlier load is kept in it.
        /// </summary>
        private clsGroupAdminData objclsGroupAdminData;
        /// <summary>
        /// GridVisible sets bNewRowAddCheck and bNewRowByCode back to false every time it empties
        /// the grid, so they only ever describe the rows of the current grid contents.
        /// </summary>
        private bool bNewRowAddCheck, bNewRowByCode, bExitClick;
        private bool bFilteredButton;
        /// <summary>
        /// Single stylesheet, filled once by SetGridStyle in the constructor and applied to
        /// gridGroupAdmin there.
        /// </summary>
        Xceed.Grid.StyleSheet styleSheet = new Xceed.Grid.StyleSheet();
        Xceed.Grid.Editors.ComboBoxEditor comboEditor = new Xceed.Grid.Editors.ComboBoxEditor();
        Xceed.Editors.WinComboBox templateComboBox = new Xceed.Editors.WinComboBox();
        Xceed.Grid.Editors.ComboBoxEditor comboEditor2 = new Xceed.Grid.Editors.ComboBoxEditor();
        Xceed.Editors.WinComboBox templateComboBox2 = new Xceed.Editors.WinComboBox();
        Xceed.Grid.Editors.ComboBoxEditor comboEditorItemType = new Xceed.Grid.Editors.ComboBoxEditor();
        Xceed.Editors.WinComboBox templateComboBoxItemType = new Xceed.Editors.WinComboBox();
        /// <summary>
        /// One insertion row shared across every grid rebuild; GridSizeCall clears FooterRows
        /// before adding it, so it never sits in the footer twice.
        /// </summary>
        Xceed.Grid.InsertionRow insertionRow = new Xceed.Grid.InsertionRow();
        /// <summary>
        /// Current grid mode; CheckDuplicationRecord picks its pair rules from the four "Wildcard
        /// ..." values and treats any other value with its case-insensitive name and group rules.
        /// </summary>
        string strCurrentItem = string.Empty;
        #endregion
        #region === Form Controls ===
        private System.ComponentModel.IContainer components;
        private DevComponents.DotNetBar.ButtonItem buttonItem1;
        private DevComponents.DotNetBar.RibbonTabItem ribbonTabItem4;
        private DevComponents.DotNetBar.RibbonTabItem ribbonTabItem3;
        private DevComponents.DotNetBar.RibbonTabItem ribbonTabItem2;
        private DevComponents.DotNetBar.RibbonTabItem ribbonTabItem1;
        private DevComponents.DotNetBar.QatCustomizeItem qatCustomizeItem1;
        private DevComponents.DotNetBar.ButtonItem buttonItem2;
        private DevComponents.DotNetBar.RibbonControl ribbonControl1;
        private DevComponents.DotNetBar.RibbonPanel ribPanelFeature;
        private DevComponents.DotNetBar.RibbonBar ribBarFeature;
        private DevComponents.DotNetBar.ButtonItem btnFeature;
        private DevComponents.DotNetBar.RibbonPanel ribPanelServer;
        private DevComponents.DotNetBar.RibbonTabItem tabFeature;
        private DevComponents.DotNetBar.RibbonTabItem tabServer;
        private DevComponents.DotNetBar.Office2007StartButton office2007StartButton1;
        private DevComponents.DotNetBar.ItemContainer itemContainer1;
        private DevComponents.DotNetBar.ItemContainer itemContainer2;
        private DevComponents.DotNetBar.ItemContainer itemContainer3;
        private DevComponents.DotNetBar.ItemContainer itemContainer4;
        private DevComponents.DotNetBar.ButtonItem btnExit;
        private DevComponents.DotNetBar.QatCustomizeItem qatCustomizeItem2;
        private DevComponents.DotNetBar.ButtonItem btnFeatureAndGroup;
        private DevComponents.DotNetBar.ButtonItem btnFeatureGroup;
        private DevComponents.DotNetBar.RibbonPanel ribPanelUser;
        private DevComponents.DotNetBar.RibbonTabItem tabUser;
        private DevComponents.DotNetBar.ButtonItem buttonItem18;
        private DevComponents.DotNetBar.RibbonPanel ribPanelHost;
        private DevComponents.DotNetBar.RibbonTabItem tabHost;
        private DevComponents.DotNetBar.Controls.GroupPanel grpPanelAdministrator;
        private Xceed.Grid.GridControl gridGroupAdmin;
        private Xceed.Grid.DataRow dataRowTemplate1;
        private Xceed.Grid.ColumnManagerRow columnManagerRow1;
        private System.Windows.Forms.Panel panelAdministrator;
        private DevComponents.DotNetBar.ButtonX btnSave;
        private System.Windows.Forms.Panel GrpPanel;
        private DevComponents.DotNetBar.ButtonX btnDelete;
        private DevComponents.DotNetBar.RibbonBar ribBarServer;
        private DevComponents.DotNetBar.ButtonItem btnServer;
        private DevComponents.DotNetBar.ButtonItem btnServerGroup;
        private DevComponents.DotNetBar.ButtonItem btnServerAndGroup;
        private DevComponents.DotNetBar.RibbonBar ribBarUser;
        private DevComponents.DotNetBar.ButtonItem btnUser;
        private DevComponents.DotNetBar.ButtonItem btnUserGroup;
        private DevComponents.DotNetBar.ButtonItem btnUserAndGroup;
        private DevComponents.DotNetBar.RibbonBar ribBarHost;
        private DevComponents.DotNetBar.ButtonItem btnHost;
        private DevComponents.DotNetBar.ButtonItem btnHostGroup;
        private DevComponents.DotNetBar.ButtonItem btnHostAndGroup;
        private DevComponents.DotNetBar.ButtonItem btnHostReadFromOptionFile;
        private DevComponents.DotNetBar.ButtonItem btnUserReadFromOptionFile;
        private DevComponents.DotNetBar.ItemContainer itemContainer5;
        private DevComponents.DotNetBar.ItemContainer itemContainer6;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem1;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem2;
        private DevComponents.DotNetBar.ItemContainer itemContainer7;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem3;
        private DevComponents.DotNetBar.ItemContainer itemContainer131;
        private DevComponents.DotNetBar.ItemContainer itemContainer132;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem140;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem141;
        private DevComponents.DotNetBar.ItemContainer itemContainer133;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem142;
        private DevComponents.DotNetBar.RibbonPanel ribPanelFeatureAndGroup;
        private DevComponents.DotNetBar.RibbonBar ribBarFeatureGroup;
        private DevComponents.DotNetBar.LabelX lblFGWidth;
        private DevComponents.Editors.IntegerInput IntInputFeatureGroup;
        private System.Windows.Forms.ListBox lBoxFeatureGroup;
        private DevComponents.DotNetBar.ItemContainer itemContainer11;
        private DevComponents.DotNetBar.ItemContainer itemContainer12;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem7;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem8;
        private DevComponents.DotNetBar.ItemContainer itemContainer13;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem9;
        private DevComponents.DotNetBar.RibbonBar ribBarFeatureName;
        private DevComponents.DotNetBar.LabelX lblFeatureWidth;
        private DevComponents.Editors.IntegerInput IntInputFeatureName;
        private System.Windows.Forms.ListBox lBoxFeatureName;
        private DevComponents.DotNetBar.ItemContainer itemContainer8;
        private DevComponents.DotNetBar.ItemContainer itemContainer9;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem4;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem5;
        private DevComponents.DotNetBar.ItemContainer itemContainer10;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem6;
        private DevComponents.DotNetBar.RibbonTabItem tabFeatureAndGroup;
        private DevComponents.DotNetBar.RibbonPanel ribPanelServerAndGroupList;
        private DevComponents.DotNetBar.RibbonBar ribBarServerGroup;
        private DevComponents.DotNetBar.LabelX lblSGWidth;
        private DevComponents.Editors.IntegerInput IntInputServerGroup;
        private System.Windows.Forms.ListBox lBoxServerGroup;
        private DevComponents.DotNetBar.ItemContainer itemContainer14;
        private DevComponents.DotNetBar.ItemContainer itemContainer15;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem10;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem11;
        private DevComponents.DotNetBar.ItemContainer itemContainer16;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem12;
        private DevComponents.DotNetBar.RibbonBar ribBarServerName;
        private DevComponents.DotNetBar.LabelX lblServerWidth;
        private DevComponents.Editors.IntegerInput IntInputServerName;
        private System.Windows.Forms.ListBox lBoxServerName;
        private DevComponents.DotNetBar.ItemContainer itemContainer17;
        private DevComponents.DotNetBar.ItemContainer itemContainer18;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem13;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem14;
        private DevComponents.DotNetBar.ItemContainer itemContainer19;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem15;
        private DevComponents.DotNetBar.RibbonTabItem tabServerAndGroupList;
        private DevComponents.DotNetBar.RibbonPanel ribPanelHostAndGroupList;
        private DevComponents.DotNetBar.RibbonBar ribBarHostGroup;
        private DevComponents.DotNetBar.LabelX lblHGWidth;
        private DevComponents.Editors.IntegerInput IntInputHostGroup;
        private System.Windows.Forms.ListBox lBoxHostGroup;
        private DevComponents.DotNetBar.ItemContainer itemContainer26;
        private DevComponents.DotNetBar.ItemContainer itemContainer27;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem22;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem23;
        private DevComponents.DotNetBar.ItemContainer itemContainer28;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem24;
        private DevComponents.DotNetBar.RibbonBar ribBarHostName;
        private DevComponents.DotNetBar.LabelX lblHostWidth;
        private DevComponents.Editors.IntegerInput IntInputHostName;
        private System.Windows.Forms.ListBox lBoxHostName;
        private DevComponents.DotNetBar.ItemContainer itemContainer29;
        private DevComponents.DotNetBar.ItemContainer itemContainer30;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem25;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem26;
        private DevComponents.DotNetBar.ItemContainer itemContainer31;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem27;
        private DevComponents.DotNetBar.RibbonPanel ribPanelUserAndGroupList;
        private DevComponents.DotNetBar.RibbonBar ribBarUserGroup;
        private DevComponents.DotNetBar.LabelX lblUGWidth;
        private DevComponents.Editors.IntegerInput IntInputUserGroup;
        private System.Windows.Forms.ListBox lBoxUserGroup;
        private DevComponents.DotNetBar.ItemContainer itemContainer20;
        private DevComponents.DotNetBar.ItemContainer itemContainer21;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem16;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem17;
        private DevComponents.DotNetBar.ItemContainer itemContainer22;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem18;
        private DevComponents.DotNetBar.RibbonBar ribBarUserName;
        private DevComponents.DotNetBar.LabelX lblUserWidth;
        private DevComponents.Editors.IntegerInput IntInputUserName;
        private System.Windows.Forms.ListBox lBoxUserName;
        private DevComponents.DotNetBar.ItemContainer itemContainer23;
        private DevComponents.DotNetBar.ItemContainer itemContainer24;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem19;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem20;
        private DevComponents.DotNetBar.ItemContainer itemContainer25;
        private DevComponents.DotNetBar.ControlContainerItem controlContainerItem21;
        private DevComponents.DotNetBar.RibbonTabItem tabUserAndGroupList;
        private DevComponents.DotNetBar.RibbonTabItem tabHostAndGroupList;
        private DevComponents.DotNetBar.RibbonBar ribBarUserRFOptionFile;
        private DevComponents.DotNetBar.ButtonItem btnUserListRFOptionFile;
        private DevComponents.DotNetBar.RibbonBar ribBarHostRFOptionFile;
        private DevComponents.DotNetBar.ButtonItem btnHostListRFOptionFile;
        private DevComponents.DotNetBar.RibbonTabItemGroup ribTabFeatureGroup;
        private DevComponents.DotNetBar.RibbonTabItemGroup ribTabServerGroup;
        private DevComponents.DotNetBar.RibbonTabItemGroup ribTabUserGroup;
        private DevComponents.DotNetBar.RibbonTabItemGroup ribTabHostGroup;
        private DevComponents.DotNetBar.ButtonItem btnWildCardFeature;
        private DevComponents.DotNetBar.ButtonItem btnWildCardServer;
        private DevComponents.DotNetBar.ButtonItem btnWildCardUser;
        private DevComponents.DotNetBar.ButtonItem btnWildCardHost;
        private DevComponents.DotNetBar.ButtonX btnWildcard;
        private DevComponents.DotNetBar.LabelItem labelItem1;
        private DevComponents.DotNetBar.ItemContainer itemContainer32;
        private DevComponents.DotNetBar.ButtonItem btnFeatureAndGroupFiltered;
        private DevComponents.DotNetBar.ItemContainer itemContainer33;
        private DevComponents.DotNetBar.ButtonItem btnServerAndGroupFiltered;
        private DevComponents.DotNetBar.ItemContainer itemContainer35;
        private DevComponents.DotNetBar.ButtonItem btnHostAndGroupFiltered;
        private DevComponents.DotNetBar.ItemContainer itemContainer34;
        private DevComponents.DotNetBar.ButtonItem btnUserAndGroupFiltered;
        private DevComponents.DotNetBar.ExpandableSplitter expandableSplitter1;
        #endregion
        #region === Class Constructor ===
        /// <summary>
        /// Order matters here: the licence key is assigned before InitializeComponent creates
        /// gridGroupAdmin, and SetGridStyle must come after InitializeComponent because it applies
        /// the stylesheet to that grid object.
        /// </summary>
        public frmGroupAdmin()
        {
            //Set the licensing information for Xceed Grid for .NET
            Xceed.Grid.Licenser.LicenseKey = "XCEED-GRID-LICENSE-KEY";
            InitializeComponent();
            SetGridStyle();
        }
        #endregion
        #region === Form Event ===
        private void frmGroupAdmin_Load(object sender, EventArgs e)
        {
            // Puts the form in its idle state: the Feature tab is checked, while the grid, the
            // administrator panel and the Save and Delete buttons stay hidden or disabled until
            // GridVisible turns them back on.
            tabFeature.Checked = true;
            gridGroupAdmin.Visible = false;
            grpPanelAdministrator.Enabled = false;
            btnSave.Enabled = false;
            btnDelete.Enabled = false;
            // Cleared so that, until it is set again, CheckDuplicationRecord uses its non-wildcard
            // rules.
            this.strCurrentItem = string.Empty;

            //Initialize the Left Side List Control Size
            gridGroupAdmin.DataRowTemplate.Height = 20;
            // All eight width inputs, a name one and a group one for each of feature, server, user
            // and host, start at the same value of 245.
            IntInputFeatureName.Value = 245;
            IntInputFeatureGroup.Value = 245;
            IntInputServerName.Value = 245;
            IntInputServerGroup.Value = 245;
            IntInputUserName.Value = 245;
            IntInputUserGroup.Value = 245;
            IntInputHostName.Value = 245;
            IntInputHostGroup.Value = 245;           

            //Set Default Grid Sytle
            GroupAdminGridStyle();
        }
        #endregion
        #region === Apply Grid Style ===
        //Set Grid Stylesheet
        private void SetGridStyle()
        {
            //Style the border
            styleSheet.Grid.BorderStyle = System.Windows.Forms.BorderStyle.None;

            //Style the Grid
            styleSheet.Grid.BackColor = System.Drawing.Color.White;
            // Later elements below copy colours and fonts from the ones set earlier, so the order
            // of these assignments has to stay as it is.
            styleSheet.Grid.ForeColor = System.Drawing.Color.Black;
            styleSheet.Grid.Font = new System.Drawing.Font("Verdana", 8.25f);
            // These grid-level selection colours stay only where GroupAdminGridStyle leaves them;
            // on newer Windows versions it replaces them during Load.
            styleSheet.Grid.SelectionBackColor = System.Drawing.Color.FromArgb(87, 104, 169);
            styleSheet.Grid.SelectionForeColor = System.Drawing.Color.Black;
            styleSheet.Grid.InactiveSelectionBackColor = System.Drawing.Color.FromArgb(176, 183, 214);
            styleSheet.Grid.InactiveSelectionForeColor = System.Drawing.Color.Black;
            styleSheet.Grid.GridLineColor = System.Drawing.Color.LightGray;

            //Default color is Blue
            styleSheet.FixedFooter.ForeColor = System.Drawing.Color.FromArgb(23, 40, 111);
            styleSheet.FixedFooter.BackColor = System.Drawing.Color.FromArgb(246, 246, 251);

            // Builds a bold copy of the grid font, so footer text keeps the Verdana 8.25 face and
            // only gains weight.
            styleSheet.FixedFooter.Font = new System.Drawing.Font(styleSheet.Grid.Font, System.Drawing.FontStyle.Bold);

            //Style the Fixed Header Rows.
            styleSheet.FixedHeader.ForeColor = styleSheet.FixedFooter.ForeColor;
            // The header takes the same colour values and the same Font object as the footer, so
            // an edit to the footer lines above changes the header as well.
            styleSheet.FixedHeader.BackColor = styleSheet.FixedFooter.BackColor;
            styleSheet.FixedHeader.Font = styleSheet.FixedFooter.Font;

            //Style the Grid Footer
            styleSheet.GridFooter.BackColor = System.Drawing.Color.FromArgb(246, 246, 251);

            //Style the Grid Header
            styleSheet.GridHeader.BackColor = styleSheet.GridFooter.BackColor;

            //Style the ColumnManagerRow
            styleSheet.ColumnManagerRow.BackColor = System.Drawing.Color.FromArgb(232, 233, 239);
            styleSheet.ColumnManagerRow.ForeColor = System.Drawing.Color.FromArgb(136, 53, 1);
            // Bold from the grid font like the footer; the group-by row and the row selector pane
            // below read these column-manager values, so they must be set before them.
            styleSheet.ColumnManagerRow.Font = new System.Drawing.Font(styleSheet.Grid.Font, System.Drawing.FontStyle.Bold);

            //Style the ColumnManageRow RowSelectorPane
            styleSheet.RowSelectorPane.BackColor = styleSheet.ColumnManagerRow.BackColor;

            //Style the Grid GroupByRow
            styleSheet.GroupByRow.BackColor = System.Drawing.Color.FromArgb(197, 197, 201);
            // The group-by cells reuse the column-manager colours and font, so these three lines
            // depend on the ColumnManagerRow settings above.
            styleSheet.GroupByRow.CellBackColor = styleSheet.ColumnManagerRow.BackColor;
            styleSheet.GroupByRow.CellForeColor = styleSheet.ColumnManagerRow.ForeColor;
            styleSheet.GroupByRow.CellFont = styleSheet.ColumnManagerRow.Font;

            //Style the GroupManagerRow
            //We do not set the ForeColor on this element, as it doesn't inherit the value from the Grid element
            //hence the text of your GroupManagerRows would stay Black if you iset the ForeColor here instead of in
            //the ColumnManagerRow element
            styleSheet.GroupMargin.BackColor = System.Drawing.Color.FromArgb(236, 236, 241);
            // Copies the margin colour just set, so the group manager rows and the group margin
            // always share one background.
            styleSheet.GroupManagerRow.BackColor = styleSheet.GroupMargin.BackColor;

            //Style the Data Rows
            styleSheet.DataRows.Add(new Xceed.Grid.VisualGridElementStyle());
            // Xceed applies the DataRows styles to data rows in rotation, so with two entries rows
            // alternate: index 0 is dark blue text on a light orange background.
            styleSheet.DataRows[0].ForeColor = System.Drawing.Color.FromArgb(23, 40, 111);
            styleSheet.DataRows[0].BackColor = System.Drawing.Color.FromArgb(254, 235, 200);

            // The second style has to be added before index 1 is written below, or that indexer
            // would be out of range.
            styleSheet.DataRows.Add(new Xceed.Grid.VisualGridElementStyle());

            // Only the fore colour is set, so odd-numbered rows keep the background they inherit
            // from the Grid element, white here.
            styleSheet.DataRows[1].ForeColor = System.Drawing.Color.FromArgb(29, 50, 139);

            // Everything above only edits the stylesheet object; this call puts it on the grid, so
            // further style edits belong before it.
            gridGroupAdmin.ApplyStyleSheet(styleSheet);
        }
        #endregion
        #region === GridVisible Method ===
        /// <summary>
        /// Visible the Right Side Grid with the List
        /// </summary>
        private void GridVisible()
        {
            // Reset because the rows these flags refer to are cleared a few lines below.
            bNewRowAddCheck = false;
            bNewRowByCode = false;
            grpPanelAdministrator.Enabled = true;
            gridGroupAdmin.Visible = true;
            btnSave.Enabled = true;
            btnDelete.Enabled = true;
            btnDelete.Visible = true;
            // Rows are cleared before columns; after this the grid has no columns at all, so the
            // caller must define columns again before adding rows or calling GridSizeCall.
            gridGroupAdmin.DataRows.Clear();
            gridGroupAdmin.Columns.Clear();
        }

        /// <summary>
        /// Insert New Row at the Grid
        /// </summary>
        private void GridSizeCall()
        {
            // Uses the same height of 20 that Load sets on the data row template, so the insertion
            // row lines up with the data rows.
            insertionRow.Height = 20;
            // Clearing first keeps the shared insertionRow in the footer exactly once however
            // often this runs; any other footer rows are removed as well.
            gridGroupAdmin.FooterRows.Clear();
            gridGroupAdmin.FooterRows.Add(insertionRow);
            gridGroupAdmin.Refresh();

            // Hooks column_WidthChangedGrid only on the columns present at this moment, which is
            // why this runs after the columns are built; columns added later get no handler.
            foreach (Xceed.Grid.Column c in gridGroupAdmin.Columns)
            {
                if (c.VisibleIndex != gridGroupAdmin.Columns.Count)
                {
                    c.WidthChanged += new EventHandler(column_WidthChangedGrid);
                }               
            }
        }
        #endregion
        #region === Check Value Method ===
        /// <summary>
        /// Returns true when any row's cell in strColumnName equals strCheckValue exactly, with
        /// case counting; a null cell reads as empty. It stops at the first match and returns false
        /// for an empty collection.
        /// </summary>
        private bool CheckValue(Xceed.Grid.Collections.DataRowList DRCollection, string strColumnName, string strCheckValue)
        {
            bool bCheck = false;

            foreach(Xceed.Grid.DataRow d in DRCollection)
            {
                // Convert.ToString lets a non-text cell match its text form, e.g. an int cell
                // holding 7 matches "7".
                if(Convert.ToString(d.Cells[strColumnName].Value) == strCheckValue)
                {
                    bCheck = true;
                    break;
                }
            }

            return bCheck;
        }
        #endregion
        #region === Check Duplication Method ===
        /// <summary>
        /// Check Duplication when DataRow is added to the grid
        /// </summary>
        /// <param name="DRCollection">Grid DataRow</param>
        private bool CheckDuplicationRecord(Xceed.Grid.Collections.DataRowList DRCollection)
        {
            // Returns true as soon as one duplicate is resolved, either by removing the later row
            // or by blanking a column 1 cell; false means every pair was compared and nothing
            // changed.
            bool bCheck = false;

            // Each pair is compared once, the row at i against every row at j greater than i, so
            // the earlier row of a pair is never the one removed.
            for(int i=0; i<DRCollection.Count; i++)
            {
                Xceed.Grid.DataRow drEarlier, drLater;

                drEarlier = DRCollection[i];

                for (int j = i + 1; j < DRCollection.Count; j++)
                {
                    drLater = DRCollection[j];

                    // The wildcard modes match on two columns at once, column 1 plus a second key
                    // column, with exact case-sensitive text; a pair that matches on only one of
                    // the two is left alone.
                    if (strCurrentItem == "Wildcard Feature" || strCurrentItem == "Wildcard Server" || strCurrentItem == "Wildcard User" || strCurrentItem == "Wildcard Host")
                    {
                        // Feature mode keys on columns 1 and 3: rows ("F1", "G") and ("F1", "G")
                        // in those columns drop the later row, while ("F1", "g") is kept because
                        // case counts.
                        if (strCurrentItem == "Wildcard Feature")
                        {
                            // Both rows' cells are null-checked; a pair with a null cell is
                            // skipped rather than compared.
                            if (drLater.Cells[1].Value != null && drEarlier.Cells[1].Value != null)
                                if (drEarlier.Cells[1].Value.ToString() == drLater.Cells[1].Value.ToString())
                                    if (drLater.Cells[3].Value != null && drEarlier.Cells[3].Value != null)
                                        if (drEarlier.Cells[3].Value.ToString() == drLater.Cells[3].Value.ToString())
                                        {
                                            drLater.Remove();
                                            bCheck = true;
                                        }

                        }
                        else if (strCurrentItem == "Wildcard Host")
                        {
                            // Host mode keys on column 4 instead of column 3 as its second column.
                            if (drLater.Cells[1].Value != null && drEarlier.Cells[1].Value != null)
                                if (drEarlier.Cells[1].Value.ToString() == drLater.Cells[1].Value.ToString())
                                    if (drLater.Cells[4].Value != null && drEarlier.Cells[4].Value != null)
                                        if (drEarlier.Cells[4].Value.ToString() == drLater.Cells[4].Value.ToString())
                                        {
                                            drLater.Remove();
                                            bCheck = true;
                                        }
                        }
                        else if (strCurrentItem == "Wildcard Server")
                        {
                            // Server mode uses the same pair of columns as Feature mode, 1 and 3.
                            if (drLater.Cells[1].Value != null && drEarlier.Cells[1].Value != null)
                                if (drEarlier.Cells[1].Value.ToString() == drLater.Cells[1].Value.ToString())
                                    if (drLater.Cells[3].Value != null && drEarlier.Cells[3].Value != null)
                                        if (drEarlier.Cells[3].Value.ToString() == drLater.Cells[3].Value.ToString())
                                        {
                                            drLater.Remove();
                                            bCheck = true;
                                        }
                        }
                        else
                        {
                            // Reached only for "Wildcard User", because the enclosing test admits
                            // just the four wildcard values; it also keys on columns 1 and 3.
                            if (drLater.Cells[1].Value != null && drEarlier.Cells[1].Value != null)
                                if (drEarlier.Cells[1].Value.ToString() == drLater.Cells[1].Value.ToString())
                                    if (drLater.Cells[3].Value != null && drEarlier.Cells[3].Value != null)
                                        if (drEarlier.Cells[3].Value.ToString() == drLater.Cells[3].Value.ToString())
                                        {
                                            drLater.Remove();
                                            bCheck = true;
                                        }
                        }
                    }

                    else
                    {
                        // Outside the wildcard modes the text is compared without case via
                        // ToLower, and null cells read as empty text, so two rows both blank in
                        // column 0 count as equal. The first rule that matches wins: a repeated
                        // column 0 value, such as "Admin" followed by "admin", removes the later
                        // row.
                        if (Convert.ToString(drLater.Cells[0].Value).ToLower() == Convert.ToString(drEarlier.Cells[0].Value).ToLower())
                        {
                            drLater.Remove();
                            bCheck = true;
                        }
                        else if (Convert.ToString(drEarlier.Cells[1].Value).ToLower() == Convert.ToString(drLater.Cells[0].Value).ToLower())
                        {
                            // The earlier row's column 1 value is also the later row's column 0
                            // value, so it is blanked in the earlier row: rows ("A", "B") and
                            // ("B", "C") leave the first one as ("A", "").
                            drEarlier.Cells[1].Value = string.Empty;
                            bCheck = true;
                        }
                        else if (Convert.ToString(drEarlier.Cells[0].Value).ToLower() == Convert.ToString(drLater.Cells[1].Value).ToLower())
                        {
                            // Mirror case, blanking the later row's column 1: rows ("A", "x") and
                            // ("C", "a") leave the second one as ("C", "").
                            drLater.Cells[1].Value = string.Empty;
                            bCheck = true;
                        }
                        else if (!string.IsNullOrEmpty(Convert.ToString(drEarlier.Cells[1].Value)) && !string.IsNullOrEmpty(Convert.ToString(drLater.Cells[1].Value)) && Convert.ToString(drLater.Cells[1].Value).ToLower() == Convert.ToString(drEarlier.Cells[1].Value).ToLower())
                        {
                            // Two equal non-empty column 1 values keep only the earlier row's
                            // value; the emptiness checks stop cells that are already blank from
                            // matching each other.
                            drLater.Cells[1].Value = string.Empty;
                            bCheck = true;
                        }
                    }

                    // The return comes straight after the first change. drLater.Remove() shifts
                    // the later indices and Count, so the loops must not go on with the old
                    // positions.
                    if (bCheck)
                        return bCheck;
                }

                if (bCheck)
                    return bCheck;
            }

            return bCheck;
        }
        #endregion
        #region === User List Box Method ===
        /// <summary>
        /// Refills both user lists from a new data object, then calls UserAndUserGroupList; the
        /// lists are cleared first so that repeated calls don't stack entries.
        /// </summary>
        private void UserListBox()
        {
            ribBarUserName.Enabled = true;
            ribBarUserGroup.Enabled = true;
            lBoxUserName.Items.Clear();
            lBoxUserGroup.Items.Clear();
            objclsGroupAdminData = new clsGroupAdminData();

            // Each result must carry at least one table, because Tables[0] throws on a DataSet
            // with none; the user rows are read through their UserName column.
            DataSet ds = objclsGroupAdminData.GetUserList();
            if (ds.Tables[0].Rows.Count > 0)
            {
                foreach (System.Data.DataRow userlist in ds.Tables[0].Rows)
                {
                    lBoxUserName.Items.Add(userlist["UserName"]);
                }
            }

            // Group entries come from the GroupName column of this second query's first table.
            DataSet ds2 = objclsGroupAdminData.GetUserGroupList();
            if (ds2.Tables[0].Rows.Count > 0)
            {
                foreach (System.Data.DataRow grouplist in ds2.Tables[0].Rows)
                {
                    lBoxUserGroup.Items.Add(grouplist["GroupName"]);
                }
            }
            // Runs only after both list boxes have been filled.
            UserAndUserGroupList();
        }
        #endregion
        #region === Host List Box Method ===
        /// <summary>
        /// Does for hosts what UserListBox does for users: it clears and refills the two host lists
        /// from a new data object, then calls HostAndHostGroupList.
        /// </summary>
        private void HostListBox()
        {
            ribBarHostName.Enabled = true;
            ribBarHostGroup.Enabled = true;
            lBoxHostName.Items.Clear();
            lBoxHostGroup.Items.Clear();
            objclsGroupAdminData = new clsGroupAdminData();

            // Tables[0] throws if the DataSet has no table; the host rows are read through their
            // HostName column, and the group rows below through HostGroupName.
            DataSet ds = objclsGroupAdminData.GetHostList();
            if (ds.Tables[0].Rows.Count > 0)
            {
                foreach (System.Data.DataRow hostlist in ds.Tables[0].Rows)
                {
                    lBoxHostName.Items.Add(hostlist["HostName"]);
                }
            }

            DataSet ds2 = objclsGroupAdminData.GetHostGroupList();
            if (ds2.Tables[0].Rows.Count > 0)
            {
                foreach (System.Data.DataRow hostgrouplist in ds2.Tables[0].Rows)
                {
                    lBoxHostGroup.Items.Add(hostgrouplist["HostGroupName"]);
                }
            }
            HostAndHostGroupList();
        }
        #endregion
        #region === Main Grid Style Method ===
        /// <summary>
        /// Runs from Load, after the constructor has applied the stylesheet, so the values set here
        /// are the ones left on the grid. On NT-family systems whose major version is 6 or 10,
        /// anything but 3, 4 or 5, selection becomes black text on Snow and the selection visual
        /// style blue text on Snow. On version 5 or a non-NT platform the stylesheet colours stay.
        /// </summary>
        private void GroupAdminGridStyle()
        {
            try
            {
                if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                    if (Environment.OSVersion.Version.Major != 3 && Environment.OSVersion.Version.Major != 4
                        && Environment.OSVersion.Version.Major != 5)
                    {
                        gridGroupAdmin.SelectionBackColor = System.Drawing.Color.Snow;
                        gridGroupAdmin.SelectionForeColor = System.Drawing.Color.Black;
                        gridGroupAdmin.SelectionVisualStyle.BackColor = System.Drawing.Color.Snow;
                        gridGroupAdmin.SelectionVisualStyle.ForeColor = System.Drawing.Color.Blue;
                    }
            }
            catch (Exception ex)
            {
                // An exception from the version query or the colour assignments is shown in a
                // dialog instead of escaping the Load handler.
                MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }
        #endregion
    }
}
