/*
 * Builds the Add-Ons window. frmAddOns holds a tab control with a theme page and frmAddOn, and
 * frmAddOn lists, installs, removes, enables and disables add-on assemblies. frmAddOn loads each
 * .gbo file from addons\ into the app domain once. ReloadList then makes one row, keyed by the
 * add-on code, for each add-on type whose file is still there. When Enable or Remove acts, the
 * selected row's Name, which is that code, leads back to the add-on or its file. btnEnable's text
 * records which of its two actions comes next.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Resources;
using NorvoLio.Main.Properties;
using System.Drawing;
using System.Xml;
using System.Collections.Generic;
using System.Security.Permissions;
using ACE;
using MdiTabControl;
namespace NorvoLio.Main
{
    public class frmAddOn : Form
    {
        /// <summary>
        /// This is the install folder, and the add-on files live in its addons subfolder.
        /// </summary>
        private string appPath;
        /// <summary>
        /// This is the main window. Add-ons receive it when they are enabled or disabled, and its
        /// tbMenu takes their items.
        /// </summary>
        private frmMain frmMain;
        private System.ComponentModel.IContainer components;
        private Button btnEnable;
        private Button btnRemove;
        private Button btnInstallAddOn;
        private OpenFileDialog installAddOn;
        private lstAddOns lstAddOns;
        public frmAddOn(string appPath, frmMain frmMain)
        {
            InitializeComponent();
            this.appPath = appPath;
            this.frmMain = frmMain;
            // This throws if addons\ is missing. A file is loaded only when no loaded assembly has
            // the same full name, so reopening the window does not load an add-on twice. Loading
            // from bytes leaves the file on disk free for Remove to delete.
            foreach (FileInfo f in new DirectoryInfo(appPath + "\\addons\\").GetFiles("*.gbo"))
                if (!Array.Exists(AppDomain.CurrentDomain.GetAssemblies(), a => a.FullName == AssemblyName.GetAssemblyName(f.FullName).FullName))
                    Assembly.Load(File.ReadAllBytes(appPath + "\\addons\\" + f.Name));
            ReloadList();
        }
        public void AddAddOnItem(string key, string name, string description, string copyright, string author, Image logo)
        {
            AddOnItem addOn = new AddOnItem();
            // The row's Name holds the add-on code. ReloadList's duplicate check, Remove's file
            // name and Enable's type lookup all rely on it.
            addOn.Name = key;
            if (addOn.EnabledAddOn)
                addOn.lblTitle.Text = string.Format("{0} ({1}) - Enabled", name, author);
            else
                addOn.lblTitle.Text = string.Format("{0} ({1})", name, author);
            addOn.lblDescription.Text = description + "\n" + copyright;
            if (logo != null)
            {
                addOn.picThemeLogo.Image = logo;
            }
            else
            {
                // An add-on without a logo gets the 32 by 32 image of the ICO114 icon.
                addOn.picThemeLogo.Image = new Icon(NorvoLio.Main.Properties.Resources.ICO114, 32, 32).ToBitmap();
            }
            // This caps the description's width at the free room beside the logo, so the
            // auto-sized label wraps. The height of 0 leaves its height unlimited. On a 400-wide
            // row the cap is 344.
            EventHandler resize = (sender, e) =>
            {
                addOn.lblDescription.MaximumSize = new Size(addOn.sSize.Width, 0);
            };
            Resize += resize;
            // The handler is unhooked when the row is disposed, so the form stops calling into
            // rows that are gone.
            addOn.Disposed += (sender, e) => Resize -= resize;
            addOn.Dock = DockStyle.Top;
            this.lstAddOns.Controls.Add(addOn);
        }
        public void ReloadList()
        {
            // Every loaded assembly is scanned, including the program's own, not only those that
            // came from .gbo files.
            foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                foreach (Type type in assembly.GetTypes())
                {
                    if (type.GetInterface("AddOn") != null)
                    {
                        // An instance is made only to read its code and details, which needs a
                        // public parameterless constructor.
                        AddOn addOn = Activator.CreateInstance(type) as AddOn;
                        // An add-on stays loaded after Remove deletes its file: only those whose
                        // file is in addons\ are listed.
                        if (!File.Exists(appPath + "\\addons\\" + addOn.AddOn_Code() + ".gbo"))
                            continue;
                        try
                        {
                            // The key indexer returns null when no row has that name, so GetType
                            // throws and the catch adds the row. A row that already exists is left
                            // as it is.
                            lstAddOns.Controls[addOn.AddOn_Code()].GetType();
                        }
                        catch
                        {
                            AddAddOnItem(addOn.AddOn_Code(), addOn.AddOn_Name(), addOn.AddOn_Description(), addOn.AddOn_Copyright(), addOn.AddOn_Author(), addOn.AddOn_Logo());
                        }
                    }
                }
            }
        }
        private void btnInstallAddOn_Click(object sender, EventArgs e)
        {
            // Cancelling the dialog changes nothing.
            if (installAddOn.ShowDialog() != DialogResult.OK)
                return;
            // Each AddOn type in the chosen file copies the file to addons\ under that type's
            // code, overwriting any file of the same name, and then the list is rebuilt.
            foreach (Type type in Assembly.Load(File.ReadAllBytes(installAddOn.FileName)).GetTypes())
            {
                if (type.GetInterface("AddOn") != null)
                {
                    AddOn addOn = Activator.CreateInstance(type) as AddOn;
                    File.Copy(installAddOn.FileName, appPath + "\\addons\\" + addOn.AddOn_Code() + ".gbo", true);
                    // Disposing a row also takes it out of the list and fires its Disposed
                    // handler, which unhooks its resize handler. The loop ends when the list is
                    // empty.
                    while (this.lstAddOns.Controls.Count > 0)
                        this.lstAddOns.Controls[0].Dispose();
                    this.lstAddOns.Controls.Clear();
                    // The new add-on appears because its assembly is now loaded and its file now
                    // exists.
                    this.ReloadList();
                }
            }
        }
        private void btnRemove_Click(object sender, EventArgs e)
        {            
            if (lstAddOns.SelectedAddOn == null) return; // no add-on chosen yet
            if (MessageBox.Show("¿Do you want to delete this add-on?", "NorvoLio", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) == DialogResult.Yes)
            {
                // The file name is built from the row's Name, which is the add-on code.
                new FileInfo(appPath + "\\addons\\" + lstAddOns.SelectedAddOn.Name + ".gbo").Delete();
                lstAddOns.Controls.Remove(lstAddOns.SelectedAddOn);
            }
        }
        private void btnEnable_Click(object sender, EventArgs e)
        {
            if (lstAddOns.SelectedAddOn == null) return; // no add-on chosen yet
            // The button's text is the only record of which action to take. lstAddOns_IndexChanged
            // sets it from the selected row.
            if (btnEnable.Text == "Enable")
            {
                // The first type whose code matches the selected row is acted on through a new
                // instance, and the method returns at once. With no match, nothing changes.
                foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
                {
                    foreach (Type type in assembly.GetTypes())
                    {
                        if (type.GetInterface("AddOn") != null)
                        {
                            AddOn addOn = Activator.CreateInstance(type) as AddOn;
                            if (addOn.AddOn_Code() == lstAddOns.SelectedAddOn.Name)
                            {
                                // enableAddOn runs first. Any failure to get or add the menu items
                                // is swallowed, and the row is still marked enabled.
                                addOn.enableAddOn(this.frmMain);
                                try
                                {
                                    this.frmMain.tbMenu.Items.AddRange(addOn.addOnItems());
                                }
                                catch
                                {
                                }
                                this.lstAddOns.SelectedAddOn.EnabledAddOn = true;
                                this.btnEnable.Text = "Disable";
                                return;
                            }
                        }
                    }
                }
            }
            else
            {
                foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
                {
                    foreach (Type type in assembly.GetTypes())
                    {
                        if (type.GetInterface("AddOn") != null)
                        {
                            AddOn addOn = Activator.CreateInstance(type) as AddOn;
                            if (addOn.AddOn_Code() == lstAddOns.SelectedAddOn.Name)
                            {
                                // A new instance is disabled, not the one that was enabled.
                                addOn.disableAddOn(this.frmMain);
                                this.lstAddOns.SelectedAddOn.EnabledAddOn = false;
                                this.btnEnable.Text = "Enable";
                                return;
                            }
                        }
                    }
                }
            }
        }

        private void lstAddOns_IndexChanged(object sender, EventArgs e)
        {
            // A row click sets SelectedAddOn before it raises this event, so on that path the
            // selection is never null.
            if (this.lstAddOns.SelectedAddOn.EnabledAddOn)
            {
                this.btnEnable.Text = "Disable";
            }
            else
            {
                this.btnEnable.Text = "Enable";
            }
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
        /// This builds the buttons, file dialog and list and wires their handlers. btnEnable starts
        /// out reading Enable.
        /// </summary>
        private void InitializeComponent()
        {
            this.btnEnable = new Button();
            this.btnRemove = new Button();
            this.btnInstallAddOn = new Button();
            this.installAddOn = new OpenFileDialog();
            this.lstAddOns = new lstAddOns();
            this.SuspendLayout();
            this.btnEnable.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.btnEnable.Location = new Point(713, 415);
            this.btnEnable.Name = "btnEnable";
            this.btnEnable.Size = new Size(75, 23);
            this.btnEnable.TabIndex = 18;
            this.btnEnable.Text = "Enable";
            this.btnEnable.UseVisualStyleBackColor = true;
            this.btnEnable.Click += new EventHandler(this.btnEnable_Click);
            this.btnRemove.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.btnRemove.Location = new Point(632, 415);
            this.btnRemove.Name = "btnRemove";
            this.btnRemove.Size = new Size(75, 23);
            this.btnRemove.TabIndex = 17;
            this.btnRemove.Text = "Remove";
            this.btnRemove.UseVisualStyleBackColor = true;
            this.btnRemove.Click += new EventHandler(this.btnRemove_Click);
            this.btnInstallAddOn.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            this.btnInstallAddOn.Location = new Point(12, 415);
            this.btnInstallAddOn.Name = "btnInstallAddOn";
            this.btnInstallAddOn.Size = new Size(75, 23);
            this.btnInstallAddOn.TabIndex = 16;
            this.btnInstallAddOn.Text = "Install...";
            this.btnInstallAddOn.UseVisualStyleBackColor = true;
            this.btnInstallAddOn.Click += new EventHandler(this.btnInstallAddOn_Click);
            this.installAddOn.DefaultExt = "gbo";
            this.installAddOn.Filter = "NorvoLio Add-On (*.gbo)|*.gbo";
            this.installAddOn.Title = "Install a Add-On";
            this.lstAddOns.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.lstAddOns.BackColor = SystemColors.Window;
            this.lstAddOns.BorderStyle = BorderStyle.FixedSingle;
            this.lstAddOns.Location = new Point(12, 12);
            this.lstAddOns.Name = "lstAddOns";
            this.lstAddOns.Size = new Size(776, 397);
            this.lstAddOns.TabIndex = 19;
            this.lstAddOns.IndexChanged += new EventHandler(this.lstAddOns_IndexChanged);
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(800, 450);
            this.Controls.Add(this.lstAddOns);
            this.Controls.Add(this.btnEnable);
            this.Controls.Add(this.btnRemove);
            this.Controls.Add(this.btnInstallAddOn);
            this.Icon = NorvoLio.Main.Properties.Resources.ICO114;
            this.Name = "frmAddOn";
            this.Text = "Add-Ons";
            this.ResumeLayout(false);
        }
    }
    /// <summary>
    /// This is the outer Add-Ons window, which a single tab control fills.
    /// </summary>
    public class frmAddOns : Form
    {
        /// <summary>
        /// This document is passed to the theme page.
        /// </summary>
        System.Xml.XmlDataDocument xmldoc;
        string appPath;
        private System.ComponentModel.IContainer components;
        private MdiTabControl.TabControl tbADOS;
        public frmAddOns(XmlDataDocument xmldoc, string appPath, frmMain frmMain)
        {
            // The font is taken from a new ToolStrip before the controls are built, so they
            // inherit it.
            this.Font = new ToolStrip().Font;
            InitializeComponent();
            this.appPath = appPath;
            this.xmldoc = xmldoc;
            // frmAddOn loads the add-on files and builds its list while it is constructed. The
            // theme page is added first, then the add-on page.
            frmAddOn f_addon = new frmAddOn(appPath, frmMain);
            frmTheme f_theme = new frmTheme(xmldoc, appPath);
            tbADOS.TabPages.Add(f_theme);
            tbADOS.TabPages.Add(f_addon);
        }
        private void frmAddOns_FormClosing(object sender, FormClosingEventArgs e)
        {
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
        /// The tab control fills the form, with tab reordering, close buttons, key closing and the
        /// drop button turned off.
        /// </summary>
        private void InitializeComponent()
        {
            this.tbADOS = new MdiTabControl.TabControl();
            this.SuspendLayout();
            this.tbADOS.AllowTabReorder = false;
            this.tbADOS.BorderColor = Color.DarkGoldenrod;
            this.tbADOS.Dock = DockStyle.Fill;
            this.tbADOS.DropButtonVisible = false;
            this.tbADOS.FontBoldOnSelect = false;
            this.tbADOS.KeyCloseEnabled = false;
            this.tbADOS.Location = new Point(0, 0);
            this.tbADOS.MenuRenderer = null;
            this.tbADOS.Name = "tbADOS";
            this.tbADOS.Size = new Size(800, 450);
            this.tbADOS.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            this.tbADOS.TabBackHighColor = Color.LightGoldenrodYellow;
            this.tbADOS.TabBackLowColor = Color.Goldenrod;
            this.tbADOS.TabBorderEnhanced = true;
            this.tbADOS.TabCloseButtonImage = null;
            this.tbADOS.TabCloseButtonImageDisabled = null;
            this.tbADOS.TabCloseButtonImageHot = null;
            this.tbADOS.TabCloseButtonVisible = false;
            this.tbADOS.TabGlassGradient = true;
            this.tbADOS.TabHeight = 32;
            this.tbADOS.TabIconSize = new Size(24, 24);
            this.tbADOS.TabIndex = 0;
            this.AutoScaleMode = AutoScaleMode.None;
            this.ClientSize = new Size(800, 450);
            this.Controls.Add(this.tbADOS);
            this.Icon = NorvoLio.Main.Properties.Resources.ICO122;
            this.KeyPreview = true;
            this.MinimumSize = new Size(480, 320);
            this.Name = "frmAddOns";
            this.Text = "NorvoLio Add-Ons";
            this.FormClosing += new FormClosingEventHandler(this.frmAddOns_FormClosing);
            this.ResumeLayout(false);
        }
    }
}
