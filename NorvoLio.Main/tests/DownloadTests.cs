/*
 * Tests the download window end to end against a local server that paces its replies. Rows reads
 * the private row list, and Ui.WaitFor pumps messages while a download's progress, completion or
 * removal lands. Every test waits until its downloads are finished or removed, so no transfer is
 * still writing into the folder when App deletes it.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace NorvoLio.Main.Tests
{
    public class DownloadTests
    {
        /// <summary>
        /// 300000 bytes with values cycling through 0 to 255, so a misplaced block fails the file
        /// compare. 300000 / 1024 = 292.97 KB after rounding.
        /// </summary>
        static readonly byte[] Body = Enumerable.Range(0, 300000).Select(i => (byte)i).ToArray();

        /// <summary>
        /// Rows come back in the order they were added, which later tests index by.
        /// </summary>
        static DownloadItem[] Rows(frmDownload download)
        {
            return Ui.Field<lstDownload>(download, "lstDownload").Controls.Cast<DownloadItem>().ToArray();
        }

        [Fact]
        public void DownloadFromTheMainWindowShowsProgressThenTheCompletedLineAndSavesTheFile()
        {
            // The server sends 30000 bytes and then sleeps 50 ms, ten times, so the transfer lasts
            // long enough for the progress line to appear.
            using (Server server = new Server(path => Body, 30000, 50))
            using (App app = new App())
            {
                string path = Path.Combine(app.Folder, "saved.bin");
                // StartDownload asks for a save path through a file dialog, which ChooseFile fills
                // in.
                using (Ui.ChooseFile(path))
                    app.Main.StartDownload(new Uri(server.Address + "files/data.bin"));
                frmDownload download = app.Main.download;
                Assert.True(download.Visible);
                DownloadItem row = Rows(download).Single();
                // The title is the chosen file name, then the host.
                Assert.Equal("saved.bin - 127.0.0.1", row.lblTitle.Text);
                Ui.WaitFor(() => row.lblInfo.Text.Contains("remaining"));
                Assert.Matches(@"^\d+ seconds remaining - [\d.]+ KB of 292\.97 KB \([\d.]+ [KM]B/s\)$", row.lblInfo.Text);
                Ui.WaitFor(() => row.lblComplete.Visible);
                Assert.StartsWith("292.97 KB - 127.0.0.1 - ", row.lblComplete.Text);
                Assert.False(row.pb.Visible);
                Assert.Equal(Body, File.ReadAllBytes(path));
            }
        }

        [Fact]
        public void TotalSizeUsesBinaryUnitsWithTwoDecimals()
        {
            using (Server server = new Server(path => new byte[1]))
            using (App app = new App())
            {
                frmDownload download = app.Main.download;
                // The sizes step up by 1024, and each is only the size passed in; every response
                // is one byte. For example, 1536 / 1024 gives 1.50 KB.
                double[] sizes = { 500, 1536, 5 * Math.Pow(1024, 2), 3 * Math.Pow(1024, 3), 2 * Math.Pow(1024, 4) };
                for (int i = 0; i < sizes.Length; i++)
                    download.AddLVItem("k", new Uri(server.Address + i), sizes[i], Path.Combine(app.Folder, i + ".bin"));
                Assert.Equal(new[] { "500.00 B", "1.50 KB", "5.00 MB", "3.00 GB", "2.00 TB" }, Rows(download).Select(r => r.TotalSize));
                // Waits for all five downloads to finish before the folder is deleted.
                Ui.WaitFor(() => Rows(download).All(r => !r.pb.Visible));
            }
        }

        [Fact]
        public void ClickSelectsOneRowAndRowButtonsNeedExactlyOneSelected()
        {
            using (Server server = new Server(path => new byte[1]))
            using (App app = new App())
            {
                frmDownload download = app.Main.download;
                download.AddLVItem("a", new Uri(server.Address + "a"), 1, Path.Combine(app.Folder, "a"));
                download.AddLVItem("b", new Uri(server.Address + "b"), 1, Path.Combine(app.Folder, "b"));
                download.Show();
                DownloadItem[] rows = Rows(download);
                ToolStripButton[] buttons = { download.btnDelete, download.btnOpenFile, download.btnOpenFolder };
                // With nothing selected the three row buttons are disabled; their state changes
                // are waited for rather than read at once.
                Ui.WaitFor(() => buttons.All(b => !b.Enabled));
                // Clicking a row's title label selects that row.
                Ui.Call(rows[0].lblTitle, "OnClick", EventArgs.Empty);
                Assert.Equal(new[] { rows[0] }, Ui.Field<lstDownload>(download, "lstDownload").selectedItems);
                Ui.WaitFor(() => buttons.All(b => b.Enabled));
                // Clicking a second row replaces the selection rather than adding to it.
                Ui.Call(rows[1], "OnClick", EventArgs.Empty);
                Assert.Equal(new[] { rows[1] }, Ui.Field<lstDownload>(download, "lstDownload").selectedItems);
                // Marking row 0 as well leaves two rows selected, so the buttons are disabled
                // again.
                rows[0].Selected = true;
                Ui.WaitFor(() => buttons.All(b => !b.Enabled));
            }
        }

        [Fact]
        public void DeleteCancelsTheRunningDownloadAndRemovesItsRowAndFile()
        {
            // 2000000 bytes at 10000 every 50 ms takes about ten seconds, so the download is still
            // running when it is deleted.
            using (Server server = new Server(path => new byte[2000000], 10000, 50))
            using (App app = new App())
            {
                frmDownload download = app.Main.download;
                string path = Path.Combine(app.Folder, "big.bin");
                download.AddLVItem("k", new Uri(server.Address + "big.bin"), 2000000, path);
                download.Show();
                DownloadItem row = Rows(download).Single();
                Thread removedOn = null;
                // Records the thread that removes the row; it must be the test's own thread, which
                // owns the form.
                Ui.Field<lstDownload>(download, "lstDownload").ControlRemoved += (s, e) => removedOn = Thread.CurrentThread;
                // Waits until data is flowing and the partial file exists, so deleting must stop
                // the transfer and remove a real file.
                Ui.WaitFor(() => row.lblInfo.Text.Contains("remaining") && File.Exists(path));
                Ui.Call(row, "OnClick", EventArgs.Empty);
                download.btnDelete.PerformClick();
                Ui.WaitFor(() => Rows(download).Length == 0 && !File.Exists(path));
                Assert.Same(Thread.CurrentThread, removedOn);
            }
        }

        [Fact]
        public void FailedDownloadShowsTheErrorAndKeepsNoFile()
        {
            using (Server server = new Server(path => null))
            using (App app = new App())
            {
                frmDownload download = app.Main.download;
                string path = Path.Combine(app.Folder, "missing.bin");
                download.AddLVItem("k", new Uri(server.Address + "missing.bin"), 10, path);
                download.Show();
                DownloadItem row = Rows(download).Single();
                Ui.WaitFor(() => row.lblComplete.Visible);
                // The row shows the web request's error text followed by the host.
                Assert.StartsWith("The remote server returned an error: (404) Not Found. - 127.0.0.1 - ", row.lblComplete.Text);
                Assert.False(File.Exists(path));
            }
        }

        [Fact]
        public void CleanFinishedRemovesFinishedRowsAndLeavesRunningOnes()
        {
            // /fast is 10 bytes, while /slow is 2000000 bytes paced to keep running.
            using (Server server = new Server(path => path == "/slow" ? new byte[2000000] : new byte[10], 10000, 50))
            using (App app = new App())
            {
                frmDownload download = app.Main.download;
                download.AddLVItem("done", new Uri(server.Address + "fast"), 10, Path.Combine(app.Folder, "fast"));
                download.AddLVItem("running", new Uri(server.Address + "slow"), 2000000, Path.Combine(app.Folder, "slow"));
                download.Show();
                DownloadItem running = Rows(download)[1];
                Thread disposedOn = null;
                Rows(download)[0].Disposed += (s, e) => disposedOn = Thread.CurrentThread;
                // Waits for the fast row's bar to hide, which marks it as finished.
                Ui.WaitFor(() => !Rows(download)[0].pb.Visible);
                download.btnClean.PerformClick();
                Ui.WaitFor(() => Rows(download).Length == 1);
                Assert.Same(Thread.CurrentThread, disposedOn);
                Assert.Same(running, Rows(download).Single());
                Assert.True(running.pb.Visible);
            }
        }

        [Fact]
        public void OpenFileAndOpenFolderHandThePathToTheShell()
        {
            using (Server server = new Server(path => new byte[10]))
            using (App app = new App())
            {
                // explorer.log collects the shell commands. It is removed first so that only these
                // two clicks are counted.
                File.Delete("explorer.log");
                frmDownload download = app.Main.download;
                string path = Path.Combine(app.Folder, "file.txt");
                download.AddLVItem("k", new Uri(server.Address + "file.txt"), 10, path);
                download.Show();
                DownloadItem row = Rows(download).Single();
                Ui.WaitFor(() => !row.pb.Visible);
                Ui.Call(row, "OnClick", EventArgs.Empty);
                download.btnOpenFile.PerformClick();
                // The trailing newline shows the first command was written in full before the
                // second click.
                Ui.WaitFor(() => File.Exists("explorer.log") && File.ReadAllText("explorer.log").EndsWith(Environment.NewLine));
                download.btnOpenFolder.PerformClick();
                Ui.WaitFor(() => File.Exists("explorer.log") && File.ReadAllLines("explorer.log").Length == 2);
                // The two launches may log in either order, so both sides are sorted.
                Assert.Equal(new[] { "explorer " + path, "explorer /select, " + path }.OrderBy(l => l), File.ReadAllLines("explorer.log").OrderBy(l => l));
            }
        }

        [Fact]
        public void ClosingTheWindowHidesItAndKeepsTheRows()
        {
            using (Server server = new Server(path => new byte[10]))
            using (App app = new App())
            {
                frmDownload download = app.Main.download;
                download.AddLVItem("k", new Uri(server.Address + "x"), 10, Path.Combine(app.Folder, "x"));
                download.Show();
                // Closing only hides the window, so its rows are still there when it is shown
                // again.
                download.Close();
                Assert.False(download.Visible);
                Assert.False(download.IsDisposed);
                Assert.Single(Rows(download));
            }
        }
    }
}
