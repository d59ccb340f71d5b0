// Stand-in for the DevComponents DotNetBar items this program uses. Items are components; a
// ButtonItem is shown as a plain Windows Forms Button that the ribbon or ribbon bar holding it
// lays out. Clicking the button raises the item's Click; Text, Checked, Enabled and Visible show.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ItemCollection : Collection<BaseItem>
    {
        internal Action<BaseItem> Added;

        public void AddRange(BaseItem[] items)
        {
            foreach (BaseItem item in items)
                Add(item);
        }

        protected override void InsertItem(int index, BaseItem item)
        {
            base.InsertItem(index, item);
            Added?.Invoke(item);
        }
    }

    public class BaseItem : Component
    {
        private string text = string.Empty;
        private bool visible = true, enabled = true;

        public string Name { get; set; }
        public object Tag { get; set; }
        public ItemCollection SubItems { get; } = new ItemCollection();
        public event EventHandler Click;

        public string Text
        {
            get { return text; }
            set { text = value ?? string.Empty; Sync(); }
        }

        public bool Visible
        {
            get { return visible; }
            set { visible = value; Sync(); }
        }

        public bool Enabled
        {
            get { return enabled; }
            set { enabled = value; Sync(); }
        }

        internal virtual void Sync() { }

        internal void RaiseClick()
        {
            Click?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>The program compares an item's ToString() with its text.</summary>
        public override string ToString()
        {
            return Text;
        }

        /// <summary>This item's ButtonItems and those of its containers, in order.</summary>
        internal IEnumerable<ButtonItem> Buttons()
        {
            foreach (BaseItem item in SubItems)
            {
                if (item is ButtonItem button)
                    yield return button;
                else
                    foreach (ButtonItem inner in item.Buttons())
                        yield return inner;
            }
        }
    }

    public class ButtonItem : BaseItem
    {
        private bool isChecked;
        internal readonly Button View = new Button { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, UseVisualStyleBackColor = true };

        public ButtonItem()
        {
            View.Click += (sender, e) => OnViewClick();
        }

        public bool Checked
        {
            get { return isChecked; }
            set { isChecked = value; Sync(); OnCheckedChanged(); }
        }

        public eButtonStyle ButtonStyle { get; set; }
        public Icon Icon { get; set; }
        public Image Image { get; set; }
        public int ImagePaddingHorizontal { get; set; }
        public int ImagePaddingVertical { get; set; }
        public eImagePosition ImagePosition { get; set; }
        public bool SplitButton { get; set; }
        public int SubItemsExpandWidth { get; set; }
        public eButtonColor ColorTable { get; set; }

        internal override void Sync()
        {
            View.Text = Text;
            View.Visible = Visible;
            View.Enabled = Enabled;
            View.BackColor = isChecked ? Color.FromArgb(255, 213, 140) : SystemColors.Control;
            View.UseVisualStyleBackColor = !isChecked;
        }

        internal virtual void OnCheckedChanged() { }

        /// <summary>A button with sub-items opens them as a menu; any other raises Click.</summary>
        internal virtual void OnViewClick()
        {
            var menu = new ContextMenuStrip();
            foreach (ButtonItem item in Buttons().Where(button => button.Visible))
            {
                ButtonItem target = item;
                menu.Items.Add(item.Text, null, (sender, e) => target.RaiseClick());
            }
            if (menu.Items.Count > 0)
                menu.Show(View, 0, View.Height);
            else
                RaiseClick();
        }
    }

    public class RibbonTabItem : ButtonItem
    {
        private RibbonPanel panel;
        private RibbonTabItemGroup group;
        internal RibbonControl Ribbon;

        public RibbonPanel Panel
        {
            get { return panel; }
            set { panel = value; Ribbon?.ShowSelectedPanel(); }
        }

        public RibbonTabItemGroup Group
        {
            get { return group; }
            set { group = value; Ribbon?.BuildTabStrip(); }
        }

        internal override void OnCheckedChanged()
        {
            if (Checked)
                Ribbon?.SelectTab(this);
        }

        internal override void OnViewClick()
        {
            Checked = true;
            RaiseClick();
        }
    }

    public class Office2007StartButton : ButtonItem
    {
        public bool AutoExpandOnClick { get; set; }
        public bool CanCustomize { get; set; }
        public eHotTrackingStyle HotTrackingStyle { get; set; }
        public bool ShowSubItems { get; set; }
    }

    public class ItemContainer : BaseItem
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyle { get; } = new ElementStyle();
        /// <summary>
        /// LayoutOrientation, HorizontalItemAlignment, ItemSpacing and MinimumSize are only stored.
        /// RibbonBar stacks a container's buttons in one column whatever they hold, while
        /// DotNetBar's ItemContainer arranges its items by them.
        /// </summary>
        public eOrientation LayoutOrientation { get; set; }
        public eHorizontalItemsAlignment HorizontalItemAlignment { get; set; }
        public int ItemSpacing { get; set; }
        public Size MinimumSize { get; set; }
    }

    /// <summary>Holds a control that its ribbon bar already places itself.</summary>
    public class ControlContainerItem : BaseItem
    {
        public bool AllowItemResize { get; set; }
        public Control Control { get; set; }
        public eMenuVisibility MenuVisibility { get; set; }
    }

    /// <summary>
    /// A LabelItem shows nothing in this stub, because RibbonBar.Attach and
    /// RibbonControl.BuildTabStrip place only ButtonItem views, whereas a DotNetBar LabelItem
    /// displays its Text.
    /// </summary>
    public class LabelItem : BaseItem { }

    /// <summary>
    /// This item is not shown in this stub, since BuildTabStrip adds only the ButtonItems of
    /// QuickToolbarItems. In DotNetBar it gives the quick access toolbar its customize menu.
    /// </summary>
    public class QatCustomizeItem : BaseItem { }

    public class RibbonTabItemGroup : Component
    {
        internal readonly Label View = new Label { AutoSize = true, Margin = new Padding(8, 8, 0, 0), ForeColor = SystemColors.GrayText };

        public string Name { get; set; }
        public ElementStyle Style { get; } = new ElementStyle();

        public string GroupTitle
        {
            get { return View.Text; }
            set { View.Text = value; }
        }
    }
}
