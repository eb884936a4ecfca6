/*
 * Hosts the browser page in a COM-visible form whose public methods serve page script. The console
 * shim installed after each load calls consoleJS and clearConsole through window.external. Other
 * methods ask each site for location and notification permission, show notifications and run
 * worker scripts in hidden WebBrowser instances. Permission answers live in the xmldoc tree under
 * gbrowser/permissions and are saved to GBCONFIG.XML in appPath, while allowLocation and
 * allowNotifications hold the current page's answer until Navigated clears them. Workers run on
 * their own STA thread and hand back a result through the hidden page's title, which workerResult
 * reads.
 */
using System;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Windows.Forms;
using mshtml;
using System.Threading;
using System.Threading.Tasks;
using System.Text.RegularExpressions;
using System.Xml;
using System.Drawing;
using System.Device.Location;
using System.Timers;
using System.Runtime;
using System.Reflection;

namespace NorvoLio.Main
{
    [ComVisible(true)]
    [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
    public partial class frmBrowser : Form
    {
        IHTMLDocument2 HTMLDocument;
        /// <summary>
        /// Version of the running assembly as text, such as 1.2.0.0.
        /// </summary>
        public string gbver = Assembly.GetExecutingAssembly().GetName().Version.ToString();
        public string gbmode = "web";
        public int winbuild;
        public bool allowLocation;
        public bool allowNotifications;
        public XmlDocument xmldoc;
        public string appPath;
        public Uri downloadURL;
        
        /// <summary>
        /// Keeps the loaded settings document and the folder that GBCONFIG.XML is saved to.
        /// Cross-thread control access checks are turned off for the whole application, and the
        /// console pane starts collapsed.
        /// </summary>
        public frmBrowser(XmlDocument xmldoc, string appPath)
        {
            InitializeComponent();
            this.xmldoc = xmldoc;
            this.appPath = appPath;
            Control.CheckForIllegalCrossThreadCalls = false;
            splitConsole.Panel2Collapsed = true;
            lstConsole.Columns[0].DefaultCellStyle.NullValue = null; //Clear Image Column.
            // Build numbers above 32767 overflow Convert.ToInt16 and, like a missing key, leave
            // winbuild at 0.
            try{ winbuild = Convert.ToInt16(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion", false).GetValue("CurrentBuild")); } catch { winbuild = 0; }
            this.SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.DoubleBuffer | ControlStyles.UserPaint, true);
            this.UpdateStyles();
        }

        public bool IsCompleted { get; set; }

        public event Action<String> Complete;

        public void OnComplete()
        {
            // Raises Complete with a fixed string, and nothing happens when there are no
            // subscribers.
            if (Complete != null)
                Complete("caca");
        }

        void afterAfterEdit(TreeNode node)
        {
            string a = node.Text;
        }

        public void alertJS(string message)
        {
            MessageBox.Show(message,"NorvoLio",MessageBoxButtons.OK,MessageBoxIcon.Warning);
        }

        public void clearConsole()
        {
            this.lstConsole.Rows.Clear();
        }


        /// <summary>
        /// Adds one console row per message. Log rows have no icon, while info, warn and error rows
        /// get an icon and colours on the row just added; any other type adds nothing.
        /// </summary>
        public void consoleJS(string message, string type)
        {

            if (type == "log"){ lstConsole.Rows.Add(null, message);}
            else if (type == "info"){lstConsole.Rows.Add(NorvoLio.Main.Properties.Resources.info, message);lstConsole.Rows[lstConsole.Rows.Count - 1].DefaultCellStyle.BackColor = Color.LightBlue;lstConsole.Rows[lstConsole.Rows.Count - 1].DefaultCellStyle.ForeColor = Color.Blue;}
            else if (type == "warn") { lstConsole.Rows.Add(NorvoLio.Main.Properties.Resources.warn, message); lstConsole.Rows[lstConsole.Rows.Count - 1].DefaultCellStyle.BackColor = Color.LightYellow; lstConsole.Rows[lstConsole.Rows.Count - 1].DefaultCellStyle.ForeColor = Color.DarkGoldenrod; }
            else if (type == "error") { lstConsole.Rows.Add(NorvoLio.Main.Properties.Resources.error, message); lstConsole.Rows[lstConsole.Rows.Count - 1].DefaultCellStyle.BackColor = Color.LightPink; lstConsole.Rows[lstConsole.Rows.Count - 1].DefaultCellStyle.ForeColor = Color.Red; }
        }

        void formatString()
        {
            // Word boundaries keep words such as format or iffy from being coloured, and only the
            // selection colour changes, so the text itself stays as loaded.
            Regex regex = new Regex(@"\b(for|while|if|try)\b");
            
            MatchCollection mc = regex.Matches(txtCode.Text);

            foreach (Match m in mc)
            {
                txtCode.Select(m.Index, m.Length);
                txtCode.SelectionColor = Color.Green;
            }
        }

        public string getCurrentPosition()
        {
            // The host's saved answer, if there is one, sets allowLocation. With several entries
            // for one host the last one wins, and with none the user is asked.
            bool pageAlreadySetted = false;
            XmlNode geoLocationNode = xmldoc.SelectSingleNode("gbrowser").SelectSingleNode("permissions").SelectSingleNode("geolocation");
            for (int i = 0; i < geoLocationNode.ChildNodes.Count; i++)
            {
                if (geoLocationNode.ChildNodes[i].InnerText == wbBrowser.Url.Host)
                { pageAlreadySetted = true; allowLocation = Convert.ToBoolean(geoLocationNode.ChildNodes[i].Attributes["allowed"].InnerText); }
            }
            string[] location = { "Unknown", "Unknown", "Unknown", "Unknown", "Unknown", "Unknown", "Unknown", "Unknown" };

            if (!pageAlreadySetted)
            {
                using (frmPermission frmP = new frmPermission()) {
                    frmP.Text = "NorvoLio";
                    frmP.Message = "¿Show location?";
                    frmP.MessageBox = (new Icon((Properties.Resources.ICO124), 64, 64)).ToBitmap();
                    if (frmP.ShowDialog() == DialogResult.OK)
                    {
                        allowLocation = true;
                        // When the checkbox is left unchecked, the answer is appended as a page
                        // entry for this host and the settings file is written at once; otherwise
                        // it is kept only in allowLocation, which Navigated clears.
                        if (frmP.chkRemind.Checked == false)
                        {
                            geoLocationNode.InnerXml += string.Format("<page allowed=\"{0}\">{1}</page>", true, wbBrowser.Url.Host);
                            xmldoc.Save(appPath + "\\GBCONFIG.XML");
                        }
                    }
                    else
                    {
                        allowLocation = false;
                        if (frmP.chkRemind.Checked == false)
                        {
                            geoLocationNode.InnerXml += string.Format("<page allowed=\"{0}\">{1}</page>", false, wbBrowser.Url.Host);
                            xmldoc.Save(appPath + "\\GBCONFIG.XML");
                        }
                    }
                }
            }

            if (allowLocation)
            {
                // The watcher runs on a task that is waited on, so the caller blocks for up to two
                // seconds while it starts, plus one more second before the position is read. Any
                // failure yields all Unknown fields.
                Task.Factory.StartNew(() =>
                {
                    try
                    {
                        GeoCoordinateWatcher watcher = new GeoCoordinateWatcher();
                        watcher.TryStart(false, TimeSpan.FromMilliseconds(2000));
                        Delay(1000).Wait();
                        if (watcher.Position.Location.IsUnknown == false)
                        {
                            location[0] = watcher.Position.Location.Latitude.ToString();
                            location[1] = watcher.Position.Location.Longitude.ToString();
                            location[2] = watcher.Position.Location.Altitude.ToString();
                            location[3] = watcher.Position.Location.HorizontalAccuracy.ToString();
                            location[4] = watcher.Position.Location.VerticalAccuracy.ToString();
                            location[5] = watcher.Position.Location.Course.ToString();
                            location[6] = watcher.Position.Location.Speed.ToString();
                            location[7] = watcher.Position.Timestamp.ToString();
                        }
                        else
                        {
                            location[0] = "Unknown";
                            location[1] = "Unknown";
                            location[2] = "Unknown";
                            location[3] = "Unknown";
                            location[4] = "Unknown";
                            location[5] = "Unknown";
                            location[6] = "Unknown";
                            location[7] = "Unknown";
                        }
                        watcher.Dispose();
                    }
                    catch(Exception)
                    {
                            location[0] = "Unknown";
                            location[1] = "Unknown";
                            location[2] = "Unknown";
                            location[3] = "Unknown";
                            location[4] = "Unknown";
                            location[5] = "Unknown";
                            location[6] = "Unknown";
                            location[7] = "Unknown";
                    }
                }).Wait();
            }
            else
            {
                location[0] = "Unknown";
                location[1] = "Unknown";
                location[2] = "Unknown";
                location[3] = "Unknown";
                location[4] = "Unknown";
                location[5] = "Unknown";
                location[6] = "Unknown";
                location[7] = "Unknown";
            }

            // Eight fields in the order latitude, longitude, altitude, horizontal and vertical
            // accuracy, course, speed and timestamp, joined by |@|. A denied or unknown position
            // gives Unknown|@|Unknown and so on, eight times.
            return string.Join("|@|", location);
        }

        private void frmBrowser_Load(object sender, EventArgs e)
        {
        }

        string functionName(string fun)
        {
            // Keeps the text between function and the first brace, so function ping() { ... }
            // becomes ping() with a trailing space, which eval then calls; text with no brace
            // makes Substring throw.
            string functionWithoutFunction = fun.Substring("function ".Length);
            return functionWithoutFunction.Substring(0, functionWithoutFunction.IndexOf("{"));
        }

        /// <summary>
        /// Compares version with the major number of gbv. For version 3 and gbv 4.1, lblSM shows
        /// Fallback (3.x); for an equal or higher version it shows Beta or Stable.
        /// </summary>
        public void gbData(bool beta, int version, string gbv)
        {
            if (version < Convert.ToInt32(gbv.Split('.')[0]))
            {
                lblSM.Text = "Fallback (" + version.ToString() + ".x)";
                lblGV.Text = gbv;
            }
            else if (version > Convert.ToInt32(gbv.Split('.')[0]))
            {
                lblSM.Text = (beta == true ? "Beta" : "Stable");
                lblGV.Text = (gbv);
            }
            else if (version == Convert.ToInt32(gbv.Split('.')[0]))
            {
                lblSM.Text = (beta == true ? "Beta" : "Stable");
                lblGV.Text = (gbv);
            }
        }

        public void gbupdate(string gbvernew)
        {
            MessageBox.Show("Update at least to: " + gbvernew, "Update NorvoLio");
        }

        public frmNotification newNotification(string title, string msg, string icon = null)
        {
            bool pageAlreadySetted = false;
            // Same lookup and prompt as getCurrentPosition, stored under the notifications node
            // instead.
            XmlNode notificationsNode = xmldoc.SelectSingleNode("gbrowser").SelectSingleNode("permissions").SelectSingleNode("notifications");
            for (int i = 0; i < notificationsNode.ChildNodes.Count; i++)
            {
                if (notificationsNode.ChildNodes[i].InnerText == wbBrowser.Url.Host)
                { pageAlreadySetted = true; allowNotifications = Convert.ToBoolean(notificationsNode.ChildNodes[i].Attributes["allowed"].InnerText); }
            }

            if (!pageAlreadySetted)
            {
                using (frmPermission frmP = new frmPermission())
                {
                    frmP.Text = "NorvoLio";
                    frmP.Message = "¿Show notifications?";
                    frmP.MessageBox = (new Icon((Properties.Resources.ICO119), 64, 64)).ToBitmap();
                    if (frmP.ShowDialog() == DialogResult.OK)
                    {
                        allowNotifications = true;
                        if (frmP.chkRemind.Checked == false)
                        {
                            notificationsNode.InnerXml += string.Format("<page allowed=\"{0}\">{1}</page>", true, wbBrowser.Url.Host);
                            xmldoc.Save(appPath + "\\GBCONFIG.XML");
                        }
                    }
                    else
                    {
                        allowNotifications = false;
                        if (frmP.chkRemind.Checked == false)
                        {
                            notificationsNode.InnerXml += string.Format("<page allowed=\"{0}\">{1}</page>", false, wbBrowser.Url.Host);
                            xmldoc.Save(appPath + "\\GBCONFIG.XML");
                        }
                    }
                }
            }

            if (allowNotifications)
            {
                // The icon falls back to the bundled image whenever a download or image decode
                // fails.
                Image defaultIcon = (new Icon((Properties.Resources.ICO119), 64, 64)).ToBitmap();
                try
                {
                    WebClient iconClient = new WebClient();
                    var iconMem = new MemoryStream();
                    bool iconInserted = false;
                    // currentDir is the page address without its query and last path segment, and
                    // hostDir drops one more segment unless that would cut into the host. For a
                    // page at /a/b/page.html?q=1, currentDir ends at /a/b and hostDir at /a; for
                    // /page.html both stay at the site root.
                    string currentDir = (wbBrowser.Url.ToString().IndexOf("?") > -1 ? wbBrowser.Url.ToString().Substring(0, wbBrowser.Url.ToString().IndexOf("?")) : wbBrowser.Url.ToString());
                    currentDir = currentDir.Substring(0, currentDir.LastIndexOf('/'));
                    string hostDir = (currentDir.Substring(0, currentDir.LastIndexOf('/')).Contains(new Uri(wbBrowser.Url.ToString()).Host) == false ? currentDir : currentDir.Substring(0, currentDir.LastIndexOf('/')));
                    if (icon != null)
                    {
                        iconInserted = true;
                        // Icon paths are resolved by form: ./x and plain x go under currentDir, /x
                        // under the host over http, //x gets an http: prefix, ../x goes under
                        // hostDir with ../ turned into /, and anything containing :// goes through
                        // PageResourceUri.
                        iconMem = (icon.StartsWith("./") ? new MemoryStream(iconClient.DownloadData(currentDir + icon.Replace("./", "/"))) : (icon.StartsWith("/") && !icon.StartsWith("//") ? new MemoryStream(iconClient.DownloadData("http://" + new Uri(wbBrowser.Url.ToString()).Host + icon)) : (icon.StartsWith("//") ? new MemoryStream(iconClient.DownloadData("http:" + icon)) : (!icon.Contains("://") ? (!icon.StartsWith("../") ? new MemoryStream(iconClient.DownloadData(currentDir + "/" + icon)) : new MemoryStream(iconClient.DownloadData(hostDir + icon.Replace("../", "/")))) : new MemoryStream(iconClient.DownloadData(PageResourceUri(icon)))))));
                    }
                    if (iconInserted == false)
                    {
                        // Without an icon argument, the site's /favicon.ico is tried.
                        iconMem = new MemoryStream(iconClient.DownloadData("http://" + new Uri(wbBrowser.Url.ToString()).Host + "/favicon.ico"));
                    }
                    defaultIcon = new Bitmap(iconMem);
                }
                catch(Exception)
                {
                    defaultIcon  = (new Icon((Properties.Resources.ICO119), 64, 64)).ToBitmap();
                }

                frmNotification frmNotification = new frmNotification();
                frmNotification.showAlert(title, msg, defaultIcon);
                return frmNotification;
            }
            else
            {
                // A null return tells the caller that no notification was shown.
                return null;
            }
        }

        /// <summary>
        /// Wires a page callback to a notification: fn is the callback's source, cut down to a call
        /// by functionName and run with eval. A click runs it and disposes the notification, show
        /// runs it now and again from Load, and close runs it when the form closes. Each call adds
        /// another handler.
        /// </summary>
        public void notiPropertyChanged(string on,string fn, object sender)
        {
            frmNotification frmNotification = (frmNotification)sender;
            if (on == "click")
            {
                frmNotification.picIco.Click += (object sender2, EventArgs e) =>
                {
                    object[] parameters = { functionName(fn) };
                    wbBrowser.Document.InvokeScript("eval", parameters);
                    frmNotification.Dispose();
                };
            }
            if (on == "show")
            {
                frmNotification.Load += (object sender2, EventArgs e) =>
                {
                    object[] parameters = { functionName(fn) };
                    wbBrowser.Document.InvokeScript("eval", parameters);
                };
                object[] showParameters = { functionName(fn) };
                wbBrowser.Document.InvokeScript("eval", showParameters);
            }
            if (on == "close")
            {
                frmNotification.FormClosed += (object sender2, FormClosedEventArgs e) =>
                {
                    object[] parameters = { functionName(fn) };
                    wbBrowser.Document.InvokeScript("eval", parameters);
                };
            }
        }

        public event Action<String> WorkerEvent;

        public Worker newWorker()
        {
            // Returns an unstarted Worker; workerMessage later gives it a thread and a result.
            Worker worker = new Worker();
            return worker;
        }

        private Uri PageResourceUri(string address)
        {
            // Resolves address against the current page, so relative paths work. Only http, https
            // or the page's own scheme pass, and anything else throws WebException.
            Uri target = new Uri(wbBrowser.Url, address);
            if (target.Scheme != Uri.UriSchemeHttp && target.Scheme != Uri.UriSchemeHttps && target.Scheme != wbBrowser.Url.Scheme)
                throw new WebException("Unsupported scheme: " + target.Scheme);
            return target;
        }

        public void workerMessage(Worker worker, string src, string msg)
        {
            // A source that can't be resolved, or that is on another scheme or server, leaves
            // workerUri null, and the thread then returns without touching worker.Result.
            Uri workerUri = null;
            try { workerUri = PageResourceUri(src); } catch (Exception) { workerUri = null; }
            // Like a page's own workers, the script must come from the page's site.
            if (workerUri != null && Uri.Compare(workerUri, wbBrowser.Url, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) != 0) workerUri = null;
            worker.Thread = new Thread(() =>
            {
                if (workerUri == null) return;
                try
                {
                    worker.WebBrowser = new System.Windows.Forms.WebBrowser();
                    worker.WebBrowser.ObjectForScripting = worker;

                    WebClient workerClient = new WebClient();
                    StreamReader workerReader = new StreamReader(workerClient.OpenRead(workerUri));

                    // The rewrites make the worker's onmessage a global that the host can invoke,
                    // and route this.postMessage to the shim written below.
                    string workerData = workerReader.ReadToEnd().Replace("onmessage","window.onmessage").Replace("this.postMessage", "postMessage");
                    workerReader.Dispose();
                    workerClient.Dispose();

                    // Setting DocumentText first gives the control a document that OpenNew can
                    // replace and Write can fill.
                    worker.WebBrowser.DocumentText = "0";
                    worker.WebBrowser.Document.OpenNew(true);
                    // The postMessage shim stores each message in the title, so the last message
                    // posted during onmessage becomes worker.Result.
                    worker.WebBrowser.Document.Write("<html><head><script>postMessage = function(message) { document.title = message };</script></head><body><script>");
                    worker.WebBrowser.Document.Write(workerData);
                    worker.WebBrowser.Document.Write("</script></body></html>");
                    worker.WebBrowser.Document.InvokeScript("onmessage", new object[] { msg });
                    worker.Result = worker.WebBrowser.DocumentTitle;
                }
                catch (Exception)
                {
                    // A script that can't be fetched or run leaves the worker with no result.
                }
            });
            // A background thread does not keep the process alive. STA is set before Start because
            // the WebBrowser control needs a single-threaded apartment.
            worker.Thread.IsBackground = true;
            worker.Thread.SetApartmentState(ApartmentState.STA);
            try
            {
                worker.Thread.Start();
            }
            catch { }
        }

        public string workerResult(Worker worker)
        {
            // _GB.WAITING is returned only when reading Result throws; a result that is not yet
            // set comes back as it stands.
            try { return worker.Result; } catch { return "_GB.WAITING"; }
        }

        public void destroyWorker(Worker worker)
        {
            // Result is cleared after aborting, so a later workerResult call does not return the
            // old answer.
            worker.Thread.Abort();
            worker.Result = null;
        }

        /// <summary>
        /// Completes the returned task once after the given number of milliseconds. AutoReset false
        /// makes the timer fire a single time, and TrySetResult ignores any later call.
        /// </summary>
        public static Task Delay(double milliseconds)
        {
            var tcs = new TaskCompletionSource<bool>();
            System.Timers.Timer timer = new System.Timers.Timer();
            timer.Elapsed += (object obj, ElapsedEventArgs args) =>
            {
                tcs.TrySetResult(true);
            };
            timer.Interval = milliseconds;
            timer.AutoReset = false;
            timer.Start();
            return tcs.Task;
        }

        private void txtConsole_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter && wbBrowser.Document != null)
            {
                string functionToRun = txtConsole.Text;
                // Input that is not a console call or a var statement is wrapped in console.log,
                // so typing 1+2 runs console.log(1+2) and, through the shim, adds a log row
                // showing 3.
                if (!functionToRun.StartsWith("console.") && !functionToRun.StartsWith("var"))
                {
                    functionToRun = "console.log(" + txtConsole.Text + ")";
                }
                object[] parameters = { functionToRun };
                wbBrowser.Document.InvokeScript("eval", parameters);
                txtConsole.Text = "";
            }
        }

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                if (Application.RenderWithVisualStyles)
                {
                    // 0x02000000 is WS_EX_COMPOSITED, which paints the window and its children
                    // double-buffered to cut flicker.
                    cp.ExStyle |= 0x02000000;
                }
                return cp;
            }
        }

        private void frmBrowser_FormClosed(object sender, FormClosedEventArgs e)
        {
            MemClean.FlushMem();
            this.Dispose();
        }

        /// <summary>
        /// Shows the page's source in the HTML Code tab and gives the page a console that writes
        /// to the Console tab.
        /// </summary>
        private void wbBrowser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            txtCode.Text = wbBrowser.DocumentText;
            formatString();
            // Replaces window.console so that log, info, warn and error pass their message as a
            // string, with the type name, to consoleJS through window.external, and clear calls
            // clearConsole.
            object[] parameters = { "(function () { function send(type) { return function (message) { window.external.consoleJS(String(message), type); }; }" +
                " window.console = { log: send('log'), info: send('info'), warn: send('warn'), error: send('error'), clear: function () { window.external.clearConsole(); } }; })();" };
            wbBrowser.Document.InvokeScript("eval", parameters);
        }

        private void wbBrowser_Navigated(object sender, WebBrowserNavigatedEventArgs e)
        {
            // Clears the last page's permission answers, so the next request checks the new host's
            // saved entries or asks again.
            allowLocation = false;
            allowNotifications = false;
        }

        private void pingPongTimer_Tick(object sender, EventArgs e)
        {
            // Tag 0 moves the ball down and right by 4 pixels a tick, and any other tag moves it
            // up and left by 2. Coming within 48 pixels of an edge ends the process through
            // Environment.FailFast.
            if (Convert.ToInt16(pingpong.Tag) == 0)
            {
                pingpong.Top += 4;
                pingpong.Left += 4;
                if (pingpong.Top >= wbBrowser.Height - 48) { Environment.FailFast("You lose on ping pong!"); }
                if (pingpong.Left >= wbBrowser.Width - 48) { Environment.FailFast("You lose on ping pong!"); }
            }
            else
            {
                pingpong.Top -= 2;
                pingpong.Left -= 2;
                if (pingpong.Top <= 48) { Environment.FailFast("You lose on ping pong!"); }
                if (pingpong.Left <= 48) { Environment.FailFast("You lose on ping pong!"); }
            }
        }
    }
}
