// Stand-in for the DevComponents DotNetBar ribbon this program uses: a strip of tab buttons
// (with the quick-access buttons before them and each tab group's title before its tabs) above
// the tabs' panels. Clicking a tab selects it: its panel shows, the others hide, and
// SelectedRibbonTabChanged is raised. Ribbon bars lay out their buttons in columns and show
// their text as a caption at the bottom.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class RibbonControl : Panel
    {
        private const int StripHeight = 30;
        private readonly FlowLayoutPanel strip = new FlowLayoutPanel { Height = StripHeight, WrapContents = false };
        private RibbonTabItem selected;

        public RibbonControl()
        {
            Controls.Add(strip);
            Items.Added = item =>
            {
                if (item is RibbonTabItem tab)
                    tab.Ribbon = this;
                BuildTabStrip();
            };
            QuickToolbarItems.Added = item => BuildTabStrip();
        }

        public ItemCollection Items { get; } = new ItemCollection();
        public ItemCollection QuickToolbarItems { get; } = new ItemCollection();
        public List<RibbonTabItemGroup> TabGroups { get; } = new List<RibbonTabItemGroup>();
        public RibbonSystemText SystemText { get; } = new RibbonSystemText();
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public bool CaptionVisible { get; set; }
        public Font KeyTipsFont { get; set; }
        public bool MouseWheelTabScrollEnabled { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public int TabGroupHeight { get; set; }
        /// <summary>
        /// CaptionVisible and TabGroupsVisible are only stored here. BuildTabStrip shows each
        /// group's title whatever TabGroupsVisible holds, while DotNetBar hides the tab groups when
        /// it is false.
        /// </summary>
        public bool TabGroupsVisible { get; set; }
        public RibbonTabItem SelectedRibbonTabItem => selected;
        public event EventHandler SelectedRibbonTabChanged;

        /// <summary>The panels dock in the area below the tab strip.</summary>
        public override Rectangle DisplayRectangle
        {
            get
            {
                Rectangle area = base.DisplayRectangle;
                return new Rectangle(area.X, area.Y + StripHeight, area.Width, Math.Max(0, area.Height - StripHeight));
            }
        }

        protected override void OnLayout(LayoutEventArgs e)
        {
            base.OnLayout(e);
            strip.SetBounds(0, 0, ClientSize.Width, StripHeight);
        }

        internal void BuildTabStrip()
        {
            strip.SuspendLayout();
            strip.Controls.Clear();
            foreach (BaseItem item in QuickToolbarItems)
                if (item is ButtonItem button)
                    strip.Controls.Add(button.View);
            RibbonTabItemGroup group = null;
            foreach (RibbonTabItem tab in Items.OfType<RibbonTabItem>())
            {
                if (tab.Group != null && tab.Group != group)
                    strip.Controls.Add(tab.Group.View);
                group = tab.Group;
                strip.Controls.Add(tab.View);
            }
            strip.ResumeLayout();
        }

        internal void SelectTab(RibbonTabItem tab)
        {
            if (selected == tab)
                return;
            selected = tab;
            foreach (RibbonTabItem other in Items.OfType<RibbonTabItem>())
                if (other != tab)
                    other.Checked = false;
            ShowSelectedPanel();
            // A tab the designer code checks before the ribbon is shown is selected without the event.
            if (IsHandleCreated)
                SelectedRibbonTabChanged?.Invoke(this, EventArgs.Empty);
        }

        internal void ShowSelectedPanel()
        {
            foreach (RibbonTabItem tab in Items.OfType<RibbonTabItem>())
                if (tab.Panel != null)
                    tab.Panel.Visible = tab == selected;
        }
    }

    public class RibbonPanel : Panel
    {
        public eDotNetBarStyle ColorSchemeStyle { get; set; }
        public ElementStyle Style { get; } = new ElementStyle();
        public ElementStyle StyleMouseDown { get; } = new ElementStyle();
        public ElementStyle StyleMouseOver { get; } = new ElementStyle();
    }

    public class RibbonBar : Panel
    {
        private readonly Label caption = new Label { Dock = DockStyle.Bottom, Height = 18, TextAlign = ContentAlignment.MiddleCenter, ForeColor = SystemColors.GrayText };

        public RibbonBar()
        {
            BorderStyle = BorderStyle.FixedSingle;
            Controls.Add(caption);
            Items.Added = Attach;
        }

        public ItemCollection Items { get; } = new ItemCollection();
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle BackgroundMouseOverStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyle { get; } = new ElementStyle();
        public ElementStyle TitleStyleMouseOver { get; } = new ElementStyle();
        /// <summary>
        /// AutoOverflowEnabled and ResizeItemsToFit are only stored. OnLayout below widens the bar
        /// to fit every column, where DotNetBar's overflow collapses a bar that lacks room.
        /// </summary>
        public bool AutoOverflowEnabled { get; set; }
        public bool ContainerControlProcessDialogKey { get; set; }
        public bool DragDropSupport { get; set; }
        public string LicenseKey { get; set; }
        public bool ResizeItemsToFit { get; set; }
        public eDotNetBarStyle Style { get; set; }

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            caption.Text = Text;
        }

        /// <summary>Buttons become child controls, also those added to a container later.</summary>
        private void Attach(BaseItem item)
        {
            if (item is ButtonItem button)
                Controls.Add(button.View);
            item.SubItems.Added = Attach;
            foreach (BaseItem inner in item.SubItems)
                Attach(inner);
            PerformLayout();
        }

        /// <summary>Each button, or each container's buttons stacked, takes one column.</summary>
        protected override void OnLayout(LayoutEventArgs e)
        {
            base.OnLayout(e);
            int x = 3, height = ClientSize.Height - caption.Height - 6;
            foreach (BaseItem item in Items)
            {
                List<ButtonItem> column = item is ButtonItem button ? new List<ButtonItem> { button } : item.Buttons().ToList();
                if (column.Count == 0)
                    continue;
                int width = Math.Max(70, column.Max(b => b.View.PreferredSize.Width));
                for (int i = 0; i < column.Count; i++)
                {
                    column[i].View.AutoSize = false;
                    column[i].View.SetBounds(x, 3 + i * height / column.Count, width, height / column.Count - 2);
                }
                x += width + 3;
            }
            if (x > 3 && Width < x + 2)
                Width = x + 2;
        }
    }
}
