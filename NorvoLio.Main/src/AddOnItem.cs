/*
 * Shows one add-on as a row with a logo, a bold title and a description, and moves the highlight
 * between rows of the parent lstAddOns when one is clicked.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace NorvoLio.Main
{
    /// <summary>
    /// One add-on's row in lstAddOns: logo, title and description. A click on it makes it its
    /// list's SelectedAddOn.
    /// </summary>
    public class AddOnItem : UserControl
    {
        public PictureBox picThemeLogo;
        public Label lblTitle;
        public Label lblDescription;
        public bool EnabledAddOn;

        public AddOnItem()
        {
            InitializeComponent();
            // The child controls cover most of the row, so their clicks are passed to OnClick
            // here.
            foreach (Control control in Controls)
                control.Click += (sender, e) => OnClick(e);
        }

        /// <summary>
        /// The room the description has beside the logo.
        /// </summary>
        public Size sSize
        {
            // With the default 400 by 56 row and the description at (48, 26), this gives 344 by
            // 30.
            get { return new Size(Width - lblDescription.Left - 8, Height - lblDescription.Top); }
        }

        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            lstAddOns list = Parent as lstAddOns;
            if (list == null)
                return;
            // The previous row loses its highlight before this row takes it and becomes the
            // selection.
            if (list.SelectedAddOn != null)
                list.SelectedAddOn.BackColor = SystemColors.Window;
            BackColor = SystemColors.GradientInactiveCaption;
            list.SelectedAddOn = this;
            list.OnIndexChanged();
        }

        private void InitializeComponent()
        {
            picThemeLogo = new PictureBox();
            lblTitle = new Label();
            lblDescription = new Label();
            SuspendLayout();
            // picThemeLogo
            picThemeLogo.Location = new Point(8, 8);
            picThemeLogo.Name = "picThemeLogo";
            picThemeLogo.Size = new Size(32, 32);
            picThemeLogo.SizeMode = PictureBoxSizeMode.Zoom;
            picThemeLogo.TabStop = false;
            // lblTitle
            lblTitle.AutoSize = true;
            lblTitle.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold);
            lblTitle.Location = new Point(48, 8);
            lblTitle.Name = "lblTitle";
            // lblDescription
            lblDescription.AutoSize = true;
            lblDescription.Location = new Point(48, 26);
            lblDescription.Name = "lblDescription";
            // AddOnItem
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = SystemColors.Window;
            Controls.Add(lblDescription);
            Controls.Add(lblTitle);
            Controls.Add(picThemeLogo);
            Size = new Size(400, 56);
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
