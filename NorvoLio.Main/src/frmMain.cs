/*
 * Builds the browser's main window and sends each toolbar and address-bar action to the tab that
 * is selected. The constructor loads GBCONFIG.XML into xmldoc, creates the addons and themes
 * folders if needed, builds the single download window and opens a first tab. The same xmldoc and
 * appPath are then passed to every tab and to the add-on and market windows. Each tab's WebBrowser
 * reports back through event handlers. Navigating records the address of a possible download,
 * Navigated updates the address bar for the selected tab only, and FileDownload goes through
 * StartDownload into the shared download window.
 */
using System;
using System.Drawing;
using System.IO;
using System.Net;
using System.Windows.Forms;
using System.Xml;

namespace NorvoLio.Main
{
    /// <summary>
    /// The main window: the menu, the address bar and the tabs of frmBrowser. GBCONFIG.XML and the
    /// addons\ and themes\ folders live in appPath.
    /// </summary>
    public class frmMain : Form
    {
        private System.ComponentModel.IContainer components;
        public ToolStrip tbMenu;
        private ToolStripButton btnNewTab;
        private ToolStripButton btnFind;
        private ToolStripButton btnConsole;
        private ToolStripButton btnDownloads;
        private ToolStripButton btnAddOns;
        private ToolStripButton btnMarket;
        public AddressBar addressBar;
        public MdiTabControl.TabControl tbBrowser;
        /// <summary>
        /// A single download window for the whole app; every tab's downloads and the Downloads
        /// button show this instance again instead of creating a new one.
        /// </summary>
        public frmDownload download;
        /// <summary>
        /// Loaded once in the constructor and passed by reference to each tab and add-on window, so
        /// they all read and change the same in-memory configuration.
        /// </summary>
        public XmlDataDocument xmldoc;
        public string appPath;

        public frmMain(string appPath)
        {
            // Must run first: NewTab at the end adds pages to tbBrowser, and the Navigated handler
            // writes to addressBar, and both controls are created here.
            InitializeComponent();
            this.appPath = appPath;
            xmldoc = new XmlDataDocument();
            // Load throws if the file is missing or not well-formed XML, and the exception leaves
            // the constructor, so the window cannot open without this file.
            xmldoc.Load(appPath + "\\GBCONFIG.XML");
            // CreateDirectory does nothing when the folder already exists; frmTheme calls GetFiles
            // on themes\, which throws if that folder is missing.
            Directory.CreateDirectory(appPath + "\\addons");
            Directory.CreateDirectory(appPath + "\\themes");
            download = new frmDownload();
            NewTab();
        }

        /// <summary>
        /// The form of the selected tab.
        /// </summary>
        public frmBrowser CurrentTab
        {
            // The cast holds because NewTab adds only frmBrowser pages to tbBrowser.
            get { return (frmBrowser)tbBrowser.SelectedForm; }
        }

        /// <summary>
        /// Creates and wires a tab, adds it to tbBrowser and returns its form so a caller can
        /// navigate it.
        /// </summary>
        public frmBrowser NewTab()
        {
            frmBrowser browser = new frmBrowser(xmldoc, appPath);
            browser.Text = "New Tab";
            // Lets script in the page call public members of this tab's form through
            // window.external.
            browser.wbBrowser.ObjectForScripting = browser;
            // FileDownload's arguments carry no URL, so the address from the latest Navigating is
            // stored here for StartDownload to read.
            browser.wbBrowser.Navigating += (sender, e) => browser.downloadURL = e.Url;
            browser.wbBrowser.Navigated += (sender, e) =>
            {
                // Background tabs also navigate; without this check a page loading in an
                // unselected tab would overwrite the address of the tab the user is looking at.
                if (browser == CurrentTab)
                    addressBar.textTotal = e.Url.ToString();
            };
            browser.wbBrowser.FileDownload += (sender, e) => StartDownload(browser.downloadURL);
            tbBrowser.TabPages.Add(browser);
            return browser;
        }

        /// <summary>
        /// Asks where to save url, then hands it to the download manager with the size that a HEAD
        /// request gives.
        /// </summary>
        public void StartDownload(Uri url)
        {
            using (SaveFileDialog save = new SaveFileDialog())
            {
                save.FileName = Path.GetFileName(url.LocalPath);
                // Cancelling returns before any network request is made.
                if (save.ShowDialog() != DialogResult.OK)
                    return;
                // Stays 0 when the HEAD request fails; a response without Content-Length gives
                // ContentLength -1, and that value is passed on as it is.
                double size = 0;
                // Only WebException is caught, so a server that rejects HEAD still gets the
                // download queued. Other errors, such as NotSupportedException from Create for an
                // unknown scheme, propagate.
                try
                {
                    WebRequest request = WebRequest.Create(url);
                    // HEAD asks for headers only, so the size is known without transferring the
                    // body.
                    request.Method = "HEAD";
                    using (WebResponse response = request.GetResponse())
                        size = response.ContentLength;
                }
                catch (WebException)
                {
                }
                // save.FileName is the full path the user picked, not only the suggested name.
                download.AddLVItem(url.ToString(), url, size, save.FileName);
                download.Show();
            }
        }

