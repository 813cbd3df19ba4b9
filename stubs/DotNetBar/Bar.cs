// Stand-in for DevComponents DotNetBar (not the real library): a tool bar or status bar that
// shows its items in a Windows Forms StatusStrip, so that a Stretch label can take the free width.
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class Bar : Control, ISupportInitialize
    {
        private readonly StatusStrip _strip = new StatusStrip();
        private bool _initializing;
        private eGrabHandleStyle _grabHandleStyle;

        public Bar()
        {
            Items = new SubItemsCollection(ItemsChanged);
            _strip.Dock = DockStyle.Fill;
            _strip.SizingGrip = false;
            _strip.ShowItemToolTips = true;
            Controls.Add(_strip);
        }

        public SubItemsCollection Items { get; private set; }
        public bool AntiAlias { get; set; }
        public Color SingleLineColor { get; set; }
        public bool Stretch { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public bool ThemeAware { get; set; }
        public eBarType BarType { get; set; }
        public int PaddingTop { get; set; }
        public int PaddingBottom { get; set; }

        /// <summary>A resize handle shows as the status strip's sizing grip.</summary>
        public eGrabHandleStyle GrabHandleStyle
        {
            get { return _grabHandleStyle; }
            set { _grabHandleStyle = value; _strip.SizingGrip = value == eGrabHandleStyle.ResizeHandle; }
        }

        public void BeginInit()
        {
            _initializing = true;
        }

        public void EndInit()
        {
            _initializing = false;
            ItemsChanged();
        }

        private void ItemsChanged()
        {
            if (!_initializing)
                Items.Fill(_strip.Items, false);
        }
    }
}
