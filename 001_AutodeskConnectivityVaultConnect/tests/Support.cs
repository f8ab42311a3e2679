/*
 * Lets the tests steer and watch the panel. A static initializer swaps ConfigurationManager's
 * internal config system for one that serves appSettings from a mutable collection, so SetSetting
 * changes what the proxy reads at once. PanelServer answers HTTP on a free loopback port and
 * points SharedViewsURI at itself. Panel creates a control through the proxy and records it for
 * DisposePanels, Pump runs WinForms messages until a condition holds, and Callback records what
 * the HostObject answers.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using CefSharp;
using CefSharp.WinForms;

namespace Autodesk.Connectivity.VaultConnect.Tests
{
    /// <summary>Plays the client and the panel's server for the tests.</summary>
    static class Support
    {
        /// <summary>
        /// Built once, on the first use of Support, before any proxy reads a setting; values
        /// persist across tests, so each test sets what it relies on.
        /// </summary>
        static readonly NameValueCollection settings = InstallSettings();

        /// <summary>The application's settings, as the client's config file would hold them, changeable by a test.</summary>
        public static void SetSetting(string key, string value)
        {
            // Removing the key, rather than storing null, makes a read of it return null just as a
            // missing key does.
            if (value == null) settings.Remove(key); else settings[key] = value;
        }

        static NameValueCollection InstallSettings()
        {
            var field = typeof(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic | BindingFlags.Static);
            // Asking for a section first makes ConfigurationManager set up its config system, so
            // the private field holds it when read; that original is kept as Machine for every
            // other section.
            ConfigurationManager.GetSection("system.net/settings");
            var system = new SettingsSystem { Machine = (System.Configuration.Internal.IInternalConfigSystem)field.GetValue(null) };
            field.SetValue(null, system);
            return system.AppSettings;
        }

        class SettingsSystem : System.Configuration.Internal.IInternalConfigSystem
        {
            public readonly NameValueCollection AppSettings = new NameValueCollection { ["SharedViewsURI"] = "http://127.0.0.1:9/", ["UseEntitlementCheck"] = "1" };
            public System.Configuration.Internal.IInternalConfigSystem Machine;
            /// <summary>
            /// Only appSettings comes from the test collection; every other section, such as
            /// system.net, still comes from the original configuration.
            /// </summary>
            public object GetSection(string name) => name == "appSettings" ? AppSettings : Machine.GetSection(name);
            /// <summary>
            /// Refreshing does nothing, so a refresh of appSettings cannot replace the test values.
            /// </summary>
            public void RefreshConfig(string name) { }
            public bool SupportsUserConfig => false;
        }

        /// <summary>Runs the message loop until the condition holds.</summary>
        public static void Pump(Func<bool> until, int timeoutMs = 20000)
        {
            var end = DateTime.Now.AddMilliseconds(timeoutMs);
            // The condition is checked before the deadline, so one already true returns without
            // pumping; after 20 seconds by default it throws TimeoutException.
            while (!until())
            {
                if (DateTime.Now > end) throw new TimeoutException("condition not met");
                // DoEvents runs queued WinForms messages, including work posted to controls with
                // BeginInvoke; the 10 ms sleep keeps the loop from spinning.
                Application.DoEvents();
                Thread.Sleep(10);
            }
        }

        static readonly List<Control> panels = new List<Control>();

        public static SharedViewsActivityControl Panel(ShareViewProxy proxy)
        {
            var control = (SharedViewsActivityControl)proxy.GetSharedViewsControl();
            // Reading Handle creates the control's window handle; WinForms controls refuse Invoke
            // and BeginInvoke until it exists.
            var handle = control.Handle;
            panels.Add(control);
            return control;
        }

        /// <summary>Closes the panels a test made, as the client does when it closes.</summary>
        public static void DisposePanels()
        {
            // The list is static, so panels from every test class are closed and forgotten here.
            panels.ForEach(p => p.Dispose());
            panels.Clear();
        }

        /// <summary>
        /// Picks a visible browser child that is not the current panel browser; null when the error
        /// page is hidden, removed or never shown.
        /// </summary>
        public static ChromiumWebBrowser ErrorBrowser(SharedViewsActivityControl control) =>
            control.Controls.OfType<ChromiumWebBrowser>().FirstOrDefault(b => b != control.GetSharedViewsBrowser() && b.Visible);

        /// <summary>
        /// Writes a private instance field declared on the target's own type; a name not found
        /// there throws NullReferenceException from the null FieldInfo.
        /// </summary>
        public static void SetField(object target, string name, object value) =>
            target.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(target, value);
    }

    /// <summary>A local HTTP server answering every request with Status and Page, counting them.</summary>
    sealed class PanelServer : IDisposable
    {
        readonly HttpListener listener = new HttpListener();
        public int Status = 200;
        public string Page = "";
        int requests;
        /// <summary>Requests received so far.</summary>
        public int Requests => Volatile.Read(ref requests);
        public string Address { get; }

        public PanelServer()
        {
            // Binding to port 0 lets the OS pick a free port, which is released and then used for
            // the HttpListener.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Address = $"http://127.0.0.1:{port}/panel/";
            // The prefix is the host root, so requests to /panel/, /elsewhere or any other path
            // all reach this server and are counted.
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            // A background thread, so it never keeps the test process alive. Status and Page are
            // read per request, so a test may change them mid-test. After Close, GetContext
            // throws, the catch swallows it and the IsListening check ends the loop.
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    try
                    {
                        var c = listener.GetContext();
                        // Counted before answering, so a request whose answer fails still counts.
                        Interlocked.Increment(ref requests);
                        c.Response.StatusCode = Status;
                        var page = System.Text.Encoding.UTF8.GetBytes(Page);
                        c.Response.OutputStream.Write(page, 0, page.Length);
                        c.Response.Close();
                    }
                    catch { }
                }
            }) { IsBackground = true }.Start();
            // Any panel created after this server loads from it.
            Support.SetSetting("SharedViewsURI", Address);
        }

        public void Dispose() => listener.Close();
    }

    /// <summary>A callback handed over by the page; records what it is answered with.</summary>
    sealed class Callback : IJavascriptCallback
    {
        public readonly List<object[]> Calls = new List<object[]>();
        /// <summary>
        /// Records and completes synchronously, so Calls already holds the arguments when
        /// ExecuteAsync returns; Calls[i][0] is the first argument the HostObject passed.
        /// </summary>
        public Task<JavascriptResponse> ExecuteAsync(params object[] parms)
        {
            Calls.Add(parms);
            return Task.FromResult(new JavascriptResponse { Success = true });
        }
        public void Dispose() { }
    }
}
