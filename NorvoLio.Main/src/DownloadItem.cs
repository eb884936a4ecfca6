/*
 * Draws one download as a row and keeps its selected state, which shows only through the row's
 * back colour. lblComplete sits where the progress bar is and starts hidden.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace NorvoLio.Main
{
    /// <summary>
    /// One download's row: icon, title, progress bar and the line that tells how it goes. A click
    /// selects it alone; a click with Ctrl held adds it to the selection or takes it out.
    /// </summary>
    public class DownloadItem : UserControl
    {
        public PictureBox picDownload;
        public Label lblTitle;
        public ProgressBar pb;
        public Label lblInfo;
        public Label lblComplete;
        public string Filename;
        public string Path;
        public string Speed;
        public string PartialSize;
        public string TotalSize;
        public string Time;
        private bool selected;

        public DownloadItem()
        {
            InitializeComponent();
            // The child controls fill most of the row, so their clicks are passed on to this row's
            // OnClick.
            foreach (Control control in Controls)
                control.Click += (sender, e) => OnClick(e);
        }

        public bool Selected
        {
            get { return selected; }
            set
            {
                // Setting the state recolours the row at once: true gives the highlight colour and
                // false the window colour.
                selected = value;
                BackColor = value ? SystemColors.GradientInactiveCaption : SystemColors.Window;
            }
        }

        protected override void OnClick(EventArgs e)
        {
            base.OnClick(e);
            // With Ctrl held, only this row toggles and the other rows keep their state.
            if ((ModifierKeys & Keys.Control) == Keys.Control)
            {
                Selected = !Selected;
                return;
            }
            if (Parent != null)
            {
                // A plain click clears every sibling row, this one included, and skips controls in
                // the parent that are not downloads.
                foreach (Control control in Parent.Controls)
                {
                    DownloadItem item = control as DownloadItem;
                    if (item != null)
                        item.Selected = false;
                }
            }
            // The row is selected again after the loop, so a plain click always leaves it
            // selected.
            Selected = true;
        }

        private void InitializeComponent()
        {
            picDownload = new PictureBox();
            lblTitle = new Label();
            pb = new ProgressBar();
            lblInfo = new Label();
            lblComplete = new Label();
            SuspendLayout();
            // picDownload
            picDownload.Location = new Point(8, 12);
            picDownload.Name = "picDownload";
            picDownload.Size = new Size(32, 32);
            picDownload.TabStop = false;
            // lblTitle
            lblTitle.AutoEllipsis = true;
            lblTitle.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            lblTitle.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold);
            lblTitle.Location = new Point(48, 6);
            lblTitle.Name = "lblTitle";
            lblTitle.Size = new Size(480, 16);
            // pb
            pb.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            pb.Location = new Point(48, 26);
            pb.Name = "pb";
            pb.Size = new Size(480, 14);
            // lblInfo
            lblInfo.AutoEllipsis = true;
            lblInfo.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            lblInfo.Location = new Point(48, 44);
            lblInfo.Name = "lblInfo";
            lblInfo.Size = new Size(480, 16);
            // lblComplete
            lblComplete.AutoEllipsis = true;
            lblComplete.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            lblComplete.Location = new Point(48, 26);
            lblComplete.Name = "lblComplete";
            lblComplete.Size = new Size(480, 16);
            lblComplete.Visible = false;
            // DownloadItem
            BackColor = SystemColors.Window;
            Controls.Add(lblComplete);
            Controls.Add(lblInfo);
            Controls.Add(pb);
            Controls.Add(lblTitle);
            Controls.Add(picDownload);
            Size = new Size(540, 68);
            ResumeLayout(false);
        }
    }
}
