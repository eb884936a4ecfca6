/*
 * Dialog that shows an icon and a message and closes with OK from Allow or Cancel from Deny. Enter
 * and Escape map to these buttons through AcceptButton and CancelButton. Callers set Message and
 * the picture before showing it and read the public chkRemind after it closes.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace NorvoLio.Main
{
    /// <summary>
    /// Asks whether a page may use a feature. OK allows and Cancel denies; a ticked chkRemind means
    /// the page is asked again next time, so the answer is not saved.
    /// </summary>
    public class frmPermission : Form
    {
        private IContainer components;
        private PictureBox picIco;
        private Label lblMessage;
        private Button btnAllow;
        private Button btnDeny;
        public CheckBox chkRemind;

        public frmPermission()
        {
            InitializeComponent();
        }

        public string Message
        {
            get { return lblMessage.Text; }
            set { lblMessage.Text = value; }
        }

        /// <summary>
        /// Sets the picture shown to the left of the message.
        /// </summary>
        public Image MessageBox
        {
            get { return picIco.Image; }
            set { picIco.Image = value; }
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
            lblMessage = new Label();
            btnAllow = new Button();
            btnDeny = new Button();
            chkRemind = new CheckBox();
            ((ISupportInitialize) picIco).BeginInit();
            SuspendLayout();
            // picIco
            picIco.Location = new Point(12, 12);
            picIco.Name = "picIco";
            picIco.Size = new Size(64, 64);
            picIco.SizeMode = PictureBoxSizeMode.Zoom;
            picIco.TabIndex = 0;
            picIco.TabStop = false;
            // lblMessage
            lblMessage.Location = new Point(88, 12);
            lblMessage.Name = "lblMessage";
            lblMessage.Size = new Size(220, 64);
            lblMessage.TabIndex = 1;
            lblMessage.TextAlign = ContentAlignment.MiddleLeft;
            // btnAllow
            btnAllow.DialogResult = DialogResult.OK;
            btnAllow.Location = new Point(152, 88);
            btnAllow.Name = "btnAllow";
            btnAllow.Size = new Size(75, 25);
            btnAllow.TabIndex = 2;
            btnAllow.Text = "&Allow";
            btnAllow.UseVisualStyleBackColor = true;
            // btnDeny
            btnDeny.DialogResult = DialogResult.Cancel;
            btnDeny.Location = new Point(233, 88);
            btnDeny.Name = "btnDeny";
            btnDeny.Size = new Size(75, 25);
            btnDeny.TabIndex = 3;
            btnDeny.Text = "&Deny";
            btnDeny.UseVisualStyleBackColor = true;
            // chkRemind
            chkRemind.AutoSize = true;
            chkRemind.Location = new Point(12, 92);
            chkRemind.Name = "chkRemind";
            chkRemind.Size = new Size(80, 17);
            chkRemind.TabIndex = 4;
            chkRemind.Text = "As&k again";
            chkRemind.UseVisualStyleBackColor = true;
            // frmPermission
            AcceptButton = btnAllow;
            CancelButton = btnDeny;
            AutoScaleMode = AutoScaleMode.None;
            ClientSize = new Size(320, 125);
            Controls.Add(chkRemind);
            Controls.Add(btnDeny);
            Controls.Add(btnAllow);
            Controls.Add(lblMessage);
            Controls.Add(picIco);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmPermission";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            ((ISupportInitialize) picIco).EndInit();
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
