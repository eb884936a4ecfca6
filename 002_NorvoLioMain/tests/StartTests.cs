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
                Assert.Same(app.Main.CurrentTab, app.Main.CurrentTab.wbBrowser.ObjectForScripting);
                Assert.Equal(new[] { "New Tab", "Find", "Console", "Downloads", "Add-ons", "Market" },
                    app.Main.tbMenu.Items.Cast<ToolStripItem>().Select(i => i.Text));
                Assert.True(System.IO.Directory.Exists(app.Folder + "/addons"));
                Assert.True(System.IO.Directory.Exists(app.Folder + "/themes"));
            }
        }
    }
}
