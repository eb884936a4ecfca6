/*
 * Shows a small always-on-top tool window with an icon, a title and a message near the bottom
 * right corner of the primary screen. showAlert fills the controls, places the form and shows it
 * without waiting. StartPosition is Manual, so the computed Location is kept.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace NorvoLio.Main
{
    /// <summary>
    /// A page's notification: a small window at the bottom right of the screen with an icon, a
    /// title and a message.
    /// </summary>
    public class frmNotification : Form
    {
        private IContainer components;
        public PictureBox picIco;
        private Label lblTitle;
        private Label lblMessage;

        public frmNotification()
        {
            InitializeComponent();
        }

        public void showAlert(string title, string msg, Image icon)
        {
            lblTitle.Text = title;
            lblMessage.Text = msg;
            picIco.Image = icon;
            Rectangle area = Screen.PrimaryScreen.WorkingArea;
            // Keeps 8 pixels clear of the working area, which excludes the taskbar; with Right
            // 1920, Bottom 1040 and a 320×110 form, the window goes to (1592, 922).
            Location = new Point(area.Right - Width - 8, area.Bottom - Height - 8);
            Show();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            picIco = new PictureBox();
            lblTitle = new Label();
            lblMessage = new Label();
            ((ISupportInitialize) picIco).BeginInit();
            SuspendLayout();
            // picIco
            picIco.Cursor = Cursors.Hand;
            picIco.Location = new Point(8, 8);
            picIco.Name = "picIco";
            picIco.Size = new Size(64, 64);
            picIco.SizeMode = PictureBoxSizeMode.Zoom;
            picIco.TabIndex = 0;
            picIco.TabStop = false;
            // lblTitle
            lblTitle.AutoEllipsis = true;
            lblTitle.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold);
            lblTitle.Location = new Point(80, 8);
            lblTitle.Name = "lblTitle";
            lblTitle.Size = new Size(220, 18);
            lblTitle.TabIndex = 1;
            // lblMessage
            lblMessage.AutoEllipsis = true;
            lblMessage.Location = new Point(80, 28);
            lblMessage.Name = "lblMessage";
            lblMessage.Size = new Size(220, 44);
            lblMessage.TabIndex = 2;
            // frmNotification
            AutoScaleMode = AutoScaleMode.None;
            ClientSize = new Size(310, 80);
            Controls.Add(lblMessage);
            Controls.Add(lblTitle);
            Controls.Add(picIco);
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            Name = "frmNotification";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            Text = "NorvoLio";
            TopMost = true;
            ((ISupportInitialize) picIco).EndInit();
            ResumeLayout(false);
        }
    }
}
