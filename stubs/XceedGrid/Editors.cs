// Stand-in for the Xceed editors this program uses: a combo box whose items become a grid
// column's drop-down list through ComboBoxEditor.
using System.Drawing;
using System.Windows.Forms;

namespace Xceed.Editors
{
    public class WinComboBox : ComboBox
    {
        public bool AllowFreeText
        {
            get { return DropDownStyle != ComboBoxStyle.DropDownList; }
            set { DropDownStyle = value ? ComboBoxStyle.DropDown : ComboBoxStyle.DropDownList; }
        }

        public Size DropDownSize
        {
            get { return new Size(DropDownWidth, DropDownHeight); }
            set { DropDownWidth = value.Width; DropDownHeight = value.Height; }
        }
    }
}

namespace Xceed.Grid.Editors
{
    public class ComboBoxEditor
    {
        public ComboBoxEditor() { }

        public ComboBoxEditor(Xceed.Editors.WinComboBox template)
        {
            Template = template;
        }

        internal Xceed.Editors.WinComboBox Template { get; }
    }
}

// A namespace the program imports without using anything from it.
namespace Xceed.UI
{
    internal static class NamespaceMarker { }
}
