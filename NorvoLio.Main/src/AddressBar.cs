/*
 * Text box with a clickable icon near its left edge, and a repaint step that draws a bitmap of its
 * own rendering back over itself. While the box lacks focus, its text carries six leading spaces:
 * LostFocus adds them, GotFocus strips them and textTotal hides them. Input and text events call
 * Invalidate, and the WM_PAINT that follows reaches WndProc, which redraws the box and the icon
 * through RedrawControlAsBitmap. OnResize also runs whenever the icon changes size; it places the
 * icon and sends message 0xd3 with a value built from the icon width.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using NorvoLio.Main.Properties;
using System.Runtime.InteropServices;

namespace NorvoLio.Main
{
    public class AddressBar : TextBox
    {
        /// <summary>
        /// Icon shown inside the box; it is hidden while the box has focus, and its Click is
        /// exposed as ButtonClick.
        /// </summary>
        private readonly PictureBox _icon;
        /// <summary>
        /// Handlers attach straight to the icon's Click, so the sender they receive is the
        /// PictureBox, not this text box.
        /// </summary>
        public event EventHandler ButtonClick
        {
            add { _icon.Click += value;}
            remove { _icon.Click -= value; }
        }
        public readonly double sizef = 0.4090909090909091;
        public AddressBar()
        {
            _icon = new PictureBox { Cursor = Cursors.Default };
            // Any size change of the icon reruns OnResize; OnResize sets the size back to 18x18,
            // and because that no longer changes the size, no second round follows.
            _icon.SizeChanged += (o,e) => OnResize(e);
            using (Icon icon = new Icon(Resources.ICO101, 16, 16))
                _icon.Image = icon.ToBitmap();
            _icon.Size = new Size(18, 18);
            // Initial placement only; OnResize later overrides Location. Any exception from the
            // composition check is ignored here.
            try { if (DWM.DwmIsCompositionEnabled()) _icon.Location = new Point(1, 1); }
            catch { }
            _icon.SizeMode = PictureBoxSizeMode.Zoom;
            Controls.Add(_icon);
            // On focus the icon hides and the six leading characters added on LostFocus are cut
            // away, e.g. "      abc" becomes "abc".
            GotFocus += (o, e) =>
            {
                _icon.Visible = false;
                if (this.Text.Length >= 1) {
                    this.Text = this.Text.Substring(6, this.Text.Length - 6);
                }
            };
            // PadLeft to Length + 6 always adds exactly six spaces, which GotFocus and textTotal
            // remove again.
            LostFocus += (o, e) =>
            {
                _icon.Visible = true;
                this.Text = this.Text.PadLeft(this.Text.Length + 6);
            };
        }
        public PictureBox Button {
            get { return _icon; }
        }
        /// <summary>
        /// Text without the six-space prefix. While focused, Text is returned as is, since the
        /// prefix is absent then; unfocused, the first six characters are dropped, and null comes
        /// back if Substring throws, as for text shorter than six.
        /// </summary>
        public String textTotal{
            get {
                if (Focused)
                {
                    return this.Text;
                }
                else
                {
                    try
                    {
                        return this.Text.Substring(6, this.Text.Length - 6);
                    }
                    catch { return null; }
                }
            }
            // Mirrors the getter: stores value raw when focused, otherwise with six spaces in
            // front. A null value throws inside the try and leaves Text unchanged.
            set
            {
                if (Focused)
                {
                    this.Text = value;
                }
                else
                {
                    try
                    {
                        this.Text = value.PadLeft(value.Length + 6);
                    }catch { }
                }
            }
        }
        /// <summary>
        /// Lets the base paint first, then paints over that result from offscreen bitmaps of this
        /// box and of the icon, and sets the message result to 1.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);

            if (m.Msg == WM_PAINT)
            {
                RedrawControlAsBitmap(this.Handle);
                RedrawControlAsBitmap(_icon.Handle);
                m.Result = new IntPtr(1);
            }
        }
        [DllImport("user32.dll")]
        private static extern IntPtr SendMessage(
            IntPtr hWnd, // Handle to the control
            int msg,     // Message
            IntPtr wp,   // wParam
            IntPtr lp    // lParam
            );
        private const int WM_PAINT = 0xf;
        /// <summary>
        /// Renders the control into a bitmap of the control's size with DrawToBitmap. It then draws
        /// that bitmap onto the control's own surface, shifted by (-1,-1), only when
        /// DWM.DwmIsCompositionEnabled returns true; any exception there is swallowed.
        /// </summary>
        public void RedrawControlAsBitmap(IntPtr hwnd)
        {
            Control control = Control.FromHandle(hwnd);
            using (Bitmap bitmap = new Bitmap(control.Width, control.Height))
            {
                control.DrawToBitmap(bitmap, control.ClientRectangle);
                using (Graphics g = control.CreateGraphics())
                {
                    try
                    {
                        if (DWM.DwmIsCompositionEnabled())
                            g.DrawImage(bitmap, new Point(-1, -1));
                    }
                    catch
                    {

                    }
                }
            }
        }
        /// <summary>
        /// This override and the ones below all end with Invalidate, so each mouse, key or text
        /// event leads to a WM_PAINT and from there to the bitmap redraw in WndProc.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Invalidate();
        }

        protected override void OnMouseHover(EventArgs e)
        {
            base.OnMouseHover(e);
            Invalidate();
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            Invalidate();
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            Invalidate();
        }

        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            Invalidate();
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            Invalidate();
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            Invalidate();
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            base.OnKeyPress(e);
            Invalidate();
        }

        protected override void OnKeyUp(KeyEventArgs e)
        {
            base.OnKeyUp(e);
            Invalidate();
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            Invalidate();
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            _icon.Size = new Size(18, 18);
            try
            {
                if (DWM.DwmIsCompositionEnabled())
                {
                    // All three branches give the same position, (Height - 21) / 2 for both
                    // coordinates with integer division; e.g. Height 25 gives (2, 2).
                    _icon.Location = new Point((this.Height - 21) / 2, (this.Height - 21) / 2);
                }
                else
                {
                    _icon.Location = new Point((this.Height - 21) / 2, (this.Height - 21) / 2);
                }
            }
            catch
            {
                _icon.Location = new Point((this.Height - 21) / 2, (this.Height - 21) / 2);
            }
            // lParam is the icon width shifted left by 18; for the 18-pixel icon that is 18 << 18
            // = 4718592.
            SendMessage(this.Handle, 0xd3, (IntPtr)2, (IntPtr)(_icon.Width << 18));
        }
    }
}
