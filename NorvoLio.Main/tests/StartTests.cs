/*
 * Checks the main window as it starts: one browser tab wired to its page API, the menu, and the
 * addons and themes folders. It also covers menu buttons acting on the current tab and the prompt
 * shown when closing with several tabs open.
 */
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace NorvoLio.Main.Tests
{
    public class StartTests
    {
        [Fact]
        public void MainWindowStartsWithOneBrowserTabAndItsMenu()
        {
            using (App app = new App())
            {
                Assert.Equal(1, app.Main.tbBrowser.TabPages.Count);
                Assert.NotNull(app.Main.CurrentTab);
                // The tab is its browser's ObjectForScripting, the object page script reaches as
                // window.external.
                Assert.Same(app.Main.CurrentTab, app.Main.CurrentTab.wbBrowser.ObjectForScripting);
                Assert.Equal(new[] { "New Tab", "Find", "Console", "Downloads", "Add-ons", "Market" },
                    app.Main.tbMenu.Items.Cast<ToolStripItem>().Select(i => i.Text));
                Assert.True(System.IO.Directory.Exists(app.Folder + "/addons"));
                Assert.True(System.IO.Directory.Exists(app.Folder + "/themes"));
            }
        }

        [Fact]
        public void MenuOpensTabsAndShowsFindAndConsoleOfTheCurrentOne()
        {
            using (App app = new App())
            {
                app.Main.tbMenu.Items["btnNewTab"].PerformClick();
                Assert.Equal(2, app.Main.tbBrowser.TabPages.Count);
                frmBrowser second = app.Main.CurrentTab;
                app.Main.tbMenu.Items["btnFind"].PerformClick();
                // Find and Console act on the current tab, which is the one just opened.
                Assert.True(second.searchBar.Visible);
                app.Main.tbMenu.Items["btnConsole"].PerformClick();
                Assert.False(second.splitConsole.Panel2Collapsed);
                // A second click on Console collapses the console panel again.
                app.Main.tbMenu.Items["btnConsole"].PerformClick();
                Assert.True(second.splitConsole.Panel2Collapsed);
            }
        }

        [Fact]
        public void ClosingWithSeveralTabsAsksWhetherToCloseAllOrTheCurrentOne()
        {
            using (App app = new App())
            {
                app.Main.tbMenu.Items["btnNewTab"].PerformClick();
                // Cancel keeps both tabs and the window.
                using (Ui.Answer<frmCloseTabs>(f => f.DialogResult = DialogResult.Cancel))
                    app.Main.Close();
                Assert.Equal(2, app.Main.tbBrowser.TabPages.Count);
                // No closes only the current tab and leaves the window open.
                using (Ui.Answer<frmCloseTabs>(f => f.DialogResult = DialogResult.No))
                    app.Main.Close();
                Assert.False(app.Main.IsDisposed);
                Assert.Equal(1, app.Main.tbBrowser.TabPages.Count);
                app.Main.tbMenu.Items["btnNewTab"].PerformClick();
                // With two tabs again, Yes closes the whole window, which is then disposed.
                using (Ui.Answer<frmCloseTabs>(f => f.DialogResult = DialogResult.Yes))
                    app.Main.Close();
                Assert.True(app.Main.IsDisposed);
            }
        }
    }
}
