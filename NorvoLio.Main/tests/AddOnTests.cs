/*
 * Runs the add-on, theme and market windows end to end against an App and its Folder. Tests
 * compile small add-on or theme assemblies into the addons or themes folder, click the real
 * toolbar buttons, and check the forms that open. Build makes every returned string from the given
 * name, so the assertions can predict titles, descriptions, menu text and the Tag an add-on writes
 * to the main window. The market test also starts two local servers to see which one a worker
 * script is fetched from.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.CSharp;
using Xunit;

namespace NorvoLio.Main.Tests
{
    public class AddOnTests
    {
        /// <summary>
        /// Compiles an add-on (kind "AddOn") or a theme (kind "Theme") whose code is name.
        /// </summary>
        static string Build(string kind, string name, string file, string logo = "null")
        {
            // For example, Theme "Dusk" gives a class whose Theme_Code returns "Dusk". AddOn
            // "Listed" gives "Listed Name", "Listed Author", "Does Listed", "(c) Listed", Tag
            // "Listed on" or "Listed off", and a menu button named Listed. logo is inserted as raw
            // source for AddOn_Logo, with null as the default.
            string source = kind == "Theme"
                ? "public class " + name + " : ACE.Theme { public string Theme_Code() { return \"" + name + "\"; } }"
                : "using System.Drawing; using System.Windows.Forms; using NorvoLio.Main;" +
                  "public class " + name + " : ACE.AddOn {" +
                  " public string AddOn_Code() { return \"" + name + "\"; } public string AddOn_Name() { return \"" + name + " Name\"; }" +
                  " public string AddOn_Description() { return \"Does " + name + "\"; } public string AddOn_Copyright() { return \"(c) " + name + "\"; }" +
                  " public string AddOn_Author() { return \"" + name + " Author\"; } public Image AddOn_Logo() { return " + logo + "; }" +
                  " public void enableAddOn(frmMain m) { m.Tag = \"" + name + " on\"; } public void disableAddOn(frmMain m) { m.Tag = \"" + name + " off\"; }" +
                  " public ToolStripItem[] addOnItems() { return new ToolStripItem[] { new ToolStripButton(\"" + name + "\") }; } }";
            // References frmMain's own assembly so the generated add-on can use frmMain; the
            // second argument is the output path, so the assembly is written to file.
            CompilerParameters options = new CompilerParameters(new[] { "System.dll", "System.Drawing.dll", "System.Windows.Forms.dll", typeof(frmMain).Assembly.Location }, file);
            CompilerResults results = new CSharpCodeProvider().CompileAssemblyFromSource(options, source);
            // Fails here on a compile error, instead of later as an add-on that seems to be
            // missing.
            Assert.Empty(results.Errors);
            return file;
        }

        static frmAddOn OpenAddOns(App app)
        {
            // Clicks the button by its Name so frmMain's real handler runs; Last takes the newest
            // form because every click opens a new window.
            app.Main.tbMenu.Items["btnAddOns"].PerformClick();
            return Application.OpenForms.OfType<frmAddOn>().Last();
        }

        static AddOnItem Row(frmAddOn window, string code)
        {
            // Rows are looked up by add-on code as the control name; the string indexer gives null
            // when there is no such row, and the removal checks depend on that.
            return (AddOnItem)Ui.Field<lstAddOns>(window, "lstAddOns").Controls[code];
        }

        [Fact]
        public void AddOnsWindowListsTheInstalledAddOnsAndThemes()
        {
            using (App app = new App())
            {
                Build("AddOn", "Listed", app.Folder + "/addons/Listed.gbo", "new Bitmap(5, 6)");
                Build("AddOn", "NoLogo", app.Folder + "/addons/NoLogo.gbo");
                Build("Theme", "Dusk", app.Folder + "/themes/Dusk.gbt");
                AddOnItem listed = Row(OpenAddOns(app), "Listed");
                Assert.Equal("Listed Name (Listed Author)", listed.lblTitle.Text);
                Assert.Equal("Does Listed\n(c) Listed", listed.lblDescription.Text);
                Assert.Equal(5, listed.picThemeLogo.Image.Width);
                // NoLogo's AddOn_Logo returns null, so its row must show some other image than the
                // 5-pixel-wide bitmap Listed supplies.
                Assert.NotEqual(5, Row(Application.OpenForms.OfType<frmAddOn>().Last(), "NoLogo").picThemeLogo.Image.Width);
                // Opening the add-ons window must also have opened a theme list that holds Dusk's
                // code.
                ListBox themes = (ListBox)Application.OpenForms.OfType<frmTheme>().Last().Controls["lstThemes"];
                Assert.Contains("Dusk", themes.Items.Cast<string>());
            }
        }

        [Fact]
        public void InstallCopiesTheAddOnAsItsCodeAndRemoveDeletesItAfterAsking()
        {
            using (App app = new App())
            {
                // Built outside addons and under another name, so the install must copy it to
                // addons\ under its code, Fresh.gbo.
                string built = Build("AddOn", "Fresh", Path.Combine(app.Folder, "download.gbo"));
                frmAddOn window = OpenAddOns(app);
                using (Ui.ChooseFile(built))
                    Ui.Field<Button>(window, "btnInstallAddOn").PerformClick();
                // Installing the same file a second time must not fail.
                using (Ui.ChooseFile(built))
                    Ui.Field<Button>(window, "btnInstallAddOn").PerformClick();
                Assert.True(File.Exists(app.Folder + "/addons/Fresh.gbo"));
                AddOnItem fresh = Row(window, "Fresh");
                // The description label must fit inside its row.
                Assert.InRange(fresh.lblDescription.Bottom, 0, fresh.Height);
                // Clicking the row selects it, which Remove acts on.
                Ui.Call(fresh, "OnClick", EventArgs.Empty);
                // Answering No to the confirmation keeps the row; Yes then deletes both the file
                // and the row.
                using (Ui.Answer<Form>(f => f.DialogResult = DialogResult.No, f => f.GetType().Name == "MessageBoxForm"))
                    Ui.Field<Button>(window, "btnRemove").PerformClick();
                Assert.NotNull(Row(window, "Fresh"));
                using (Ui.Answer<Form>(f => f.DialogResult = DialogResult.Yes, f => f.GetType().Name == "MessageBoxForm"))
                    Ui.Field<Button>(window, "btnRemove").PerformClick();
                Assert.False(File.Exists(app.Folder + "/addons/Fresh.gbo"));
                Assert.Null(Row(window, "Fresh"));
                // An install after a removal must still add a row and must not bring back the
                // removed one.
                using (Ui.ChooseFile(Build("AddOn", "Later", Path.Combine(app.Folder, "later.gbo"))))
                    Ui.Field<Button>(window, "btnInstallAddOn").PerformClick();
                Assert.NotNull(Row(window, "Later"));
                Assert.Null(Row(window, "Fresh"));
            }
        }

        [Fact]
        public void EnableAddsTheItemsToTheMenuAndDisableTurnsItOff()
        {
            using (App app = new App())
            {
                Build("AddOn", "Toggle", app.Folder + "/addons/Toggle.gbo");
                OpenAddOns(app);
                // A second window must still list Toggle even though the first one already loaded
                // its assembly.
                frmAddOn window = OpenAddOns(app);
                Button enable = Ui.Field<Button>(window, "btnEnable");
                // Enable and Remove with no row selected must do nothing: Tag stays null and the
                // file stays.
                enable.PerformClick();
                Ui.Field<Button>(window, "btnRemove").PerformClick();
                Assert.Null(app.Main.Tag);
                Assert.True(File.Exists(app.Folder + "/addons/Toggle.gbo"));
                // Selecting the disabled add-on sets the button text to Enable; clicking calls
                // enableAddOn and adds its single menu item.
                Ui.Call(Row(window, "Toggle"), "OnClick", EventArgs.Empty);
                Assert.Equal("Enable", enable.Text);
                enable.PerformClick();
                Assert.Equal("Toggle on", app.Main.Tag);
                Assert.Single(app.Main.tbMenu.Items.Cast<ToolStripItem>(), i => i.Text == "Toggle");
                // Selected again while on, the button reads Disable; clicking calls disableAddOn
                // and resets the text.
                Ui.Call(Row(window, "Toggle"), "OnClick", EventArgs.Empty);
                Assert.Equal("Disable", enable.Text);
                enable.PerformClick();
                Assert.Equal("Toggle off", app.Main.Tag);
                Assert.Equal("Enable", enable.Text);
                // Opening the window twice must still leave one loaded copy of Toggle's assembly.
                Assert.Single(AppDomain.CurrentDomain.GetAssemblies(), a => a.GetName().Name == "Toggle");
            }
        }

        [Fact]
        public void MarketAnswersTheInstalledThemesJoinedByCommas()
        {
            using (App app = new App())
            {
                Build("Theme", "Dawn", app.Folder + "/themes/Dawn.gbt");
                Build("Theme", "Noon", app.Folder + "/themes/Noon.gbt");
                app.Main.tbMenu.Items["btnMarket"].PerformClick();
                frmAddOnsManage market = Application.OpenForms.OfType<frmAddOnsManage>().Single();
                // The answer is the theme codes joined by commas; a second call must give the same
                // order and must not load Dawn again.
                string[] first = market.getInstalledThemes().Split(',');
                Assert.Contains("Dawn", first);
                Assert.Contains("Noon", first);
                Assert.Equal(first, market.getInstalledThemes().Split(','));
                Assert.Single(AppDomain.CurrentDomain.GetAssemblies(), a => a.GetName().Name == "Dawn");
            }
        }

        [Fact]
        public void MarketWorkerFetchesItsScriptOnlyFromTheMarketSite()
        {
            // Collects request paths from both servers; the lock is there because requests may
            // arrive concurrently.
            List<string> asked = new List<string>();
            using (Server site = new Server(path => { lock (asked) asked.Add(path); return new byte[0]; }))
            using (Server other = new Server(path => { lock (asked) asked.Add("other" + path); return new byte[0]; }))
            using (App app = new App())
            {
                app.Main.tbMenu.Items["btnMarket"].PerformClick();
                frmAddOnsManage market = Application.OpenForms.OfType<frmAddOnsManage>().Single();
                Ui.ShowPage(Ui.Field<WebBrowser>(market, "wbMarket"), site.Address + "Market/index.php");
                // A worker script from another origin must not start, and the other server must
                // get no request, so asked holds no entry beginning with other.
                Assert.Null(Ui.RunWorker(market, other.Address + "Market/w.js"));
                // The relative name resolves against the page address, so the site must receive
                // exactly /Market/w.js.
                Ui.RunWorker(market, "w.js");
                Assert.Equal(new[] { "/Market/w.js" }, asked);
            }
        }
    }
}
