namespace NorvoLio.Main
{
    partial class frmBrowser
    {
        /// <summary>
        /// Variable del diseñador necesaria.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Limpiar los recursos que se estén usando.
        /// </summary>
        /// <param name="disposing">true si los recursos gestionados se deben eliminar; false en caso contrario.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Código generado por el Diseñador de Windows Forms

        /// <summary>
        /// Método necesario para admitir el Diseñador. No se puede modificar
        /// el contenido de este método con el editor de código.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmBrowser));
            this.splitConsole = new System.Windows.Forms.SplitContainer();
            this.pingpong = new System.Windows.Forms.PictureBox();
            this.wbBrowser = new Vornext.exBrowser.ExtendedWebBrowser();
            this.tbConsole = new System.Windows.Forms.TabControl();
            this.htmlCode = new System.Windows.Forms.TabPage();
            this.txtCode = new System.Windows.Forms.RichTextBox();
            this.pageInfo = new System.Windows.Forms.TabPage();
            this.lblGV = new System.Windows.Forms.Label();
            this.lblSM = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.gbConsole = new System.Windows.Forms.TabPage();
            this.lstConsole = new System.Windows.Forms.DataGridView();
            this.logIcon = new System.Windows.Forms.DataGridViewImageColumn();
            this.Message = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.txtConsole = new System.Windows.Forms.TextBox();
            this.ohtherIcons = new System.Windows.Forms.ImageList(this.components);
            this.pingPongTimer = new System.Windows.Forms.Timer(this.components);
            this.searchBar = new System.Windows.Forms.ToolStrip();
            this.txtSearchBar = new System.Windows.Forms.ToolStripTextBox();
            this.btnFindPrevious = new System.Windows.Forms.ToolStripButton();
            this.btnFindNext = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.chkWholeWordOnly = new NorvoLio.Main.ToolStripCheckedBox();
            this.chkMatchCase = new NorvoLio.Main.ToolStripCheckedBox();
            this.closeFind = new System.Windows.Forms.ToolStripButton();
            this.extendedWebClient1 = new NorvoLio.Main.ExtendedWebClient();
            this.splitConsole.Panel1.SuspendLayout();
            this.splitConsole.Panel2.SuspendLayout();
            this.splitConsole.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pingpong)).BeginInit();
            this.tbConsole.SuspendLayout();
            this.htmlCode.SuspendLayout();
            this.pageInfo.SuspendLayout();
            this.gbConsole.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.lstConsole)).BeginInit();
            this.searchBar.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitConsole
            // 
            this.splitConsole.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitConsole.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            this.splitConsole.Location = new System.Drawing.Point(0, 27);
            this.splitConsole.Name = "splitConsole";
            this.splitConsole.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitConsole.Panel1
            // 
            this.splitConsole.Panel1.Controls.Add(this.pingpong);
            this.splitConsole.Panel1.Controls.Add(this.wbBrowser);
            // 
            // splitConsole.Panel2
            // 
            this.splitConsole.Panel2.Controls.Add(this.tbConsole);
            this.splitConsole.Size = new System.Drawing.Size(800, 423);
            this.splitConsole.SplitterDistance = 273;
            this.splitConsole.TabIndex = 1;
            // 
            // pingpong
            // 
            this.pingpong.BackColor = System.Drawing.Color.Red;
            this.pingpong.Location = new System.Drawing.Point(0, 0);
            this.pingpong.Name = "pingpong";
            this.pingpong.Size = new System.Drawing.Size(48, 48);
            this.pingpong.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.pingpong.TabIndex = 2;
            this.pingpong.TabStop = false;
            this.pingpong.Tag = "0";
            this.pingpong.Visible = false;
            // 
            // wbBrowser
            // 
            this.wbBrowser.Dock = System.Windows.Forms.DockStyle.Fill;
            this.wbBrowser.Location = new System.Drawing.Point(0, 0);
            this.wbBrowser.MinimumSize = new System.Drawing.Size(20, 20);
            this.wbBrowser.Name = "wbBrowser";
            this.wbBrowser.Size = new System.Drawing.Size(800, 273);
            this.wbBrowser.TabIndex = 0;
            this.wbBrowser.Navigated += new System.Windows.Forms.WebBrowserNavigatedEventHandler(this.wbBrowser_Navigated);
            this.wbBrowser.DocumentCompleted += new System.Windows.Forms.WebBrowserDocumentCompletedEventHandler(this.wbBrowser_DocumentCompleted);
            // 
            // tbConsole
            // 
            this.tbConsole.Controls.Add(this.htmlCode);
            this.tbConsole.Controls.Add(this.pageInfo);
            this.tbConsole.Controls.Add(this.gbConsole);
            this.tbConsole.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tbConsole.ImageList = this.ohtherIcons;
            this.tbConsole.ItemSize = new System.Drawing.Size(70, 24);
            this.tbConsole.Location = new System.Drawing.Point(0, 0);
            this.tbConsole.Name = "tbConsole";
            this.tbConsole.SelectedIndex = 0;
            this.tbConsole.Size = new System.Drawing.Size(800, 146);
            this.tbConsole.TabIndex = 0;
            // 
            // htmlCode
            // 
            this.htmlCode.Controls.Add(this.txtCode);
            this.htmlCode.ImageIndex = 5;
            this.htmlCode.Location = new System.Drawing.Point(4, 28);
            this.htmlCode.Name = "htmlCode";
            this.htmlCode.Padding = new System.Windows.Forms.Padding(3);
            this.htmlCode.Size = new System.Drawing.Size(792, 114);
            this.htmlCode.TabIndex = 0;
            this.htmlCode.Text = "HTML Code";
            this.htmlCode.UseVisualStyleBackColor = true;
            // 
            // txtCode
            // 
            this.txtCode.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtCode.Font = new System.Drawing.Font("Courier New", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtCode.Location = new System.Drawing.Point(3, 3);
            this.txtCode.Name = "txtCode";
            this.txtCode.ReadOnly = true;
            this.txtCode.Size = new System.Drawing.Size(786, 108);
            this.txtCode.TabIndex = 0;
            this.txtCode.Text = "";
            // 
            // pageInfo
            // 
            this.pageInfo.Controls.Add(this.lblGV);
            this.pageInfo.Controls.Add(this.lblSM);
            this.pageInfo.Controls.Add(this.label2);
            this.pageInfo.Controls.Add(this.label1);
            this.pageInfo.ImageIndex = 6;
            this.pageInfo.Location = new System.Drawing.Point(4, 28);
            this.pageInfo.Name = "pageInfo";
            this.pageInfo.Padding = new System.Windows.Forms.Padding(3);
            this.pageInfo.Size = new System.Drawing.Size(792, 114);
            this.pageInfo.TabIndex = 1;
            this.pageInfo.Text = "GB Info";
            this.pageInfo.UseVisualStyleBackColor = true;
            // 
            // lblGV
            // 
            this.lblGV.AutoSize = true;
            this.lblGV.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblGV.Location = new System.Drawing.Point(99, 40);
            this.lblGV.Name = "lblGV";
            this.lblGV.Size = new System.Drawing.Size(38, 13);
            this.lblGV.TabIndex = 3;
            this.lblGV.Text = "(N/A)";
            // 
            // lblSM
            // 
            this.lblSM.AutoSize = true;
            this.lblSM.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblSM.Location = new System.Drawing.Point(97, 17);
            this.lblSM.Name = "lblSM";
            this.lblSM.Size = new System.Drawing.Size(82, 13);
            this.lblSM.TabIndex = 2;
            this.lblSM.Text = "No standards";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(8, 40);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(85, 13);
            this.label2.TabIndex = 1;
            this.label2.Text = "GBXNE Version:";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(8, 17);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(83, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Standard Mode:";
            // 
            // gbConsole
            // 
            this.gbConsole.Controls.Add(this.lstConsole);
            this.gbConsole.Controls.Add(this.txtConsole);
            this.gbConsole.ImageIndex = 7;
            this.gbConsole.Location = new System.Drawing.Point(4, 28);
            this.gbConsole.Name = "gbConsole";
            this.gbConsole.Padding = new System.Windows.Forms.Padding(3);
            this.gbConsole.Size = new System.Drawing.Size(792, 114);
            this.gbConsole.TabIndex = 2;
            this.gbConsole.Text = "Console";
            this.gbConsole.UseVisualStyleBackColor = true;
            // 
            // lstConsole
            // 
            this.lstConsole.AllowUserToAddRows = false;
            this.lstConsole.AllowUserToDeleteRows = false;
            this.lstConsole.AllowUserToResizeColumns = false;
            this.lstConsole.AllowUserToResizeRows = false;
            this.lstConsole.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells;
            this.lstConsole.BackgroundColor = System.Drawing.SystemColors.Window;
            this.lstConsole.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lstConsole.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None;
            this.lstConsole.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            this.lstConsole.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.lstConsole.ColumnHeadersVisible = false;
            this.lstConsole.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.logIcon,
            this.Message});
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.lstConsole.DefaultCellStyle = dataGridViewCellStyle1;
            this.lstConsole.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lstConsole.Location = new System.Drawing.Point(3, 3);
            this.lstConsole.MultiSelect = false;
            this.lstConsole.Name = "lstConsole";
            this.lstConsole.ReadOnly = true;
            this.lstConsole.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
            this.lstConsole.RowHeadersVisible = false;
            this.lstConsole.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.lstConsole.Size = new System.Drawing.Size(786, 88);
            this.lstConsole.TabIndex = 1;
            // 
            // logIcon
            // 
            this.logIcon.FillWeight = 24F;
            this.logIcon.HeaderText = "Icon";
            this.logIcon.Name = "logIcon";
            this.logIcon.ReadOnly = true;
            this.logIcon.Width = 24;
            // 
            // Message
            // 
            this.Message.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.Message.HeaderText = "Message";
            this.Message.Name = "Message";
            this.Message.ReadOnly = true;
            // 
            // txtConsole
            // 
            this.txtConsole.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.txtConsole.Location = new System.Drawing.Point(3, 91);
            this.txtConsole.Name = "txtConsole";
            this.txtConsole.Size = new System.Drawing.Size(786, 20);
            this.txtConsole.TabIndex = 0;
            this.txtConsole.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txtConsole_KeyDown);
            // 
            // ohtherIcons
            // 
            this.ohtherIcons.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("ohtherIcons.ImageStream")));
            this.ohtherIcons.TransparentColor = System.Drawing.Color.Transparent;
            this.ohtherIcons.Images.SetKeyName(0, "Calendar");
            this.ohtherIcons.Images.SetKeyName(1, "DocIcon");
            this.ohtherIcons.Images.SetKeyName(2, "info.ico");
            this.ohtherIcons.Images.SetKeyName(3, "warn.ico");
            this.ohtherIcons.Images.SetKeyName(4, "error.ico");
            this.ohtherIcons.Images.SetKeyName(5, "HTMLPage.png");
            this.ohtherIcons.Images.SetKeyName(6, "gbinfo.png");
            this.ohtherIcons.Images.SetKeyName(7, "jsconsole.png");
            this.ohtherIcons.Images.SetKeyName(8, "OrgChartHS.png");
            this.ohtherIcons.Images.SetKeyName(9, "performance.png");
            // 
            // pingPongTimer
            // 
            this.pingPongTimer.Tick += new System.EventHandler(this.pingPongTimer_Tick);
            // 
            // searchBar
            // 
            this.searchBar.BackColor = System.Drawing.SystemColors.Control;
            this.searchBar.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.txtSearchBar,
            this.btnFindPrevious,
            this.btnFindNext,
            this.toolStripSeparator1,
            this.chkWholeWordOnly,
            this.chkMatchCase,
            this.closeFind});
            this.searchBar.Location = new System.Drawing.Point(0, 0);
            this.searchBar.Name = "searchBar";
            this.searchBar.Padding = new System.Windows.Forms.Padding(0, 2, 1, 2);
            this.searchBar.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            this.searchBar.Size = new System.Drawing.Size(800, 27);
            this.searchBar.TabIndex = 2;
            this.searchBar.Text = "toolStrip1";
            this.searchBar.Visible = false;
            // 
            // txtSearchBar
            // 
            this.txtSearchBar.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.txtSearchBar.Name = "txtSearchBar";
            this.txtSearchBar.Size = new System.Drawing.Size(150, 23);
            // 
            // btnFindPrevious
            // 
            this.btnFindPrevious.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnFindPrevious.Image = ((System.Drawing.Image)(resources.GetObject("btnFindPrevious.Image")));
            this.btnFindPrevious.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnFindPrevious.Name = "btnFindPrevious";
            this.btnFindPrevious.Size = new System.Drawing.Size(23, 20);
            this.btnFindPrevious.Text = "Previous";
            this.btnFindPrevious.Click += new System.EventHandler(this.btnFindPrevious_Click);
            // 
            // btnFindNext
            // 
            this.btnFindNext.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.btnFindNext.Image = ((System.Drawing.Image)(resources.GetObject("btnFindNext.Image")));
            this.btnFindNext.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.btnFindNext.Name = "btnFindNext";
            this.btnFindNext.Size = new System.Drawing.Size(23, 20);
            this.btnFindNext.Text = "Next";
            this.btnFindNext.Click += new System.EventHandler(this.btnFindNext_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(6, 23);
            // 
            // chkWholeWordOnly
            // 
            this.chkWholeWordOnly.MyCheckBox.AccessibleName = "chkWholeWordOnly";
            this.chkWholeWordOnly.MyCheckBox.Location = new System.Drawing.Point(213, 3);
            this.chkWholeWordOnly.MyCheckBox.Name = "toolStripCheckedBox1";
            this.chkWholeWordOnly.MyCheckBox.Size = new System.Drawing.Size(151, 20);
            this.chkWholeWordOnly.MyCheckBox.TabIndex = 1;
            this.chkWholeWordOnly.MyCheckBox.Text = "Match &whole word only";
            this.chkWholeWordOnly.Name = "chkWholeWordOnly";
            this.chkWholeWordOnly.Size = new System.Drawing.Size(151, 20);
            this.chkWholeWordOnly.Text = "Match &whole word only";
            // 
            // chkMatchCase
            // 
            this.chkMatchCase.MyCheckBox.AccessibleName = "chkMatchCase";
            this.chkMatchCase.MyCheckBox.Location = new System.Drawing.Point(364, 3);
            this.chkMatchCase.MyCheckBox.Name = "toolStripCheckedBox1";
            this.chkMatchCase.MyCheckBox.Size = new System.Drawing.Size(86, 20);
            this.chkMatchCase.MyCheckBox.TabIndex = 1;
            this.chkMatchCase.MyCheckBox.Text = "Match &case";
            this.chkMatchCase.Name = "chkMatchCase";
            this.chkMatchCase.Size = new System.Drawing.Size(86, 20);
            this.chkMatchCase.Text = "Match &case";
            // 
            // closeFind
            // 
            this.closeFind.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.closeFind.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.closeFind.Font = new System.Drawing.Font("Marlett", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(2)));
            this.closeFind.Image = ((System.Drawing.Image)(resources.GetObject("closeFind.Image")));
            this.closeFind.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.closeFind.Name = "closeFind";
            this.closeFind.Size = new System.Drawing.Size(23, 20);
            this.closeFind.Text = "r";
            this.closeFind.ToolTipText = "Close";
            this.closeFind.Click += new System.EventHandler(this.closeFind_Click);
            // 
            // extendedWebClient1
            // 
            this.extendedWebClient1.BaseAddress = "";
            this.extendedWebClient1.CachePolicy = null;
            this.extendedWebClient1.ConnectionLimit = 8;
            this.extendedWebClient1.Credentials = null;
            this.extendedWebClient1.Encoding = ((System.Text.Encoding)(resources.GetObject("extendedWebClient1.Encoding")));
            this.extendedWebClient1.Headers = ((System.Net.WebHeaderCollection)(resources.GetObject("extendedWebClient1.Headers")));
            this.extendedWebClient1.QueryString = ((System.Collections.Specialized.NameValueCollection)(resources.GetObject("extendedWebClient1.QueryString")));
            this.extendedWebClient1.UseDefaultCredentials = false;
            // 
            // frmBrowser
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(800, 450);
            this.Controls.Add(this.splitConsole);
            this.Controls.Add(this.searchBar);
            this.DoubleBuffered = true;
            this.Name = "frmBrowser";
            this.Text = "frmBrowser";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmBrowser_FormClosed);
            this.Load += new System.EventHandler(this.frmBrowser_Load);
            this.splitConsole.Panel1.ResumeLayout(false);
            this.splitConsole.Panel1.PerformLayout();
            this.splitConsole.Panel2.ResumeLayout(false);
            this.splitConsole.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pingpong)).EndInit();
            this.tbConsole.ResumeLayout(false);
            this.htmlCode.ResumeLayout(false);
            this.pageInfo.ResumeLayout(false);
            this.pageInfo.PerformLayout();
            this.gbConsole.ResumeLayout(false);
            this.gbConsole.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.lstConsole)).EndInit();
            this.searchBar.ResumeLayout(false);
            this.searchBar.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
        public System.Windows.Forms.SplitContainer splitConsole;
        public System.Windows.Forms.TabControl tbConsole;
        public System.Windows.Forms.TabPage htmlCode;
        public System.Windows.Forms.RichTextBox txtCode;
        public System.Windows.Forms.TabPage pageInfo;
        public System.Windows.Forms.Label lblGV;
        public System.Windows.Forms.Label lblSM;
        public System.Windows.Forms.Label label2;
        public System.Windows.Forms.Label label1;
        public System.Windows.Forms.TabPage gbConsole;
        public System.Windows.Forms.DataGridView lstConsole;
        public System.Windows.Forms.DataGridViewImageColumn logIcon;
        public System.Windows.Forms.DataGridViewTextBoxColumn Message;
        public System.Windows.Forms.TextBox txtConsole;
        public System.Windows.Forms.ImageList ohtherIcons;
        public Vornext.exBrowser.ExtendedWebBrowser wbBrowser;
        private ExtendedWebClient extendedWebClient1;
        public System.Windows.Forms.PictureBox pingpong;
        public System.Windows.Forms.Timer pingPongTimer;
    }
}
