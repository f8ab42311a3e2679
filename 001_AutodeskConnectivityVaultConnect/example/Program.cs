/*
 * Runs a demo window that hosts the shared-views panel from ShareViewProxy under a toolbar. The
 * toolbar uploads a chosen file and prints the returned status, reason, ID and links, reloads the
 * panel, and flips the WinForms theme. The proxy is built on the window's handle, its log and
 * SSO-login events print to the console, and Application.Run drives everything from the window's
 * message loop.
 */
using System;
using System.Windows.Forms;
using Autodesk.Connectivity.VaultConnect;
using Autodesk.DataManagement.Client.Framework.Forms.SkinUtils;

namespace ShareViewClient
{
    /// <summary>Does the client's part: shows the shared-views panel, shares a file, reloads, switches theme, and logs.</summary>
    public static class Program
    {
        [STAThread]
        public static void Main(string[] args)
        {
            var window = new Form { Text = "Shared Views client", Width = 900, Height = 700 };
            var proxy = new ShareViewProxy(window.Handle);
            proxy.OnLog += (operation, message, isError) => Console.WriteLine($"{(isError ? "ERROR" : "LOG")} {operation} {message}");
            proxy.OnSSOLogin += (s, e) => Console.WriteLine("SSO login");
            var bar = new FlowLayoutPanel { Dock = DockStyle.Top, Height = 36 };
            var share = new Button { Text = "Share file...", AutoSize = true };
            var reload = new Button { Text = "Reload", AutoSize = true };
            var theme = new Button { Text = "Dark theme", AutoSize = true };
            share.Click += (s, e) =>
            {
                using (var dialog = new OpenFileDialog())
                {
                    if (dialog.ShowDialog(window) != DialogResult.OK) return;
                    var r = proxy.UploadFile(dialog.FileName);
                    Console.WriteLine($"Upload {r.Status} {r.Reason} id={r.UploadedFileID} link={r.UploadedFileURL} thumbnail={r.UploadedFileThumbnailURL}");
                }
            };
            reload.Click += (s, e) => proxy.ReloadSharedViews();
            theme.Click += (s, e) =>
            {
                // Reads the shared theme, sets the opposite one, and relabels the button with the
                // theme the next click switches to: from LIGHT the click sets DARK and the button
                // then reads "Light theme".
                var dark = WinFormsTheme.Instance.CurrentTheme == Theme.DARK;
                WinFormsTheme.Instance.CurrentTheme = dark ? Theme.LIGHT : Theme.DARK;
                theme.Text = dark ? "Dark theme" : "Light theme";
            };
            bar.Controls.AddRange(new Control[] { share, reload, theme });
            // The Fill panel is added before the Top bar because WinForms docks the last-added
            // control first, so the bar takes its 36-pixel strip and the panel fills the rest.
            var panel = proxy.GetSharedViewsControl();
            panel.Dock = DockStyle.Fill;
            window.Controls.Add(panel);
            window.Controls.Add(bar);
            Application.Run(window);
        }
    }
}
