// Stand-in for DevComponents DotNetBar (not the real library): the ribbon form, style manager,
// ribbon control, shapes and enums that PririTo uses, on plain Windows Forms. Style values
// are kept but change nothing; the theme of the real library is not drawn.
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public enum eDotNetBarStyle { Office2007, StyleManagerControlled }
    public enum eStyle { Office2010Silver }
    public enum eCornerType { Square }
    public enum eBarType { StatusBar }
    public enum eGrabHandleStyle { None, ResizeHandle }
    public enum eButtonStyle { Default, ImageAndText }
    public enum eButtonColor { OrangeWithBackground }
    public enum ePopupSide { Bottom }
    public enum eButtonTextAlignment { Left }

    /// <summary>A form that hosts ribbon controls; glass is never drawn here.</summary>
    public class Office2007RibbonForm : Form
    {
        public bool EnableGlass { get; set; }
    }

    /// <summary>Holds the style that the controls of a form would share.</summary>
    public class StyleManager : Component
    {
        public StyleManager(IContainer container)
        {
            container.Add(this);
        }

        public eStyle ManagerStyle { get; set; }
    }

    /// <summary>Background settings of a control.</summary>
    public class ElementStyle
    {
        public string Class { get; set; }
        public eCornerType CornerType { get; set; }
    }

    /// <summary>The ribbon strip at the top of a form; it shows the form's caption when CaptionVisible is set.</summary>
    public class RibbonControl : Control
    {
        public RibbonControl()
        {
            BackgroundStyle = new ElementStyle();
            CaptionFont = SystemFonts.CaptionFont;
        }

        public ElementStyle BackgroundStyle { get; private set; }
        public Font CaptionFont { get; set; }
        public Font KeyTipsFont { get; set; }
        public bool CaptionVisible { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public int TabGroupHeight { get; set; }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var form = FindForm();
            if (CaptionVisible && form != null)
                TextRenderer.DrawText(e.Graphics, form.Text, CaptionFont, ClientRectangle, ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
        }
    }

    /// <summary>The outline of a button.</summary>
    public class ShapeDescriptor
    {
    }

    /// <summary>A rectangle with rounded corners of the given radius.</summary>
    public class RoundRectangleShapeDescriptor : ShapeDescriptor
    {
        public RoundRectangleShapeDescriptor(int cornerSize)
        {
            CornerSize = cornerSize;
        }

        public int CornerSize { get; private set; }
    }
}

namespace DevComponents.AdvTree
{
    // 005 imports this namespace but uses none of its types; this keeps the namespace in the assembly.
    internal static class NamespaceHolder
    {
    }
}
