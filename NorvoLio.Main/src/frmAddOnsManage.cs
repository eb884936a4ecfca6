/*
 * Shows the add-on market page in a browser control and makes this form the page's scripting
 * object, so page script can show alerts, list installed themes and run worker scripts. Page
 * script drives a worker in order: newWorker creates it, workerMessage starts it, workerResult
 * polls it and destroyWorker stops it. Each run uses its own STA thread and a hidden WebBrowser,
 * and hands its answer back through the Worker's Result.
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
using System.Net;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Threading.Tasks;
using System.Threading;
using ACE;
using MdiTabControl;
namespace NorvoLio.Main
{
    /// <summary>
    /// The browser control accepts this form as ObjectForScripting only because the class is
    /// COM-visible.
    /// </summary>
    [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    public class frmAddOnsManage : Form
    {
        string appPath;
        public string gbver = Assembly.GetExecutingAssembly().GetName().Version.ToString();
        public string gbmode = "market";
        public XmlDocument xmldoc;
        private System.ComponentModel.IContainer components;
        private Vornext.exBrowser.ExtendedWebBrowser wbMarket;
        public frmAddOnsManage(string appPath, XmlDocument xmldoc)
        {
            this.appPath = appPath;
            this.xmldoc = xmldoc;
            InitializeComponent();
            // The market address is the inner text of the market element under the gbrowser root.
            // The Uri constructor throws if that text is not an absolute URI.
            wbMarket.Url = new Uri(xmldoc.SelectSingleNode("gbrowser").SelectSingleNode("market").InnerText, UriKind.Absolute);
            Control.CheckForIllegalCrossThreadCalls = false;
            // Every public method of this form becomes callable from the market page's script.
            wbMarket.ObjectForScripting = this;
        }
        public void alertJS(string message)
        {
            MessageBox.Show(message, "NorvoLio", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }
        public event Action<string> WorkerEvent;
        public Worker newWorker()
        {
            return new Worker();
        }
        public void workerMessage(Worker worker, string src, string msg)
        {
            // The script must come from the market's own site.
            Uri workerUri;
            // The src value is resolved against the current page, so a relative path stays on the
            // market host. A script on a different scheme or host fails the comparison, and its
            // null URI makes the thread exit at once.
            if (!Uri.TryCreate(wbMarket.Url, src, out workerUri) || Uri.Compare(workerUri, wbMarket.Url, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) != 0)
                workerUri = null;
            worker.Thread = new System.Threading.Thread(() =>
            {
                if (workerUri == null) return;
                try
                {
                    worker.WebBrowser = new WebBrowser();
                    string script;
                    using (WebClient client = new WebClient())
                    using (StreamReader reader = new StreamReader(client.OpenRead(workerUri)))
                        script = reader.ReadToEnd();
                    // Setting any DocumentText gives the control a document, so Document is
                    // non-null for OpenNew and Write.
                    worker.WebBrowser.DocumentText = "0";
                    worker.WebBrowser.Document.OpenNew(true);
                    worker.WebBrowser.Document.Write("<script>");
                    // postMessage stores its message in the page title, which the host reads back
                    // after the call.
                    worker.WebBrowser.Document.Write("postMessage = function(message) { document.title = message };");
                    // Renaming onmessage to window.onmessage makes the handler global, so
                    // InvokeScript can find it by name.
                    worker.WebBrowser.Document.Write(script.Replace("onmessage", "window.onmessage").Replace("this.postMessage", "postMessage"));
                    worker.WebBrowser.Document.Write("</script>");
                    worker.WebBrowser.Document.InvokeScript("onmessage", new object[] { msg });
                    // The title is read straight after the synchronous onmessage call. A message
                    // posted later is not captured.
                    worker.Result = worker.WebBrowser.DocumentTitle;
                }
                catch (Exception)
                {
                    // A script that can't be fetched or run leaves the worker with no result.
                }
            });
            worker.Thread.IsBackground = true;
            // WebBrowser needs a single-threaded apartment, and the thread must be set to STA
            // before Start.
            worker.Thread.SetApartmentState(System.Threading.ApartmentState.STA);
            try
            {
                worker.Thread.Start();
            }
            catch
            {
            }
        }
        public string workerResult(Worker worker)
        {
            try
            {
                return worker.Result;
            }
            catch
            {
                // When reading Result throws, the page gets this marker string instead of a
                // result.
                return "_GB.WAITING";
            }
        }
        public void destroyWorker(Worker worker)
        {
            // After the abort, Result is cleared so a later poll cannot return an earlier answer.
            worker.Thread.Abort();
            worker.Result = null;
        }
        public string getInstalledThemes()
        {
            List<string> InstalledThemesList = new List<string>();
            // A .gbt file is loaded only if no assembly with the same full name is loaded yet, so
            // repeated calls do not load it twice.
            foreach (FileInfo f in new DirectoryInfo(appPath + "\\themes\\").GetFiles("*.gbt"))
                if (!Array.Exists(AppDomain.CurrentDomain.GetAssemblies(), a => a.FullName == AssemblyName.GetAssemblyName(f.FullName).FullName))
                    Assembly.Load(File.ReadAllBytes(appPath + "\\themes\\" + f.Name));
            foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                foreach (Type type in assembly.GetTypes())
                {
                    // This matches any type that implements an interface named Theme, in every
                    // loaded assembly.
                    if (type.GetInterface("Theme") != null)
                    {
                        Theme theme = Activator.CreateInstance(type) as Theme;
                        // Codes are de-duplicated. Themes with codes "dark", "light" and "dark"
                        // give "dark,light".
                        if (!InstalledThemesList.Contains(theme.Theme_Code()))
                            InstalledThemesList.Add(theme.Theme_Code());
                    }
                }
            }
            return string.Join(",", InstalledThemesList.ToArray());
        }
        public static Task Delay(double milliseconds)
        {
            var tcs = new TaskCompletionSource<bool>();
            System.Timers.Timer timer = new System.Timers.Timer();
            timer.Elapsed += (obj, args) =>
            {
                tcs.TrySetResult(true);
            };
            timer.Interval = milliseconds;
            // With AutoReset off, the timer fires once and the task completes after the given
            // interval.
            timer.AutoReset = false;
            timer.Start();
            return tcs.Task;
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
            this.wbMarket = new Vornext.exBrowser.ExtendedWebBrowser();
            this.SuspendLayout();
            this.wbMarket.AllowWebBrowserDrop = false;
            this.wbMarket.Dock = DockStyle.Fill;
            this.wbMarket.IsWebBrowserContextMenuEnabled = false;
            this.wbMarket.Location = new Point(0, 0);
            this.wbMarket.MinimumSize = new Size(20, 20);
            this.wbMarket.Name = "wbMarket";
            this.wbMarket.Size = new Size(800, 450);
            this.wbMarket.TabIndex = 0;
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(800, 450);
            this.Controls.Add(this.wbMarket);
            this.Icon = NorvoLio.Main.Properties.Resources.ICO125;
            this.Name = "frmAddOnsManage";
            this.Text = "Market";
            this.ResumeLayout(false);
        }
    }
}
