using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace NorvoLio.Main.Tests
{
    /// <summary>
    /// A fresh program folder with the shipped GBCONFIG.XML, its market address pointed at this
    /// machine, and the main window started on it.
    /// </summary>
    public sealed class App : IDisposable
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "norvolio-" + Guid.NewGuid().ToString("N"));
        public readonly frmMain Main;

        public App()
        {
            Directory.CreateDirectory(Folder);
            string config = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GBCONFIG.XML"));
            File.WriteAllText(Path.Combine(Folder, "GBCONFIG.XML"), config.Replace("http://192.168.100.32/", "http://127.0.0.1:1/"));
            Main = new frmMain(Folder);
            Main.Show();
        }

        public void Dispose()
        {
            foreach (Form form in Application.OpenForms.Cast<Form>().ToArray())
                form.Dispose();
            Directory.Delete(Folder, true);
        }
    }

    public static class Ui
    {
        /// <summary>
        /// Hands the first visible form of type T to answer, from inside the modal loop that shows
        /// it.
        /// </summary>
        public static IDisposable Answer<T>(Action<T> answer, Func<T, bool> which = null) where T : Form
        {
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                T form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible && (which == null || which(f)));
                if (form == null)
                    return;
                timer.Dispose();
                answer(form);
            };
            timer.Start();
            return timer;
        }

        /// <summary>
        /// Answers the next open or save dialog with path, typed into its file name box.
        /// </summary>
        public static IDisposable ChooseFile(string path)
        {
            return Answer<Form>(f =>
            {
                Control[] controls = All(f).ToArray();
                controls.OfType<ComboBox>().First(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle == ComboBoxStyle.DropDown).Text = path;
                controls.OfType<Button>().First(b => b.Text == "Save" || b.Text == "Open").PerformClick();
            }, f => f.GetType().FullName.StartsWith("System.Windows.Forms.CommonDialog"));
        }

        public static IEnumerable<Control> All(Control parent)
        {
            foreach (Control control in parent.Controls)
            {
                yield return control;
                foreach (Control child in All(control))
                    yield return child;
            }
        }

        /// <summary>
        /// Pumps messages until done() holds, for at most ten seconds.
        /// </summary>
        public static void WaitFor(Func<bool> done)
        {
            DateTime end = DateTime.Now.AddSeconds(10);
            while (!done())
            {
                Assert.True(DateTime.Now < end, "timed out");
                Application.DoEvents();
                Thread.Sleep(10);
            }
        }

        /// <summary>
        /// Mono's browser has no page engine here: this sets the address its Url answers, as a
        /// loaded page would.
        /// </summary>
        public static void ShowPage(WebBrowser browser, string address)
        {
            typeof(WebBrowser).GetField("url", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(browser, address);
        }

        /// <summary>
        /// Starts a worker of page (a tab or the market) on the script at src, as page script
        /// does through window.external, and waits until it has ended; returns its result.
        /// </summary>
        public static string RunWorker(object page, string src)
        {
            object worker = page.GetType().GetMethod("newWorker").Invoke(page, null);
            page.GetType().GetMethod("workerMessage").Invoke(page, new[] { worker, src, "hi" });
            Func<string> result = () => (string)page.GetType().GetMethod("workerResult").Invoke(page, new[] { worker });
            WaitFor(() => result() != "_GB.WAITING");
            return result();
        }

        public static object Call(object target, string method, params object[] args)
        {
            return target.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(target, args);
        }

        public static T Field<T>(object target, string name)
        {
            return (T)target.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(target);
        }
    }

    /// <summary>
    /// An HTTP server on 127.0.0.1 that answers each path with the bytes given for it, at most
    /// chunk bytes every delay milliseconds.
    /// </summary>
    public sealed class Server : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        public readonly string Address;

        public Server(Func<string, byte[]> content, int chunk = 1 << 20, int delay = 0)
        {
            int port = 20000 + new Random().Next(20000);
            Address = "http://127.0.0.1:" + port + "/";
            listener.Prefixes.Add(Address);
            listener.Start();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = listener.GetContext(); } catch (Exception) { return; }
                    ThreadPool.QueueUserWorkItem(_ =>
                    {
                        byte[] body = content(context.Request.Url.AbsolutePath);
                        try
                        {
                            if (body == null) { context.Response.StatusCode = 404; context.Response.Close(); return; }
                            context.Response.ContentLength64 = body.Length;
                            if (context.Request.HttpMethod != "HEAD")
                                for (int i = 0; i < body.Length; i += chunk)
                                {
                                    context.Response.OutputStream.Write(body, i, Math.Min(chunk, body.Length - i));
                                    context.Response.OutputStream.Flush();
                                    Thread.Sleep(delay);
                                }
                            context.Response.Close();
                        }
                        catch (Exception) { }
                    });
                }
            }) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            listener.Close();
        }
    }
}
