// Stand-in for DevComponents DotNetBar (not the real library): a Windows Forms control drawn as a
// button with an image on its left and its text markup (<b>, <strong>, <font size color>, <br/>)
// beside it; a click pops up its sub-items as a menu, and it can pulse to draw attention.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public class ButtonX : Control
    {
        private Image _image;
        private bool _hot;
        private Timer _pulseTimer;
        private int _pulseStep;

        public ButtonX()
        {
            SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint
                | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
            SubItems = new SubItemsCollection(() => { });
            PulseSpeed = 8;
        }

        /// <summary>
        /// AntiAlias, ColorTable, FocusCuesEnabled, PopupSide, Shape, Style and TextAlignment are
        /// only stored in this stub and change nothing. In DotNetBar these set the button's look.
        /// Here OnPaint always draws fixed colours in a plain rectangle with the text after the
        /// image, and OnClick always opens the sub-item menu below the button.
        /// </summary>
        public bool AntiAlias { get; set; }
        public bool AutoExpandOnClick { get; set; }
        public eButtonColor ColorTable { get; set; }
        public bool FocusCuesEnabled { get; set; }
        public ePopupSide PopupSide { get; set; }
        public ShapeDescriptor Shape { get; set; }
        public eDotNetBarStyle Style { get; set; }
        public int PulseSpeed { get; set; }
        public SubItemsCollection SubItems { get; private set; }
        public int SubItemsExpandWidth { get; set; }
        public eButtonTextAlignment TextAlignment { get; set; }
        /// <summary>Kept only: the size comes from Size, MinimumSize and MaximumSize.</summary>
        public AutoSizeMode AutoSizeMode { get; set; }

        public Image Image
        {
            get { return _image; }
            set { _image = value; Invalidate(); }
        }

        /// <summary>Lights the button up once, fading in and out at PulseSpeed.</summary>
        public void Pulse()
        {
            if (_pulseTimer == null)
            {
                _pulseTimer = new Timer();
                _pulseTimer.Interval = 40;
                _pulseTimer.Tick += (s, e) =>
                {
                    _pulseStep += Math.Max(1, PulseSpeed);
                    if (_pulseStep >= 200)
                        StopPulse();
                    else
                        Invalidate();
                };
            }
            _pulseStep = 0;
            _pulseTimer.Start();
        }

        public void StopPulse()
        {
            if (_pulseTimer != null)
                _pulseTimer.Stop();
            _pulseStep = 0;
            Invalidate();
        }

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            Invalidate();
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            _hot = true;
            Invalidate();
            base.OnMouseEnter(e);
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            _hot = false;
            Invalidate();
            base.OnMouseLeave(e);
        }

        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            if (!AutoExpandOnClick || SubItems.Count == 0)
                return;

            var menu = new ContextMenuStrip();
            SubItems.Fill(menu.Items, true);
            menu.Closed += (s, a) => BeginInvoke(new Action(menu.Dispose));
            menu.Show(this, new Point(0, Height));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            var g = e.Graphics;
            var bounds = new Rectangle(0, 0, Width - 1, Height - 1);
            if (_hot)
            {
                using (var brush = new SolidBrush(Color.FromArgb(255, 244, 204)))
                    g.FillRectangle(brush, bounds);
            }
            using (var pen = new Pen(_hot ? Color.FromArgb(255, 183, 0) : Color.FromArgb(210, 210, 210)))
                g.DrawRectangle(pen, bounds);

            var left = 6;
            if (_image != null)
            {
                g.DrawImage(_image, left, (Height - _image.Height) / 2, _image.Width, _image.Height);
                left += _image.Width + 6;
            }
            var right = Width - 6 - SubItemsExpandWidth;
            Markup.Draw(g, Text, Font, ForeColor, new Rectangle(left, 4, right - left, Height - 8));

            if (SubItems.Count > 0 && SubItemsExpandWidth > 0)
            {
                // A small arrow marks the button as one that drops its sub-items down.
                var x = Width - SubItemsExpandWidth / 2 - 1;
                var y = Height / 2;
                g.FillPolygon(SystemBrushes.ControlText, new[] { new Point(x - 4, y - 2), new Point(x + 4, y - 2), new Point(x, y + 2) });
            }

            if (_pulseStep > 0)
            {
                var alpha = 100 - Math.Abs(100 - _pulseStep);
                using (var brush = new SolidBrush(Color.FromArgb(alpha, Color.Orange)))
                    g.FillRectangle(brush, ClientRectangle);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && _pulseTimer != null)
                _pulseTimer.Dispose();
            base.Dispose(disposing);
        }
    }

    /// <summary>Lays out and draws DotNetBar text markup, wrapping words at the right edge.</summary>
    internal static class Markup
    {
        private static readonly Regex Tokens = new Regex(@"<(/?)(\w+)([^>]*)>|[^<]+");
        private static readonly Regex Attribute = new Regex(@"(\w+)\s*=\s*""([^""]*)""");

        private sealed class Run
        {
            public string Text;
            public Font Font;
            public Color Color;
            public int X;
            public int Line;
        }

        public static void Draw(Graphics g, string markup, Font font, Color color, Rectangle bounds)
        {
            var runs = new List<Run>();
            var lineHeights = new List<int> { font.Height };
            var fonts = new Stack<Tuple<float, Color>>();
            fonts.Push(Tuple.Create(font.Size, color));
            var bold = 0;
            var x = bounds.Left;
            var made = new Dictionary<string, Font>();

            foreach (Match token in Tokens.Matches(markup))
            {
                var tag = token.Groups[2].Value.ToLowerInvariant();
                var closing = token.Groups[1].Value == "/";
                if (tag == "b" || tag == "strong")
                    bold += closing ? -1 : 1;
                else if (tag == "font" && closing && fonts.Count > 1)
                    fonts.Pop();
                else if (tag == "font" && !closing)
                    fonts.Push(FontStyle(token.Groups[3].Value, font.Size, fonts.Peek()));
                else if (tag == "br")
                {
                    lineHeights.Add(font.Height);
                    x = bounds.Left;
                }
                else if (tag == "")
                {
                    var size = Math.Max(8f, fonts.Peek().Item1);
                    var style = bold > 0 ? System.Drawing.FontStyle.Bold : System.Drawing.FontStyle.Regular;
                    var key = size + "/" + style;
                    Font runFont;
                    if (!made.TryGetValue(key, out runFont))
                        made[key] = runFont = new Font(font.FontFamily, size, style);

                    // Measuring leaves trailing spaces out, so a word's space is measured apart.
                    var space = Measure(g, "a a", runFont) - Measure(g, "aa", runFont);
                    foreach (Match word in Regex.Matches(Regex.Replace(token.Value, @"\s+", " "), @"\S+\s?|\s"))
                    {
                        var trimmed = word.Value.TrimEnd();
                        if (trimmed == "" && x == bounds.Left)
                            continue;
                        var width = Measure(g, trimmed, runFont) + (trimmed.Length < word.Value.Length ? space : 0);
                        if (x + width > bounds.Right && x > bounds.Left)
                        {
                            lineHeights.Add(runFont.Height);
                            x = bounds.Left;
                        }
                        var line = lineHeights.Count - 1;
                        lineHeights[line] = Math.Max(lineHeights[line], runFont.Height);
                        runs.Add(new Run { Text = word.Value, Font = runFont, Color = fonts.Peek().Item2, X = x, Line = line });
                        x += width;
                    }
                }
            }

            // The lines are centred as a block in the height of the bounds.
            var tops = new int[lineHeights.Count];
            var top = bounds.Top + Math.Max(0, (bounds.Height - lineHeights.Sum()) / 2);
            for (int i = 0; i < tops.Length; i++)
            {
                tops[i] = top;
                top += lineHeights[i];
            }
            var clip = g.Clip;
            g.SetClip(bounds);
            foreach (var run in runs)
                TextRenderer.DrawText(g, run.Text, run.Font, new Point(run.X, tops[run.Line] + lineHeights[run.Line] - run.Font.Height), run.Color, TextFormatFlags.NoPadding);
            g.Clip = clip;
            foreach (var f in made.Values)
                f.Dispose();
        }

        private static int Measure(Graphics g, string text, Font font)
        {
            return text == "" ? 0 : TextRenderer.MeasureText(g, text, font, Size.Empty, TextFormatFlags.NoPadding).Width;
        }

        /// <summary>The size and colour of a font tag; size="+1" or "-2" is relative to the button's font.</summary>
        private static Tuple<float, Color> FontStyle(string attributes, float baseSize, Tuple<float, Color> current)
        {
            var size = current.Item1;
            var color = current.Item2;
            foreach (Match a in Attribute.Matches(attributes))
            {
                var value = a.Groups[2].Value;
                if (a.Groups[1].Value == "size")
                    size = value.StartsWith("+") || value.StartsWith("-") ? baseSize + float.Parse(value, CultureInfo.InvariantCulture) : float.Parse(value, CultureInfo.InvariantCulture);
                else if (a.Groups[1].Value == "color")
                    color = ColorTranslator.FromHtml(value);
            }
            return Tuple.Create(size, color);
        }
    }
}