        private void addressBar_KeyDown(object sender, KeyEventArgs e)
        {
            // With no tab open, Enter does nothing and the key passes through.
            if (e.KeyCode == Keys.Enter && CurrentTab != null)
            {
                CurrentTab.wbBrowser.Navigate(addressBar.textTotal);
                // Stops the Enter key from reaching the text box after the navigation has started.
                e.SuppressKeyPress = true;
            }
        }

        private void btnNewTab_Click(object sender, EventArgs e)
        {
            NewTab();
        }

        private void btnFind_Click(object sender, EventArgs e)
        {
            CurrentTab.searchBar.Visible = true;
        }

        private void btnConsole_Click(object sender, EventArgs e)
        {
            CurrentTab.splitConsole.Panel2Collapsed = !CurrentTab.splitConsole.Panel2Collapsed;
        }

        private void btnDownloads_Click(object sender, EventArgs e)
        {
            download.Show();
        }

        private void btnAddOns_Click(object sender, EventArgs e)
        {
            // Passing this lets add-on code act on the main window, for example by adding items to
            // the public tbMenu; each click opens a new window.
            new frmAddOns(xmldoc, appPath, this).Show();
        }

        private void btnMarket_Click(object sender, EventArgs e)
        {
            new frmAddOnsManage(appPath, xmldoc).Show();
        }

        /// <summary>
        /// With more than one tab open, asks first: Yes closes all, No closes only the current tab
        /// and keeps the window, anything else keeps everything.
        /// </summary>
        private void frmMain_FormClosing(object sender, FormClosingEventArgs e)
        {
            // With zero or one tab the window closes without asking.
            if (tbBrowser.TabPages.Count <= 1)
                return;
            DialogResult answer = frmCloseTabs.ShowDialog2();
            if (answer == DialogResult.Yes)
                return;
            e.Cancel = true;
            if (answer == DialogResult.No)
                CurrentTab.Close();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Controls are added in the order Fill, then addressBar, then tbMenu. Docking uses reverse
        /// order, so tbMenu (a ToolStrip docked Top by default) takes the top edge, addressBar goes
        /// below it and tbBrowser fills the rest.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            tbMenu = new ToolStrip();
            btnNewTab = new ToolStripButton();
            btnFind = new ToolStripButton();
            btnConsole = new ToolStripButton();
            btnDownloads = new ToolStripButton();
            btnAddOns = new ToolStripButton();
            btnMarket = new ToolStripButton();
            addressBar = new AddressBar();
            tbBrowser = new MdiTabControl.TabControl();
            tbMenu.SuspendLayout();
            SuspendLayout();
            // tbMenu
            tbMenu.Items.AddRange(new ToolStripItem[] { btnNewTab, btnFind, btnConsole, btnDownloads, btnAddOns, btnMarket });
            tbMenu.Name = "tbMenu";
            tbMenu.RenderMode = ToolStripRenderMode.System;
            tbMenu.TabIndex = 0;
            // btnNewTab
            btnNewTab.DisplayStyle = ToolStripItemDisplayStyle.Text;
            btnNewTab.Name = "btnNewTab";
            btnNewTab.Text = "New Tab";
            btnNewTab.Click += new EventHandler(btnNewTab_Click);
            // btnFind
            btnFind.DisplayStyle = ToolStripItemDisplayStyle.Text;
            btnFind.Name = "btnFind";
            btnFind.Text = "Find";
            btnFind.Click += new EventHandler(btnFind_Click);
            // btnConsole
            btnConsole.DisplayStyle = ToolStripItemDisplayStyle.Text;
            btnConsole.Name = "btnConsole";
            btnConsole.Text = "Console";
            btnConsole.Click += new EventHandler(btnConsole_Click);
            // btnDownloads
            btnDownloads.DisplayStyle = ToolStripItemDisplayStyle.Text;
            btnDownloads.Name = "btnDownloads";
            btnDownloads.Text = "Downloads";
            btnDownloads.Click += new EventHandler(btnDownloads_Click);
            // btnAddOns
            btnAddOns.DisplayStyle = ToolStripItemDisplayStyle.Text;
            btnAddOns.Name = "btnAddOns";
            btnAddOns.Text = "Add-ons";
            btnAddOns.Click += new EventHandler(btnAddOns_Click);
            // btnMarket
            btnMarket.DisplayStyle = ToolStripItemDisplayStyle.Text;
            btnMarket.Name = "btnMarket";
            btnMarket.Text = "Market";
            btnMarket.Click += new EventHandler(btnMarket_Click);
            // addressBar
            addressBar.Dock = DockStyle.Top;
            addressBar.Font = new Font("Microsoft Sans Serif", 11.25F);
            addressBar.Name = "addressBar";
            addressBar.TabIndex = 1;
            addressBar.KeyDown += new KeyEventHandler(addressBar_KeyDown);
            // tbBrowser
            tbBrowser.Dock = DockStyle.Fill;
            tbBrowser.Name = "tbBrowser";
            tbBrowser.TabIndex = 2;
            // frmMain
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(1024, 700);
            Controls.Add(tbBrowser);
            Controls.Add(addressBar);
            Controls.Add(tbMenu);
            Icon = Properties.Resources.ICO101;
            Name = "frmMain";
            Text = "NorvoLio";
            FormClosing += new FormClosingEventHandler(frmMain_FormClosing);
            tbMenu.ResumeLayout(false);
            tbMenu.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
