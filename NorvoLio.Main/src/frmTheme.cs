/*
 * Lists the codes of installed themes. Each themes\*.gbt file is loaded as an assembly into the
 * app domain unless an assembly with the same full name is already loaded. Then the loaded
 * assemblies are scanned for types that implement an interface named Theme, and a new instance of
 * each is asked for its code. The check before loading means that opening this window again, or
 * after another window has loaded the same files, adds no second copy.
 */
using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using ACE;

namespace NorvoLio.Main
{
    /// <summary>
    /// The Themes tab of the Add-Ons window: the codes of the themes in themes\*.gbt.
    /// </summary>
    public class frmTheme : Form
    {
        private XmlDocument xmldoc;
        private string appPath;
        private System.ComponentModel.IContainer components;
        private ListBox lstThemes;

        public frmTheme(XmlDocument xmldoc, string appPath)
        {
            InitializeComponent();
            this.xmldoc = xmldoc;
            this.appPath = appPath;
            // GetAssemblyName reads the file's identity without loading it. Loading from bytes
            // with no such check would add a new copy of the assembly each time the window opens.
            foreach (FileInfo f in new DirectoryInfo(appPath + "\\themes\\").GetFiles("*.gbt"))
                if (!Array.Exists(AppDomain.CurrentDomain.GetAssemblies(), a => a.FullName == AssemblyName.GetAssemblyName(f.FullName).FullName))
                    Assembly.Load(File.ReadAllBytes(appPath + "\\themes\\" + f.Name));
            foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                foreach (Type type in assembly.GetTypes())
                {
                    // GetInterface matches by simple name, so an implementing type in any loaded
                    // assembly counts, not only those in theme files; each one needs a public
                    // parameterless constructor for CreateInstance.
                    if (type.GetInterface("Theme") != null)
                    {
                        Theme theme = Activator.CreateInstance(type) as Theme;
                        // A code shows once even when several types or assemblies return it.
                        if (!lstThemes.Items.Contains(theme.Theme_Code()))
                            lstThemes.Items.Add(theme.Theme_Code());
                    }
                }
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

        private void InitializeComponent()
        {
            this.lstThemes = new ListBox();
            this.SuspendLayout();
            this.lstThemes.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.lstThemes.IntegralHeight = false;
            this.lstThemes.Location = new Point(12, 12);
            this.lstThemes.Name = "lstThemes";
            this.lstThemes.Size = new Size(776, 426);
            this.lstThemes.TabIndex = 0;
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(800, 450);
            this.Controls.Add(this.lstThemes);
            this.Name = "frmTheme";
            this.Text = "Themes";
            this.ResumeLayout(false);
        }
    }
}
