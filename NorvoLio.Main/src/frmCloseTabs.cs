/*
 * Shows a modal question dialog that asks whether to close all tabs or only the current one.
 * ShowDialog2 builds the form, gives it a new ToolStrip's font and returns the dialog result: Yes
 * from the close-all button, No from the close-current button. The form is disposed before
 * ShowDialog2 returns.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Media;
using System.Windows.Forms;

namespace NorvoLio.Main
{
    public class frmCloseTabs : System.Windows.Forms.Form
    {
        private IContainer components;
        private PictureBox picIco;
        private Label label1;
        private Button btnCloseAll;
        private Button btnCloseCurrent;
        private GroupBox groupBox1;
        public CheckBox chkCloseAll;

        public frmCloseTabs()
        {
            InitializeComponent();
            // The icon is requested at 32 by 32 to match picIco's fixed size.
            picIco.Image = new Icon(Properties.Resources.ICO121, 32, 32).ToBitmap();
            // Setting the label's font explicitly stops it from following the form's Font, so it
            // stays bold after ShowDialog2 changes that font.
            label1.Font = new Font(Font.FontFamily, Font.Size, System.Drawing.FontStyle.Bold);
        }

        private void frmCloseTabs_Load(object sender, System.EventArgs e)
        {
            // Plays the system question sound each time the dialog loads, along with its prompt.
            SystemSounds.Question.Play();
        }

        /// <summary>
        /// Shows the dialog modally. Yes means close all tabs and No means close only the current
        /// tab, as set on the two buttons.
        /// </summary>
        public static System.Windows.Forms.DialogResult ShowDialog2()
        {
            DialogResult rtn = default;
            using (frmCloseTabs frm = new frmCloseTabs())
            {
                // The form takes a new ToolStrip's font so the dialog text matches the toolbar.
                // AutoScaleMode is None, so the layout does not grow with it.
                using (var ts = new ToolStrip())
                    frm.Font = ts.Font;
                // Closing the dialog without pressing either button returns the form's own close
                // result, not Yes or No.
                rtn = frm.ShowDialog();
            }

            return rtn;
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
            label1 = new Label();
            btnCloseAll = new Button();
            btnCloseCurrent = new Button();
            groupBox1 = new GroupBox();
            chkCloseAll = new CheckBox();
            ((ISupportInitialize) picIco).BeginInit();
            SuspendLayout();
            // picIco
            picIco.Location = new Point(12, 12);
            picIco.Name = "picIco";
            picIco.Size = new Size(32, 32);
            picIco.TabIndex = 0;
            picIco.TabStop = false;
            // label1
            label1.AutoSize = true;
            label1.Location = new Point(62, 18);
            label1.Name = "label1";
            label1.Size = new Size(173, 26);
            label1.TabIndex = 1;
            label1.Text = "Do you want to close all tabs or the\r\ncurrent tab?";
            label1.TextAlign = ContentAlignment.MiddleLeft;
            // btnCloseAll
            btnCloseAll.DialogResult = DialogResult.Yes;
            btnCloseAll.Location = new Point(86, 60);
            btnCloseAll.Name = "btnCloseAll";
            btnCloseAll.Size = new Size(112, 25);
            btnCloseAll.TabIndex = 2;
            btnCloseAll.Text = "Close all &tabs";
            btnCloseAll.UseVisualStyleBackColor = true;
            // btnCloseCurrent
            btnCloseCurrent.DialogResult = DialogResult.No;
            btnCloseCurrent.Location = new Point(204, 60);
            btnCloseCurrent.Name = "btnCloseCurrent";
            btnCloseCurrent.Size = new Size(111, 25);
            btnCloseCurrent.TabIndex = 3;
            btnCloseCurrent.Text = "Close &current tab";
            btnCloseCurrent.UseVisualStyleBackColor = true;
            // groupBox1
            groupBox1.Location = new Point(12, 98);
            groupBox1.Name = "groupBox1";
            groupBox1.Size = new Size(303, 2);
            groupBox1.TabIndex = 4;
            groupBox1.TabStop = false;
            // chkCloseAll
            chkCloseAll.AutoSize = true;
            chkCloseAll.Location = new Point(12, 110);
            chkCloseAll.Name = "chkCloseAll";
            chkCloseAll.Size = new Size(123, 17);
            chkCloseAll.TabIndex = 5;
            chkCloseAll.Text = "&Always close all tabs";
            chkCloseAll.UseVisualStyleBackColor = true;
            // frmCloseTabs
            AutoScaleMode = AutoScaleMode.None;
            ClientSize = new Size(327, 137);
            Controls.Add(chkCloseAll);
            Controls.Add(groupBox1);
            Controls.Add(btnCloseCurrent);
            Controls.Add(btnCloseAll);
            Controls.Add(label1);
            Controls.Add(picIco);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmCloseTabs";
            ShowIcon = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "NorvoLio";
            Load += new EventHandler(frmCloseTabs_Load);
            ((ISupportInitialize) picIco).EndInit();
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
