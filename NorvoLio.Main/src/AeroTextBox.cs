/*
 * Text box that, after each default paint, draws a bitmap of its own rendering back onto itself,
 * and calls Invalidate on mouse and text events so that redraw follows each of them.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace NorvoLio.Main
{
    public class AeroTextBox : TextBox
    {
        private const int WM_PAINT = 15;
        public AeroTextBox()
        {
        }
        /// <summary>
        /// The base paints first; the bitmap is then drawn over that result, and the message result
        /// is set to 1.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);

            if (m.Msg == WM_PAINT)
            {
                RedrawControlAsBitmap(this.Handle);
                m.Result = new IntPtr(1);
            }
        }
        /// <summary>
        /// Renders into a bitmap of the control's size and draws it at (-1,-1) unconditionally;
        /// there is no try block, so an exception here propagates out of WndProc.
        /// </summary>
        public void RedrawControlAsBitmap(IntPtr hwnd)
        {
            Control control = Control.FromHandle(hwnd);
            using (Bitmap bitmap = new Bitmap(control.Width, control.Height))
            {
                control.DrawToBitmap(bitmap, control.ClientRectangle);
                using (Graphics g = control.CreateGraphics())
                {
                    g.DrawImage(bitmap, new Point(-1, -1));
                }
            }
        }
        /// <summary>
        /// Each event override calls Invalidate, which queues the WM_PAINT handled in WndProc.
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

    }
}
