/*
 * Shows download progress in a window: AddLVItem puts one DownloadItem row per download into the
 * lstDownload panel and starts an asynchronous WebClient download to the given path. The client is
 * kept in the row's Tag, and the progress and completion handlers rewrite that row's labels as
 * data arrives. The toolbar handlers walk the panel's child controls with the shared index i and
 * act on selected rows through Tag and Path. A timer turns Delete, Open File and Open Folder on
 * only while exactly one row is selected, and closing the window hides it so rows and running
 * downloads survive.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace NorvoLio.Main
{
    public class frmDownload : Form
    {
        /// <summary>
        /// Loop index shared by the toolbar handlers; each handler resets it to 0 before walking
        /// lstDownload.Controls.
        /// </summary>
        private int i;
        private IContainer components;
        private ToolStrip toolStrip1;
        public ListView listView1;
        private ToolStripButton btnPlay;
        public ToolStripButton btnDelete;
        public ToolStripButton btnOpenFolder;
        public ToolStripButton btnClean;
        private ColumnHeader lstFileName;
        private ColumnHeader lstSpeed;
        private ColumnHeader lstProgress;
        private ColumnHeader lstSize;
        private ImageList imageList1;
        public ToolStripButton btnOpenFile;
        /// <summary>
        /// Panel holding the download rows; the handlers cast every child to DownloadItem, so
        /// nothing else may be added to it.
        /// </summary>
        private lstDownload lstDownload;
        /// <summary>
        /// Enabled in InitializeComponent, so button states are refreshed on every tick from the
        /// moment the form is built.
        /// </summary>
        private Timer agent;

        public frmDownload()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Returns as soon as the download has started, with nothing awaited; size is the byte
        /// count used only for the TotalSize text, and pathdir is both the target file and the
        /// row's Path.
        /// </summary>
        public async void AddLVItem(string key, Uri url, double size, string pathdir)
        {
            var file = new FileInfo(pathdir);
            string fn = file.Name;
            var extension = Path.GetExtension(fn);

            Image img;
            // The shell icon for the extension is scaled to a 32x32 bitmap; both Icon objects are
            // disposed once the bitmap copy exists.
            using (Icon iconData = ShellIcon.GetLargeIconFromExtension(extension))
            using (Icon icon = new Icon(iconData, 32, 32))
                img = icon.ToBitmap();

            var lvi = new DownloadItem();
            lvi.Filename = fn;
            lvi.Path = pathdir;
            lvi.Speed = "0 B/s";
            lvi.PartialSize = "0 B";
            lvi.TotalSize = "0 B";
            lvi.Dock = DockStyle.Top;
            
            lstDownload.Controls.Add(lvi);

            // Picks the largest unit the value reaches, e.g. 5,242,880 bytes is not below 1024^2
            // but is below 1024^3, so it shows "5.00 MB".
            if (size < 1024)
            {
                lvi.TotalSize = string.Format("{0} B", size.ToString("0.00"));
            }
            else if (size < Math.Pow(1024, 2))
            {
                lvi.TotalSize = string.Format("{0} KB", (size / 1024).ToString("0.00"));
            }
            else if (size < Math.Pow(1024, 3))
            {
                lvi.TotalSize = string.Format("{0} MB", (size / Math.Pow(1024, 2)).ToString("0.00"));
            }
            else if (size < Math.Pow(1024, 4))
            {
                lvi.TotalSize = string.Format("{0} GB", (size / Math.Pow(1024, 3)).ToString("0.00"));
            }
            else
            {
                lvi.TotalSize = string.Format("{0} TB", (size / Math.Pow(1024, 4)).ToString("0.00"));
            }

            // The 0 to 100 range matches ProgressPercentage, which the progress handler writes
            // straight into Value.
            lvi.pb.Minimum = 0;
            lvi.pb.Maximum = 100;
            lvi.pb.Value = 0;
            lvi.lblTitle.Text = string.Format("{0} - {1}", fn, url.Host);
            lvi.picDownload.Image = img;
            
            WebClient webClient = new ExtendedWebClient();
            // Delete and Clean find the client through Tag to cancel and dispose it.
            lvi.Tag = webClient;
            // Started just before the download, so the speed below is the average over the whole
            // transfer so far.
            var sw = new Stopwatch();
            sw.Start();
            webClient.DownloadFileAsync(url, pathdir);

            // Shows lblComplete with the size (or the error message), the host and the hour and
            // minute, e.g. at 14:05 the text ends "14:5". The hidden progress bar is what Clean
            // later tests.
            webClient.DownloadFileCompleted += (sender, e) =>
            {
                lvi.pb.Visible = false;
                lvi.lblInfo.Visible = false;
                lvi.lblComplete.Visible = true;
                // On a cancel or an error, the partly written file at pathdir is removed. The row is
                // still marked complete below, with the error in place of the size.
                if (e.Cancelled || e.Error != null)
                {
                    webClient.CancelAsync();
                    webClient.Dispose();
                    File.Delete(pathdir);
                }
                lvi.lblComplete.Text = string.Format("{0} - {1} - {2}", e.Error == null ? lvi.TotalSize : e.Error.Message, url.Host, DateTime.Now.Hour + ":" + DateTime.Now.Minute);
                lvi.Height = 60;
            };

            // Each report recomputes speed, bytes received and time left from the running totals.
            webClient.DownloadProgressChanged += (sender, e) =>
            {
                lvi.pb.Value = e.ProgressPercentage;
                // Average speed scaled by 1.05; e.g. 2,097,152 bytes after 4 s gives 550,502.4
                // B/s, shown as "537.60 KB/s".
                double speed = e.BytesReceived * 1.05 / sw.Elapsed.TotalSeconds;
                double partial = e.BytesReceived;
                // Time left is remaining bytes over that speed; with 10,485,760 bytes in total the
                // example leaves 8,388,608 bytes, about 15.24 s, shown as "15 seconds".
                double time = (e.TotalBytesToReceive - e.BytesReceived) / speed;
                // Speed
                if (speed < 1024)
                {
                    lvi.Speed = speed.ToString("0.00") + " B/s";
                }
                else if (speed < 1048576)
                {
                    lvi.Speed = (speed / 1024).ToString("0.00") + " KB/s";
                }
                else if (speed < 1073741824)
                {
                    lvi.Speed = (speed / 1048576).ToString("0.00") + " MB/s";
                }
                else if (speed < 1099511627776)
                {
                    lvi.Speed = (speed / 1073741824).ToString("0.00") + " GB/s";
                }
                else
                {
                    lvi.Speed = (speed / 1099511627776).ToString("0.00") + " TB/s";
                }

                // Partial
                if (partial < 1024)
                {
                    lvi.PartialSize = string.Format("{0} B", partial.ToString("0.00"));
                }
                else if (partial < 1048576)
                {
                    lvi.PartialSize = string.Format("{0} KB", (partial / 1024).ToString("0.00"));
                }
                else if (partial < 1073741824)
                {
                    lvi.PartialSize = string.Format("{0} MB", (partial / 1048576).ToString("0.00"));
                }
                else if (partial < 1099511627776)
                {
                    lvi.PartialSize = string.Format("{0} GB", (partial / 1073741824).ToString("0.00"));
                }
                else
                {
                    lvi.PartialSize = string.Format("{0} TB", (partial / 1099511627776).ToString("0.00"));
                }

                // Seconds below a minute, whole minutes below an hour, then hours to one decimal;
                // e.g. 100 s is 1.67 minutes, shown as "2 minutes", and 5400 s as "1.5 hours".
                if (time < 60)
                {
                    lvi.Time = string.Format("{0} seconds", time.ToString("0"));
                }
                else if (time < 3600)
                {
                    lvi.Time = string.Format("{0} minutes", (time / 60).ToString("0"));
                }
                else
                {
                    lvi.Time = string.Format("{0} hours", (time / 3600).ToString("0.0"));
                }

                // Combines the four strings computed above into the single status line under the
                // title.
                lvi.lblInfo.Text = string.Format("{0} remaining - {1} of {2} ({3})", lvi.Time, lvi.PartialSize, lvi.TotalSize, lvi.Speed);
            };
        }

        /// <summary>
        /// Cancelling the close and hiding keeps the form, its rows and their running clients
        /// alive, so it can be shown again.
        /// </summary>
        private void frmDownload_FormClosing(object sender, FormClosingEventArgs e)
        {
            e.Cancel = true;
            Hide();
        }

        /// <summary>
        /// Each selected row's download is cancelled and the row removed on the window's thread,
        /// once this loop is done. Any exception there is ignored.
        /// </summary>
        private void btnDelete_Click(object sender, EventArgs e)
        {
            i = 0;
            while (i < lstDownload.Controls.Count)
            {
                // The cast throws if any child of the panel is not a DownloadItem.
                var lvi = (DownloadItem) lstDownload.Controls[i];
                if (lvi.Selected)
                {
                    var webClient = (WebClient) lvi.Tag;
                    // Removing inside the loop would shift later rows down one index, so that row
                    // would be skipped; BeginInvoke defers the removal until after the walk.
                    BeginInvoke((Action)(() =>
                        {
                            try
                            {
                                webClient.CancelAsync();
                                webClient.Dispose();
                                lstDownload.Controls.Remove(lvi);
                                lvi.Dispose();
                            }
                            catch (Exception)
                            {
                            }
                        }
                    ));
                }

                i += 1;
            }
        }

        private void btnOpenFolder_Click(object sender, EventArgs e)
        {
            i = 0;
            while (i < lstDownload.Controls.Count)
            {
                var lvi = (DownloadItem) lstDownload.Controls[i];
                if (lvi.Selected)
                {
                    string pathdir = lvi.Path;
                    // With /select, Explorer opens the containing folder and highlights the file;
                    // the quotes keep the path as one argument.
                    Process.Start("explorer.exe", "/select, \"" + pathdir + "\"");
                }

                i += 1;
            }
        }

        /// <summary>
        /// Only rows whose progress bar is hidden are disposed together with their client, on the
        /// window's thread once this loop is done. The completed handler hides that bar, so rows
        /// still downloading are left alone.
        /// </summary>
        private void btnClean_Click(object sender, EventArgs e)
        {
            i = 0;
            while (i < lstDownload.Controls.Count)
            {
                var lvi = (DownloadItem) lstDownload.Controls[i];
                var webClient = (WebClient) lvi.Tag;
                // One callback is queued for every row, selected or not; the progress bar test
                // happens when the callback runs.
                BeginInvoke((Action)(() =>
                    {
                        if (!lvi.pb.Visible)
                            try
                            {
                                lvi.Dispose();
                                webClient.Dispose();
                            }
                            catch (Exception)
                            {
                            }
                    }
                ));
                i += 1;
            }
        }


        private void btnOpenFile_Click(object sender, EventArgs e)
        {
            i = 0;
            while (i < lstDownload.Controls.Count)
            {
                var lvi = (DownloadItem) lstDownload.Controls[i];
                if (lvi.Selected)
                {
                    string pathdir = lvi.Path;
                    // Passing the file path to Explorer opens the file with its associated
                    // program. The quotes keep a path with spaces or commas as one argument.
                    Process.Start("explorer.exe", "\"" + pathdir + "\"");
                }

                i += 1;
            }
        }


        /// <summary>
        /// Shows one message box per selected item of listView1 with its index; both listView1 and
        /// this button are created hidden.
        /// </summary>
        private void btnPlay_Click(object sender, EventArgs e)
        {
            for (int index = 0; index < listView1.SelectedItems.Count; index++)
                MessageBox.Show(index.ToString());
        }

        private void frmDownload_Load(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// With no row or several rows selected, the three per-file buttons are disabled; Clean is
        /// never touched here.
        /// </summary>
        private void agent_Tick(object sender, EventArgs e)
        {
            if (lstDownload.selectedItems.Count != 1)
            {
                btnDelete.Enabled = false;
                btnOpenFile.Enabled = false;
                btnOpenFolder.Enabled = false;
            }
            else
            {
                btnDelete.Enabled = true;
                btnOpenFile.Enabled = true;
                btnOpenFolder.Enabled = true;
            }
        }

        /// <summary>
        /// Components created with the container, here imageList1 and agent, are disposed with the
        /// form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the toolbar, the hidden listView1 and the lstDownload panel that fills the space
        /// below the toolbar, and wires the click, tick, closing and load handlers; agent keeps the
        /// timer's default interval.
        /// </summary>
        private void InitializeComponent()
        {
            components = new Container();
            var resources = new ComponentResourceManager(typeof(frmDownload));
            toolStrip1 = new ToolStrip();
            btnPlay = new ToolStripButton();
            btnDelete = new ToolStripButton();
            btnOpenFile = new ToolStripButton();
            btnOpenFolder = new ToolStripButton();
            btnClean = new ToolStripButton();
            listView1 = new ListView();
            lstFileName = new ColumnHeader();
            lstSpeed = new ColumnHeader();
            lstProgress = new ColumnHeader();
            lstSize = new ColumnHeader();
            imageList1 = new ImageList(components);
            lstDownload = new lstDownload();
            agent = new Timer(components);
            toolStrip1.SuspendLayout();
            SuspendLayout();
            // toolStrip1
            toolStrip1.Items.AddRange(new ToolStripItem[] { btnPlay, btnDelete, btnOpenFile, btnOpenFolder, btnClean });
            toolStrip1.Location = new Point(0, 0);
            toolStrip1.Name = "toolStrip1";
            toolStrip1.RenderMode = ToolStripRenderMode.System;
            toolStrip1.Size = new Size(545, 25);
            toolStrip1.TabIndex = 0;
            toolStrip1.Text = "toolStrip1";
            // btnPlay
            btnPlay.DisplayStyle = ToolStripItemDisplayStyle.Image;
            btnPlay.Image = (Image) resources.GetObject("btnPlay.Image");
            btnPlay.ImageTransparentColor = Color.Magenta;
            btnPlay.Name = "btnPlay";
            btnPlay.Size = new Size(23, 22);
            btnPlay.Text = "Play/Pause";
            btnPlay.Visible = false;
            btnPlay.Click += new EventHandler(btnPlay_Click);
            // btnDelete
            btnDelete.DisplayStyle = ToolStripItemDisplayStyle.Image;
            btnDelete.Image = (Image) resources.GetObject("btnDelete.Image");
            btnDelete.ImageTransparentColor = Color.Magenta;
            btnDelete.Name = "btnDelete";
            btnDelete.Size = new Size(23, 22);
            btnDelete.Text = "Delete";
            btnDelete.Click += new EventHandler(btnDelete_Click);
            // btnOpenFile
            btnOpenFile.DisplayStyle = ToolStripItemDisplayStyle.Image;
            btnOpenFile.Image = (Image) resources.GetObject("btnOpenFile.Image");
            btnOpenFile.ImageTransparentColor = Color.Magenta;
            btnOpenFile.Name = "btnOpenFile";
            btnOpenFile.Size = new Size(23, 22);
            btnOpenFile.Text = "Open File";
            btnOpenFile.Click += new EventHandler(btnOpenFile_Click);
            // btnOpenFolder
            btnOpenFolder.DisplayStyle = ToolStripItemDisplayStyle.Image;
            btnOpenFolder.Image = (Image) resources.GetObject("btnOpenFolder.Image");
            btnOpenFolder.ImageTransparentColor = Color.Magenta;
            btnOpenFolder.Name = "btnOpenFolder";
            btnOpenFolder.Size = new Size(23, 22);
            btnOpenFolder.Text = "Open Folder";
            btnOpenFolder.Click += new EventHandler(btnOpenFolder_Click);
            // btnClean
            btnClean.DisplayStyle = ToolStripItemDisplayStyle.Image;
            btnClean.Image = (Image) resources.GetObject("btnClean.Image");
            btnClean.ImageTransparentColor = Color.Magenta;
            btnClean.Name = "btnClean";
            btnClean.Size = new Size(23, 22);
            btnClean.Text = "Clean Finished";
            btnClean.Click += new EventHandler(btnClean_Click);
            // listView1
            listView1.BackColor = SystemColors.Window;
            listView1.Columns.AddRange(new ColumnHeader[] { lstFileName, lstSpeed, lstProgress, lstSize });
            listView1.FullRowSelect = true;
            listView1.GridLines = true;
            listView1.HideSelection = false;
            listView1.Location = new Point(395, 269);
            listView1.Name = "listView1";
            listView1.Size = new Size(545, 425);
            listView1.SmallImageList = imageList1;
            listView1.TabIndex = 1;
            listView1.UseCompatibleStateImageBehavior = false;
            listView1.View = View.Details;
            listView1.Visible = false;
            // lstFileName
            lstFileName.Text = "File Name";
            lstFileName.Width = 160;
            // lstSpeed
            lstSpeed.Text = "Speed";
            lstSpeed.Width = 80;
            // lstProgress
            lstProgress.Text = "Progress";
            lstProgress.Width = 100;
            // lstSize
            lstSize.Text = "Size";
            lstSize.Width = 80;
            // imageList1
            imageList1.ColorDepth = ColorDepth.Depth32Bit;
            imageList1.ImageSize = new Size(16, 16);
            imageList1.TransparentColor = Color.Transparent;
            // lstDownload
            lstDownload.BackColor = SystemColors.Window;
            lstDownload.BackgroundImageLayout = ImageLayout.None;
            lstDownload.BorderStyle = BorderStyle.FixedSingle;
            lstDownload.Dock = DockStyle.Fill;
            lstDownload.ForeColor = SystemColors.WindowFrame;
            lstDownload.Location = new Point(0, 25);
            lstDownload.Name = "lstDownload";
            lstDownload.Size = new Size(545, 425);
            lstDownload.TabIndex = 2;
            // agent
            agent.Enabled = true;
            agent.Tick += new EventHandler(agent_Tick);
            // frmDownload
            AutoScaleDimensions = new SizeF(6f, 13f);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(545, 450);
            Controls.Add(lstDownload);
            Controls.Add(listView1);
            Controls.Add(toolStrip1);
            Icon = Properties.Resources.ICO103;
            Name = "frmDownload";
            Text = "Download Manager";
            FormClosing += new FormClosingEventHandler(frmDownload_FormClosing);
            Load += new EventHandler(frmDownload_Load);
            toolStrip1.ResumeLayout(false);
            toolStrip1.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
