// Stand-in for the DevComponents DotNetBar styling types this program sets: enums and style
// holders. The values are kept as set; the stand-in controls draw in plain Windows Forms style.
using System.Drawing;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Each enum here holds only the values the program sets, while DotNetBar's eDotNetBarStyle,
    /// for one, also has styles such as Office2003 and VS2005, so these members' numbers need not
    /// match the library's.
    /// </summary>
    public enum eCornerType { Square, Rounded }
    public enum eDotNetBarStyle { Office2007 }
    public enum eButtonStyle { ImageAndText }
    public enum eImagePosition { Top }
    public enum eOrientation { Vertical }
    public enum eHorizontalItemsAlignment { Center }
    public enum eMenuVisibility { VisibleAlways }
    public enum eColorSchemePart { PanelBackground, PanelBackground2, PanelBorder, PanelText, ItemText, BarBackground, ItemPressedBackground, ItemPressedBackground2 }
    public enum eStyleBorderType { Solid }
    public enum eStyleTextAlignment { Center, Near }
    public enum eHotTrackingStyle { Image }
    public enum eButtonColor { OrangeWithBackground }
    public enum eSplitterStyle { Office2007 }

    public class ElementStyle
    {
        public Color BackColor { get; set; }
        public Color BackColor2 { get; set; }
        public int BackColorGradientAngle { get; set; }
        public eColorSchemePart BackColorSchemePart { get; set; }
        public eColorSchemePart BackColor2SchemePart { get; set; }
        public eStyleBorderType BorderBottom { get; set; }
        public eStyleBorderType BorderLeft { get; set; }
        public eStyleBorderType BorderRight { get; set; }
        public eStyleBorderType BorderTop { get; set; }
        public int BorderBottomWidth { get; set; }
        public int BorderLeftWidth { get; set; }
        public int BorderRightWidth { get; set; }
        public int BorderTopWidth { get; set; }
        public Color BorderColor { get; set; }
        public eColorSchemePart BorderColorSchemePart { get; set; }
        public string Class { get; set; }
        public int CornerDiameter { get; set; }
        public eCornerType CornerType { get; set; }
        public eStyleTextAlignment TextAlignment { get; set; }
        public Color TextColor { get; set; }
        public eColorSchemePart TextColorSchemePart { get; set; }
        public eStyleTextAlignment TextLineAlignment { get; set; }
        public Color TextShadowColor { get; set; }
        public Point TextShadowOffset { get; set; }
    }

    public class RibbonSystemText
    {
        public string MaximizeRibbonText { get; set; }
        public string MinimizeRibbonText { get; set; }
        public string QatAddItemText { get; set; }
        public string QatCustomizeMenuLabel { get; set; }
        public string QatCustomizeText { get; set; }
        public string QatDialogAddButton { get; set; }
        public string QatDialogCancelButton { get; set; }
        public string QatDialogCaption { get; set; }
        public string QatDialogCategoriesLabel { get; set; }
        public string QatDialogOkButton { get; set; }
        public string QatDialogPlacementCheckbox { get; set; }
        public string QatDialogRemoveButton { get; set; }
        public string QatPlaceAboveRibbonText { get; set; }
        public string QatPlaceBelowRibbonText { get; set; }
        public string QatRemoveItemText { get; set; }
    }
}

// Namespaces the program imports without using anything from them.
namespace DevComponents.DotNetBar.Rendering
{
    internal static class NamespaceMarker { }
}

namespace DevComponents.Instrumentation
{
    internal static class NamespaceMarker { }
}
