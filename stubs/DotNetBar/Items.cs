// Stand-in for DevComponents DotNetBar (not the real library): the items that bars, buttons and
// menus hold. Each item is shown by a Windows Forms ToolStripItem that its container makes; the
// item's Click is raised with the item itself as the sender.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    /// <summary>The items of a bar, a button or a menu item; the owner is told of each change.</summary>
    public class SubItemsCollection : Collection<BaseItem>
    {
        private readonly Action _changed;

        internal SubItemsCollection(Action changed)
        {
            _changed = changed;
        }

        public void AddRange(BaseItem[] items)
        {
            foreach (var item in items)
                Items.Add(item);
            _changed();
        }

        protected override void InsertItem(int index, BaseItem item)
        {
            base.InsertItem(index, item);
            _changed();
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            _changed();
        }

        /// <summary>Puts the views of the items into a tool strip or menu, with a separator before each BeginGroup item.</summary>
        internal void Fill(ToolStripItemCollection target, bool inMenu)
        {
            target.Clear();
            foreach (var item in this)
            {
                if (item.BeginGroup && target.Count > 0)
                    target.Add(new ToolStripSeparator());
                target.Add(item.CreateView(inMenu));
            }
        }
    }

    /// <summary>Base of the items; keeps its view up to date with its properties.</summary>
    public class BaseItem : Component
    {
        private string _text = "";
        private string _tooltip = "";
        private bool _visible = true;
        private bool _enabled = true;

        public BaseItem()
        {
            SubItems = new SubItemsCollection(SubItemsChanged);
        }

        /// <summary>The Windows Forms item that shows this item, once a container has made it.</summary>
        internal ToolStripItem View { get; private set; }

        public string Name { get; set; }
        public object Tag { get; set; }
        public bool ThemeAware { get; set; }
        public bool Stretch { get; set; }
        public bool BeginGroup { get; set; }
        public SubItemsCollection SubItems { get; private set; }

        public event EventHandler Click;

        public string Text
        {
            get { return _text; }
            set { _text = value; UpdateView(); }
        }

        public string Tooltip
        {
            get { return _tooltip; }
            set { _tooltip = value; UpdateView(); }
        }

        public bool Visible
        {
            get { return _visible; }
            set { _visible = value; UpdateView(); }
        }

        public bool Enabled
        {
            get { return _enabled; }
            set { _enabled = value; UpdateView(); }
        }

        /// <summary>Repaints the item at once.</summary>
        public void Refresh()
        {
            if (View == null || View.Owner == null)
                return;
            View.Invalidate();
            View.Owner.Update();
        }

        protected virtual void OnClick(EventArgs e)
        {
            Click?.Invoke(this, e);
        }

        internal ToolStripItem CreateView(bool inMenu)
        {
            View = MakeView(inMenu);
            UpdateView();
            return View;
        }

        /// <summary>Makes the Windows Forms item for a bar or, when inMenu is set, for a drop-down menu.</summary>
        protected virtual ToolStripItem MakeView(bool inMenu)
        {
            var view = new ToolStripMenuItem();
            SubItems.Fill(view.DropDownItems, true);
            view.Click += (s, e) => OnClick(e);
            return view;
        }

        protected virtual void UpdateView()
        {
            if (View == null)
                return;
            View.Text = _text;
            View.ToolTipText = _tooltip;
            View.Available = _visible;
            View.Enabled = _enabled;
            View.Owner?.PerformLayout();
        }

        private void SubItemsChanged()
        {
            var dropDown = View as ToolStripDropDownItem;
            if (dropDown != null)
                SubItems.Fill(dropDown.DropDownItems, true);
        }
    }

    /// <summary>A button with an image and text; with sub-items it drops them down.</summary>
    public class ButtonItem : BaseItem
    {
        private Image _image;
        private eButtonStyle _buttonStyle;

        public ButtonItem()
        {
        }

        public ButtonItem(string name)
        {
            Name = name;
        }

        public ButtonItem(string name, string text)
        {
            Name = name;
            Text = text;
        }

        public bool RibbonWordWrap { get; set; }

        public Image Image
        {
            get { return _image; }
            set { _image = value; UpdateView(); }
        }

        public eButtonStyle ButtonStyle
        {
            get { return _buttonStyle; }
            set { _buttonStyle = value; UpdateView(); }
        }

        protected override ToolStripItem MakeView(bool inMenu)
        {
            if (inMenu)
                return base.MakeView(true);

            if (SubItems.Count == 0)
            {
                var button = new ToolStripButton();
                button.Click += (s, e) => OnClick(e);
                return button;
            }

            // The button part raises Click; the arrow drops the sub-items down.
            var split = new ToolStripSplitButton();
            SubItems.Fill(split.DropDownItems, true);
            split.ButtonClick += (s, e) => OnClick(e);
            return split;
        }

        protected override void UpdateView()
        {
            base.UpdateView();
            if (View == null)
                return;
            View.Image = _image;
            View.ImageScaling = ToolStripItemImageScaling.None;
            // By default a bar button with an image shows the image alone; menu items show both.
            if (_buttonStyle == eButtonStyle.Default && _image != null && !(View is ToolStripMenuItem))
                View.DisplayStyle = ToolStripItemDisplayStyle.Image;
            else
                View.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText;
        }
    }

    /// <summary>A text label; a Stretch label takes up the free width of its bar.</summary>
    public class LabelItem : BaseItem
    {
        protected override ToolStripItem MakeView(bool inMenu)
        {
            var label = new ToolStripStatusLabel();
            label.Spring = Stretch;
            label.TextAlign = ContentAlignment.MiddleLeft;
            label.Click += (s, e) => OnClick(e);
            return label;
        }
    }

    /// <summary>An item with a check mark that a click turns on or off.</summary>
    public class CheckBoxItem : BaseItem
    {
        private CheckState _checkState;

        public CheckState CheckState
        {
            get { return _checkState; }
            set { _checkState = value; UpdateView(); }
        }

        public bool Checked
        {
            get { return _checkState == CheckState.Checked; }
            set { CheckState = value ? CheckState.Checked : CheckState.Unchecked; }
        }

        protected override ToolStripItem MakeView(bool inMenu)
        {
            var view = new ToolStripMenuItem();
            view.CheckOnClick = true;
            view.CheckStateChanged += (s, e) => _checkState = view.CheckState;
            view.Click += (s, e) => OnClick(e);
            return view;
        }

        protected override void UpdateView()
        {
            base.UpdateView();
            var view = View as ToolStripMenuItem;
            if (view != null)
                view.CheckState = _checkState;
        }
    }
}
