/*
 * Panel that, after each default paint, redraws itself and each of its child controls from
 * offscreen bitmaps, and calls Invalidate on mouse and text events so that step runs again. Each
 * redraw also saves the bitmap as a numbered PNG file under a path relative to the current working
 * directory.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Imaging;

namespace NorvoLio.Main
{
    public class AeroPanel : Panel
    {
        private const int WM_PAINT = 15;
        /// <summary>
        /// Counter for the PNG file names, raised by one per redrawn control, giving 0.png, 1.png
        /// and so on. Inside WndProc the parameter m hides this field; RedrawControlAsBitmap uses
        /// the field.
        /// </summary>
        int m = 0;
        public AeroPanel()
        {
        }
        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);

            if (m.Msg == WM_PAINT)
            {
                RedrawControlAsBitmap(this.Handle);
                // Each child is redrawn in turn after the panel, so one paint writes 1 +
                // Controls.Count files.
                for (int i = 0; i < Controls.Count; i++)
                {
                    RedrawControlAsBitmap(Controls[i].Handle);
                }
                m.Result = new IntPtr(1);
            }
        }
        /// <summary>
        /// Draws the bitmap back at (0,0) with no composition check, then saves it as the counter's
        /// value plus ".png" and increments the counter.
        /// </summary>
        public void RedrawControlAsBitmap(IntPtr hwnd)
        {
            Control control = Control.FromHandle(hwnd);
            using (Bitmap bitmap = new Bitmap(control.Width, control.Height))
            {
                control.DrawToBitmap(bitmap, control.ClientRectangle);
                using (Graphics g = control.CreateGraphics())
                {
                    g.DrawImage(bitmap, new Point(0, 0));
                    g.Save();
                    bitmap.Save(m.ToString() + ".png");
                    m++;
                }
            }
        }

        /// <summary>
        /// Each of these overrides calls Invalidate, so every listed mouse or text event repaints
        /// the panel and writes files again.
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
