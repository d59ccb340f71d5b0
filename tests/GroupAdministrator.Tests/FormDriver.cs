using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using Group_Administrator;
using Xceed.Grid;

namespace GroupAdministrator.Tests
{
    /// <summary>
    /// Drives the Group Administrator's window as a user does: the ribbon's tabs and buttons, the
    /// grid's cells, insertion row and row headers, the list boxes, and the dialogs that come up.
    /// </summary>
    public static class FormDriver
    {
        /// <summary>Creates the window as Program does and shows it.</summary>
        public static frmGroupAdmin Open()
        {
            var form = new frmGroupAdmin();
            Run(form, form.Show);
            return form;
        }

        /// <summary>Closes the window, answering its prompt to save.</summary>
        public static void Close(Form form, string answer = "No")
        {
            Run(form, form.Close, answer);
            form.Dispose();
        }

        public static IEnumerable<Control> Controls(Control parent)
        {
            foreach (Control child in parent.Controls)
            {
                yield return child;
                foreach (Control inner in Controls(child))
                    yield return inner;
            }
        }

        /// <summary>
        /// Runs the action and returns the dialogs it showed over the form. Each dialog takes the
        /// next answer: a message box the button of that text (any other message box is closed), a
        /// file dialog the answer as the file name, then Open. A dialog still open after five
        /// seconds is closed.
        /// </summary>
        public static List<Form> Run(Form form, Action action, params string[] answers)
        {
            var shown = new List<Form>();
            var pending = new Queue<string>(answers);
            int ticks = 0;
            using (var timer = new Timer { Interval = 100 })
            {
                timer.Tick += (sender, e) =>
                {
                    ticks++;
                    foreach (Form other in Application.OpenForms.Cast<Form>().Where(other => other != form && other.Visible).ToList())
                    {
                        if (!shown.Contains(other))
                        {
                            shown.Add(other);
                            ticks = 0;
                            Answer(other, pending);
                        }
                        else if (ticks > 50)
                        {
                            other.Close();
                        }
                    }
                };
                timer.Start();
                action();
            }
            return shown;
        }

        /// <summary>The texts of the message boxes among the dialogs shown.</summary>
        public static List<string> Messages(IEnumerable<Form> shown)
        {
            FieldInfo text = typeof(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
            return shown.Where(dialog => text.DeclaringType.IsInstanceOfType(dialog)).Select(dialog => (string)text.GetValue(dialog)).ToList();
        }

        public static List<Form> ClickTab(Form form, string group, string tab, params string[] answers)
        {
            Control strip = Controls(form).OfType<Label>().Single(label => label.Text == group && label.Parent is FlowLayoutPanel).Parent;
            List<Control> items = strip.Controls.Cast<Control>().ToList();
            Button button = items.Skip(items.FindIndex(item => item.Text == group)).OfType<Button>().First(item => item.Text == tab);
            return Run(form, button.PerformClick, answers);
        }

        /// <summary>Clicks a shown button of the ribbon or the panel below the grid.</summary>
        public static List<Form> Click(Form form, string text, params string[] answers)
        {
            Button button = Controls(form).OfType<Button>().Single(item => item.Text == text && item.Visible && item.Enabled && (item.Parent is RibbonBar || item is ButtonX));
            return Run(form, button.PerformClick, answers);
        }

        public static GridControl Grid(Form form)
        {
            return Controls(form).OfType<GridControl>().Single();
        }

        /// <summary>The grid's data rows: each row's cell values by column title.</summary>
        public static List<Dictionary<string, object>> Rows(Form form)
        {
            GridControl grid = Grid(form);
            return grid.DataRows.Select(row => grid.Columns.ToDictionary(column => column.Title, column => row.Cells[column.Index].Value)).ToList();
        }

        public static Dictionary<string, object> Row(Form form, string column, object value)
        {
            return Rows(form).Single(row => Equals(row[column], value));
        }

        /// <summary>
        /// Types into a cell, or picks the item of a combo cell, and leaves it. Row -1 is the
        /// insertion row; the row it starts is the last data row.
        /// </summary>
        public static List<Form> Enter(Form form, int row, string column, string text, params string[] answers)
        {
            DataGridView view = Controls(Grid(form)).OfType<DataGridView>().Single();
            DataGridViewColumn target = view.Columns.Cast<DataGridViewColumn>().Single(item => item.HeaderText == column);
            return Run(form, () =>
            {
                view.CurrentCell = view.Rows[row < 0 ? view.Rows.Count - 1 : row].Cells[target.Index];
                view.BeginEdit(true);
                if (view.EditingControl is ComboBox combo)
                    combo.SelectedItem = text;
                else
                    view.EditingControl.Text = text;
                view.EndEdit();
            }, answers);
        }

        /// <summary>Fills a new row through the insertion row: pairs of column title and text.</summary>
        public static List<Form> Add(Form form, params string[] cells)
        {
            var shown = Enter(form, -1, cells[0], cells[1]);
            int row = Grid(form).DataRows.Count - 1;
            for (int i = 2; i < cells.Length; i += 2)
                shown.AddRange(Enter(form, row, cells[i], cells[i + 1]));
            return shown;
        }

        /// <summary>Selects rows by their row headers.</summary>
        public static void Select(Form form, params int[] rows)
        {
            DataGridView view = Controls(Grid(form)).OfType<DataGridView>().Single();
            view.ClearSelection();
            foreach (int row in rows)
                view.Rows[row].Selected = true;
        }

        public static int IndexOf(Form form, string column, object value)
        {
            return Rows(form).FindIndex(row => Equals(row[column], value));
        }

        /// <summary>Selects items in the list box of the shown ribbon bar of that title.</summary>
        public static void Pick(Form form, string bar, params string[] items)
        {
            ListBox list = Controls(form).OfType<RibbonBar>().Single(item => item.Text == bar && item.Visible).Controls.OfType<ListBox>().Single();
            list.ClearSelected();
            foreach (string item in items)
                list.SetSelected(list.Items.IndexOf(item), true);
        }

        public static List<string> Items(Form form, string bar)
        {
            ListBox list = Controls(form).OfType<RibbonBar>().Single(item => item.Text == bar && item.Visible).Controls.OfType<ListBox>().Single();
            return list.Items.Cast<object>().Select(Convert.ToString).ToList();
        }

        private static void Answer(Form dialog, Queue<string> answers)
        {
            ComboBox fileName = Controls(dialog).OfType<ComboBox>().FirstOrDefault(item => item.GetType() == typeof(ComboBox) && item.DropDownStyle == ComboBoxStyle.DropDown);
            if (fileName != null && answers.Count > 0)
            {
                fileName.Text = answers.Dequeue();
                Controls(dialog).OfType<Button>().Single(item => item.Text.Replace("&", "") == "Open").PerformClick();
                return;
            }
            Button button = answers.Count == 0 ? null : Controls(dialog).OfType<Button>().FirstOrDefault(item => item.Text.Replace("&", "") == answers.Peek());
            if (button == null)
            {
                dialog.Close();
                return;
            }
            answers.Dequeue();
            button.PerformClick();
        }
    }
}
