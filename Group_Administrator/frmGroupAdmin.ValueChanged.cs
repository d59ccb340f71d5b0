/*
 * Validates edits in the wildcard lists and resizes the left-side list boxes from their width
 * inputs. The cell handler reads the shared strCurrentItem to decide whether the Wildcard column
 * needs checking. It also sets the shared bNewRowAddCheck flag, which GridVisible resets to false
 * when a new list is shown. Each width handler pairs one IntegerInput with one list box and the
 * ribbon bar that holds it.
 */
using System;
using System.Windows.Forms;

namespace Group_Administrator
{
    partial class frmGroupAdmin
    {
        /// <summary>
        /// Runs on every cell edit. Only the four wildcard modes are checked, and only in the
        /// column titled "Wildcard"; all other edits just set the flag.
        /// </summary>
        private void dataRowTemplate1_CellValueChanged(object sender, EventArgs e)
        {
            try
            {
                // strCurrentItem is matched exactly, so any other value, including an empty
                // string, skips validation.
                if (strCurrentItem == "Wildcard Feature" || strCurrentItem == "Wildcard Server" || strCurrentItem == "Wildcard User" || strCurrentItem == "Wildcard Host")
                {
                    if (gridGroupAdmin.CurrentCell != null)
                    {
                        if (gridGroupAdmin.CurrentCell.ParentColumn.Title == "Wildcard")
                        {
                            // Convert.ToString turns a null cell into an empty string, so a null
                            // value is rejected too. For example, "abc" is rejected and cleared,
                            // while "ab*" or "a?c" is kept.
                            if (!Convert.ToString(gridGroupAdmin.CurrentCell.Value).Contains("*") && !Convert.ToString(gridGroupAdmin.CurrentCell.Value).Contains("?"))
                            {
                                DevComponents.DotNetBar.MessageBoxEx.Show(this, "Please enter valid wildcard value.", "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                // Setting Value below raises CellValueChanged again. The empty
                                // value would also fail the check and show the message a second
                                // time, so the handler is detached first.
                                dataRowTemplate1.CellValueChanged -= new System.EventHandler(this.dataRowTemplate1_CellValueChanged);
                                gridGroupAdmin.CurrentCell.Value = string.Empty;
                                // Reattached straight after clearing, so later edits are still
                                // validated.
                                dataRowTemplate1.CellValueChanged += new System.EventHandler(this.dataRowTemplate1_CellValueChanged);
                            }
                        }
                    }
                }
                // This is set after every edit, including one that was just rejected and cleared.
                bNewRowAddCheck = true;

            }
            catch (Exception ex)
            {
                // Any exception is only shown in a message box, and the handler then returns
                // normally.
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Values outside 115 to 500 are ignored and the widths stay as they were. For example, 245
        /// gives a list box width of 245 and a ribbon bar width of 258, since the bar is kept 13
        /// wider than its list.
        /// </summary>
        private void IntInputFeatureName_ValueChanged_1(object sender, EventArgs e)
        {
            try
            {
                if (IntInputFeatureName.Value >= 115 && IntInputFeatureName.Value <= 500)
                {
                    lBoxFeatureName.Width = IntInputFeatureName.Value;
                    ribBarFeatureName.Width = IntInputFeatureName.Value + 13;
                }
            }
            catch (Exception ex)
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Works the same way as the feature name handler, for the feature group list and its bar.
        /// </summary>
        private void IntInputFeatureGroup_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                if (IntInputFeatureGroup.Value >= 115 && IntInputFeatureGroup.Value <= 500)
                {
                    lBoxFeatureGroup.Width = IntInputFeatureGroup.Value;
                    ribBarFeatureGroup.Width = IntInputFeatureGroup.Value + 13;
                }
            }
            catch (Exception ex)
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Works the same way as the feature name handler, for the server name list and its bar.
        /// </summary>
        private void IntInputServerName_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                if (IntInputServerName.Value >= 115 && IntInputServerName.Value <= 500)
                {
                    lBoxServerName.Width = IntInputServerName.Value;
                    ribBarServerName.Width = IntInputServerName.Value + 13;
                }
            }
            catch (Exception ex)
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Works the same way as the feature name handler, for the server group list and its bar.
        /// </summary>
        private void IntInputServerGroup_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                if (IntInputServerGroup.Value >= 115 && IntInputServerGroup.Value <= 500)
                {
                    lBoxServerGroup.Width = IntInputServerGroup.Value;
                    ribBarServerGroup.Width = IntInputServerGroup.Value + 13;
                }
            }
            catch (Exception ex)
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Works the same way as the feature name handler, for the user name list and its bar.
        /// </summary>
        private void IntInputUserName_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                if (IntInputUserName.Value >= 115 && IntInputUserName.Value <= 500)
                {
                    lBoxUserName.Width = IntInputUserName.Value;
                    ribBarUserName.Width = IntInputUserName.Value + 13;
                }
            }
            catch (Exception ex)
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Works the same way as the feature name handler, for the user group list and its bar.
        /// </summary>
        private void IntInputUserGroup_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                if (IntInputUserGroup.Value >= 115 && IntInputUserGroup.Value <= 500)
                {
                    lBoxUserGroup.Width = IntInputUserGroup.Value;
                    ribBarUserGroup.Width = IntInputUserGroup.Value + 13;
                }
            }
            catch (Exception ex)
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Works the same way as the feature name handler, for the host name list and its bar.
        /// </summary>
        private void IntInputHostName_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                if (IntInputHostName.Value >= 115 && IntInputHostName.Value <= 500)
                {
                    lBoxHostName.Width = IntInputHostName.Value;
                    ribBarHostName.Width = IntInputHostName.Value + 13;
                }
            }
            catch (Exception ex)
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Works the same way as the feature name handler, for the host group list and its bar.
        /// Like the others, it accepts only 115 to 500.
        /// </summary>
        private void IntInputHostGroup_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                if (IntInputHostGroup.Value >= 115 && IntInputHostGroup.Value <= 500)
                {
                    lBoxHostGroup.Width = IntInputHostGroup.Value;
                    ribBarHostGroup.Width = IntInputHostGroup.Value + 13;
                }
            }
            catch (Exception ex)
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ex.Message, "FENROTOR Group Admin", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
        }
    }
}
