/*
 * Drives a browser tab's page API directly, the way page script reaches it through
 * window.external: console rows, keyword colouring, version labels, geolocation and notification
 * permissions, workers, and the address bar. Each test starts a fresh App and sets the page
 * address with Ui.ShowPage, because no page really loads. Permission prompts are answered with
 * Ui.Answer, whose timer runs inside the dialog's modal loop. With chkRemind cleared the answer is
 * saved to GBCONFIG.XML and later calls are not asked; with it checked nothing is saved.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using Xunit;

namespace NorvoLio.Main.Tests
{
    /// <summary>
    /// The page API of a tab, called as a page's script calls it through window.external.
    /// </summary>
    public class BrowserTabTests
    {
        /// <summary>
        /// The exact string getCurrentPosition returns when no position is given: eight "Unknown"
        /// fields joined by "|@|".
        /// </summary>
        static readonly string Unknown = string.Join("|@|", Enumerable.Repeat("Unknown", 8));

        [Fact]
        public void ConsoleRowsTakeTheIconAndColoursOfTheirTypeAndClearEmptiesThem()
        {
            using (App app = new App())
            {
                frmBrowser tab = app.Main.CurrentTab;
                tab.consoleJS("plain", "log");
                tab.consoleJS("note", "info");
                tab.consoleJS("careful", "warn");
                tab.consoleJS("broken", "error");
                // debug gets no row, which is why only four rows are expected below.
                tab.consoleJS("ignored", "debug");
                DataGridViewRowCollection rows = tab.lstConsole.Rows;
                Assert.Equal(new object[] { "plain", "note", "careful", "broken" }, rows.Cast<DataGridViewRow>().Select(r => r.Cells[1].Value));
                // A log row has no icon, while info, warn and error rows each get a Bitmap.
                Assert.Null(rows[0].Cells[0].Value);
                Assert.All(new[] { 1, 2, 3 }, i => Assert.IsType<Bitmap>(rows[i].Cells[0].Value));
                Assert.Equal(new[] { Color.Blue, Color.DarkGoldenrod, Color.Red }, new[] { 1, 2, 3 }.Select(i => rows[i].DefaultCellStyle.ForeColor));
                Assert.Equal(new[] { Color.LightBlue, Color.LightYellow, Color.LightPink }, new[] { 1, 2, 3 }.Select(i => rows[i].DefaultCellStyle.BackColor));
                tab.clearConsole();
                Assert.Equal(0, rows.Count);
            }
        }

        [Fact]
        public void HtmlCodeColoursKeywordsOnlyAsWholeWords()
        {
            using (App app = new App())
            {
                RichTextBox code = app.Main.CurrentTab.txtCode;
                // "if" is at 0 and "for" at 7, where it still counts as a word although "("
                // follows with no space. "iffy" at 15 begins with "if" but must stay uncoloured.
                code.Text = "if (a) for(;;) iffy";
                // formatString is private, so it is invoked by reflection.
                Ui.Call(app.Main.CurrentTab, "formatString");
                code.Select(0, 2);
                Assert.Equal(Color.Green, code.SelectionColor);
                code.Select(7, 3);
                Assert.Equal(Color.Green, code.SelectionColor);
                code.Select(15, 4);
                Assert.NotEqual(Color.Green, code.SelectionColor);
            }
        }

        [Fact]
        public void GbDataSetsStandardModeAndVersionForOlderNewerAndSameVersions()
        {
            using (App app = new App())
            {
                frmBrowser tab = app.Main.CurrentTab;
                // The mode label changes with the first two arguments: false with 2 gives Fallback
                // (2.x), true with 4 gives Beta, and false with 3 gives Stable. In each case the
                // version label echoes the third argument.
                tab.gbData(false, 2, "3.1");
                Assert.Equal(new[] { "Fallback (2.x)", "3.1" }, new[] { tab.lblSM.Text, tab.lblGV.Text });
                tab.gbData(true, 4, "3.2");
                Assert.Equal(new[] { "Beta", "3.2" }, new[] { tab.lblSM.Text, tab.lblGV.Text });
                tab.gbData(false, 3, "3.3");
                Assert.Equal(new[] { "Stable", "3.3" }, new[] { tab.lblSM.Text, tab.lblGV.Text });
            }
        }

        [Fact]
        public void AllowedLocationIsTheDevicePositionAndTheSavedAnswerIsUsedWithoutAsking()
        {
            // The three comma-separated values come back as the first three location fields,
            // followed by NaN. The variable is cleared at the end so later tests see no position.
            Environment.SetEnvironmentVariable("GEO_POSITION", "40.5,-3.25,650");
            using (App app = new App())
            {
                frmBrowser tab = app.Main.CurrentTab;
                // Nothing listens on port 1; only the host matters, since the saved permission is
                // keyed by the host 127.0.0.1.
                Ui.ShowPage(tab.wbBrowser, "http://127.0.0.1:1/map.html");
                using (Ui.Answer<frmPermission>(f => { f.chkRemind.Checked = false; f.DialogResult = DialogResult.OK; }))
                {
                    string[] location = tab.getCurrentPosition().Split(new[] { "|@|" }, StringSplitOptions.None);
                    Assert.Equal(new[] { "40.5", "-3.25", "650", "NaN" }, location.Take(4));
                    // The eighth field is filled once access is allowed.
                    Assert.NotEqual("Unknown", location[7]);
                }
                XmlDocument saved = new XmlDocument();
                saved.Load(Path.Combine(app.Folder, "GBCONFIG.XML"));
                Assert.Equal("True", saved.SelectSingleNode("gbrowser/permissions/geolocation/page[.='127.0.0.1']/@allowed").Value);

                bool asked = false;
                // This answer would deny, so the position still coming back shows that the saved
                // allowance was used and no dialog opened.
                using (Ui.Answer<frmPermission>(f => { asked = true; f.DialogResult = DialogResult.Cancel; }))
                    Assert.StartsWith("40.5|@|-3.25|@|", tab.getCurrentPosition());
                Assert.False(asked);
            }
            Environment.SetEnvironmentVariable("GEO_POSITION", null);
        }

        [Fact]
        public void DeniedOrUnknownLocationIsEightUnknownsAndAskAgainSavesNothing()
        {
            using (App app = new App())
            {
                frmBrowser tab = app.Main.CurrentTab;
                Ui.ShowPage(tab.wbBrowser, "http://127.0.0.1:1/map.html");
                using (Ui.Answer<frmPermission>(f => { f.chkRemind.Checked = true; f.DialogResult = DialogResult.Cancel; }))
                    Assert.Equal(Unknown, tab.getCurrentPosition());
                using (Ui.Answer<frmPermission>(f => { f.chkRemind.Checked = true; f.DialogResult = DialogResult.OK; }))
                    Assert.Equal(Unknown, tab.getCurrentPosition());
                // The in-memory config is checked, since a checked chkRemind must store no page at
                // all.
                Assert.Equal(0, tab.xmldoc.SelectSingleNode("gbrowser/permissions/geolocation").ChildNodes.Count);
            }
        }

        /// <summary>
        /// Encodes a blank bitmap of the given size, letting the server put a number into the
        /// image's width.
        /// </summary>
        static byte[] Png(int width, int height)
        {
            using (Bitmap bitmap = new Bitmap(width, height))
            using (MemoryStream stream = new MemoryStream())
            {
                bitmap.Save(stream, ImageFormat.Png);
                return stream.ToArray();
            }
        }

        [Fact]
        public void NotificationShowsTitleMessageAndTheIconThatItsAddressNames()
        {
            // Any .png path gets an image as wide as the path is long and 7 high; other paths are
            // answered with 404.
            using (Server server = new Server(path => path.EndsWith(".png") ? Png(path.Length, 7) : null))
            using (App app = new App())
            {
                frmBrowser tab = app.Main.CurrentTab;
                Ui.ShowPage(tab.wbBrowser, server.Address + "site/page.html?q=1");
                frmNotification shown;
                using (Ui.Answer<frmPermission>(f => { f.chkRemind.Checked = false; f.DialogResult = DialogResult.OK; }))
                    shown = tab.newNotification("Hello", "World", "./bell.png");
                Assert.True(shown.Visible);
                Assert.Equal(new[] { "Hello", "World" }, new[] { "lblTitle", "lblMessage" }.Select(n => shown.Controls[n].Text));
                // Each address resolves against the page; the icon's width is the length of the
                // path that served it.
                Assert.Equal("/site/bell.png".Length, shown.picIco.Image.Width);
                Assert.Equal("/site/a.png".Length, tab.newNotification("t", "m", "a.png").picIco.Image.Width);
                // From /site/page.html, "../ccc.png" climbs to /ccc.png, so the width is 8.
                Assert.Equal("/ccc.png".Length, tab.newNotification("t", "m", "../ccc.png").picIco.Image.Width);
                Assert.Equal("/dddd.png".Length, tab.newNotification("t", "m", "//" + new Uri(server.Address).Authority + "/dddd.png").picIco.Image.Width);
                Assert.Equal("/x/eeeee.png".Length, tab.newNotification("t", "m", server.Address + "x/eeeee.png").picIco.Image.Width);
                // missing.ico draws a 404, so the image shown must be a fallback and not one from
                // the server, whose images are all 7 high.
                Image fallback = tab.newNotification("t", "m", "missing.ico").picIco.Image;
                Assert.NotEqual(7, fallback.Height);
            }
        }

        [Fact]
        public void DeniedNotificationIsNullAndTheSavedDenialIsNotAskedAgain()
        {
            using (App app = new App())
            {
                frmBrowser tab = app.Main.CurrentTab;
                Ui.ShowPage(tab.wbBrowser, "http://127.0.0.1:1/");
                // Cancel with chkRemind cleared stores a denial.
                using (Ui.Answer<frmPermission>(f => { f.chkRemind.Checked = false; f.DialogResult = DialogResult.Cancel; }))
                    Assert.Null(tab.newNotification("t", "m"));
                bool asked = false;
                using (Ui.Answer<frmPermission>(f => { asked = true; f.DialogResult = DialogResult.OK; }))
                    Assert.Null(tab.newNotification("t", "m"));
                Assert.False(asked);
            }
        }

        [Fact]
        public void WorkerFetchesItsScriptOnlyFromThePageSiteAndAFailedRunLeavesTheProgramGoing()
        {
            List<string> asked = new List<string>();
            // Both servers append from pool threads, so the shared list is locked.
            using (Server site = new Server(path => { lock (asked) asked.Add(path); return new byte[0]; }))
            using (Server other = new Server(path => { lock (asked) asked.Add("other" + path); return new byte[0]; }))
            using (App app = new App())
            {
                frmBrowser tab = app.Main.CurrentTab;
                Ui.ShowPage(tab.wbBrowser, site.Address + "page.html");
                // The other server's port makes it a different site, so the worker fails with a
                // null result and that server is never asked.
                Assert.Null(Ui.RunWorker(tab, other.Address + "w.js"));
                // The relative "w.js" resolves against page.html to /w.js, which must be the only
                // path fetched.
                Ui.RunWorker(tab, "w.js");
                Assert.Equal(new[] { "/w.js" }, asked);
            }
        }

        [Fact]
        public void ConsoleAndFindOnATabWithNoPageDoNothing()
        {
            using (App app = new App())
            {
                frmBrowser tab = app.Main.CurrentTab;
                tab.txtConsole.Text = "1+1";
                // With no page loaded, Enter in the console box runs nothing and leaves the text
                // in place.
                Ui.Call(tab, "txtConsole_KeyDown", tab, new KeyEventArgs(Keys.Enter));
                Assert.Equal("1+1", tab.txtConsole.Text);
                Assert.False(tab.FindNext("a", tab.wbBrowser));
                Assert.False(tab.FindBefore("a", tab.wbBrowser));
            }
        }

        [Fact]
        public void AddressBarHasTheSixSpacePrefixOnlyWhileUnfocused()
        {
            using (App app = new App())
            {
                AddressBar bar = app.Main.addressBar;
                // The bar must start unfocused for the prefix to apply.
                app.Main.tbBrowser.Focus();
                Assert.False(bar.Focused);
                bar.textTotal = "http://127.0.0.1/a";
                Assert.Equal("      http://127.0.0.1/a", bar.Text);
                Assert.Equal("http://127.0.0.1/a", bar.textTotal);
                bar.Focus();
                Assert.Equal("http://127.0.0.1/a", bar.Text);
                bar.textTotal = "b";
                Assert.Equal("b", bar.textTotal);
                app.Main.tbBrowser.Focus();
                Assert.Equal("      b", bar.Text);
                // Writing Text directly bypasses textTotal, which then reads null.
                bar.Text = "abc";
                Assert.Null(bar.textTotal);
            }
        }
    }
}
