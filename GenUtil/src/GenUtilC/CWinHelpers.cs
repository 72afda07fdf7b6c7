using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using Microsoft.Win32;

namespace GenUtilC
{
    /// <summary>Names of the programs' executables.</summary>
    public static class AppName
    {
        public const string PMAILGAT = "PMailGat.exe";
    }

    /// <summary>Wait cursor while a using block runs.</summary>
    public class CHourGlass : IDisposable
    {
        /// <summary>Off: no wait cursor is shown.</summary>
        public static bool Enabled { get; set; } = true;

        private readonly bool mfShown;
        private readonly Cursor mOldCursor;

        public CHourGlass(bool fShow)
        {
            mfShown = fShow && Enabled;
            if (!mfShown) return;
            mOldCursor = Cursor.Current;
            Cursor.Current = Cursors.WaitCursor;
            Application.UseWaitCursor = true;
        }

        public void Dispose()
        {
            if (!mfShown) return;
            Application.UseWaitCursor = false;
            Cursor.Current = mOldCursor ?? Cursors.Default;
        }
    }

    /// <summary>
    /// One instance per program. The lock is a file holding the owner's process id (user32 window
    /// messages and shared named mutexes are not to be had under Mono).
    /// </summary>
    public static class CApplicationRunningHelper
    {
        private const int WM_APP = 0x8000;
        private static int mintShowFirstInstanceMsg = WM_APP + 0x3A1;

        /// <summary>The message that asks the first instance to show itself.</summary>
        public static void DoRegisterWindowMessage()
        {
            if (!CUtil.IsWindows) return;
            try
            {
                int intMsg = NativeMethods.RegisterWindowMessage("WM_SHOWFIRSTINSTANCE|" + ProgramName());
                if (intMsg != 0) mintShowFirstInstanceMsg = intMsg;
            }
            catch (Exception)
            {
                // keep the WM_APP message
            }
        }

        /// <summary>True if another instance of this program runs; on Windows it is asked to show itself.</summary>
        public static bool AlreadyRunning()
        {
            if (CUtil.TakeLock(ProgramName())) return false;
            if (CUtil.IsWindows)
            {
                try
                {
                    NativeMethods.PostMessage((IntPtr)0xffff, mintShowFirstInstanceMsg, IntPtr.Zero, IntPtr.Zero);
                }
                catch (Exception)
                {
                    // the other instance just stays where it is
                }
            }
            return true;
        }

        public static bool IsShowFirstInstanceMessage(Message m)
        {
            return m.Msg == mintShowFirstInstanceMsg;
        }

        /// <summary>Brings the window to the front.</summary>
        public static void ShowWindowToFront(IntPtr hWnd)
        {
            if (!(Control.FromHandle(hWnd) is Form frm)) return;
            if (frm.WindowState == FormWindowState.Minimized) frm.WindowState = FormWindowState.Normal;
            frm.Show();
            frm.Activate();
            frm.BringToFront();
        }

        /// <summary>The program's full path: one instance per installed program.</summary>
        private static string ProgramName()
        {
            return CUtil.ExeFullPath();
        }
    }

    /// <summary>Message box that closes itself after a while.</summary>
    public static class AutoClosingMessageBox
    {
        /// <summary>
        /// Shows the message until OK or until intTimeout has passed. intTimeout is in milliseconds;
        /// a value under 1000 is taken as seconds (the registry-error calls pass 30).
        /// </summary>
        public static void Show(string strText, string strCaption, MessageBoxIcon icon, int intTimeout)
        {
            int intMs = intTimeout < 1000 ? intTimeout * 1000 : intTimeout;
            using (var frm = new Form())
            using (var timer = new Timer { Interval = Math.Max(1, intMs) })
            {
                frm.Text = strCaption;
                frm.FormBorderStyle = FormBorderStyle.FixedDialog;
                frm.StartPosition = FormStartPosition.CenterScreen;
                frm.MinimizeBox = frm.MaximizeBox = false;
                frm.ShowInTaskbar = false;
                frm.AutoSize = true;
                frm.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                frm.Padding = new Padding(12);
                var panel = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true };
                var row = new FlowLayoutPanel { AutoSize = true };
                var pic = new PictureBox { Image = IconFor(icon)?.ToBitmap(), SizeMode = PictureBoxSizeMode.AutoSize };
                if (pic.Image != null) row.Controls.Add(pic);
                row.Controls.Add(new Label { Text = strText, AutoSize = true, MaximumSize = new System.Drawing.Size(480, 0) });
                var btn = new Button { Text = "OK", DialogResult = DialogResult.OK, Anchor = AnchorStyles.Right };
                panel.Controls.Add(row);
                panel.Controls.Add(btn);
                frm.Controls.Add(panel);
                frm.AcceptButton = btn;
                timer.Tick += (s, e) => { timer.Stop(); frm.Close(); };
                frm.Shown += (s, e) => timer.Start();
                frm.ShowDialog();
            }
        }

        private static System.Drawing.Icon IconFor(MessageBoxIcon icon)
        {
            switch (icon)
            {
                case MessageBoxIcon.Error: return System.Drawing.SystemIcons.Error;
                case MessageBoxIcon.Warning: return System.Drawing.SystemIcons.Warning;
                case MessageBoxIcon.Question: return System.Drawing.SystemIcons.Question;
                case MessageBoxIcon.Information: return System.Drawing.SystemIcons.Information;
                default: return null;
            }
        }
    }

    /// <summary>Program shortcuts: a .lnk on Windows, a freedesktop .desktop file elsewhere.</summary>
    public static class CShellLink
    {
        /// <summary>
        /// Makes the shortcut strName in strFolder to strTarget with strArguments. On Linux a folder
        /// that Mono leaves empty (Startup) becomes ~/.config/autostart.
        /// </summary>
        public static void MakeShortCut(string strFolder, string strTarget, string strArguments, string strName)
        {
            if (CUtil.IsWindows)
            {
                Type tShell = Type.GetTypeFromProgID("WScript.Shell");
                dynamic shell = Activator.CreateInstance(tShell);
                dynamic link = shell.CreateShortcut(Path.Combine(strFolder, strName + ".lnk"));
                link.TargetPath = strTarget;
                link.Arguments = strArguments;
                link.WorkingDirectory = Path.GetDirectoryName(strTarget);
                link.Save();
                return;
            }
            if (string.IsNullOrEmpty(strFolder))
                strFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".config", "autostart");
            Directory.CreateDirectory(strFolder);
            var sb = new StringBuilder();
            sb.Append("[Desktop Entry]\nType=Application\n");
            sb.Append("Name=").Append(strName).Append('\n');
            sb.Append("Exec=mono \"").Append(strTarget).Append('"');
            if (!string.IsNullOrEmpty(strArguments)) sb.Append(' ').Append(strArguments);
            sb.Append("\nPath=").Append(Path.GetDirectoryName(strTarget)).Append("\nTerminal=false\n");
            File.WriteAllText(Path.Combine(strFolder, strName + ".desktop"), sb.ToString());
        }
    }

    /// <summary>Own items in the window's system menu (Windows only; Mono has no system menu).</summary>
    public static class CSysMenu
    {
        private const int WM_SYSCOMMAND = 0x112;
        private const int MF_STRING = 0x0, MF_SEPARATOR = 0x800;

        public static void AppendItem(IntPtr hWnd, bool fSeparatorFirst, int intId, string strText)
        {
            if (!CUtil.IsWindows) return;
            IntPtr hMenu = NativeMethods.GetSystemMenu(hWnd, false);
            if (fSeparatorFirst) NativeMethods.AppendMenu(hMenu, MF_SEPARATOR, 0, string.Empty);
            NativeMethods.AppendMenu(hMenu, MF_STRING, intId, strText);
        }

        /// <summary>True if m is WM_SYSCOMMAND for the item intId.</summary>
        public static bool ItemClicked(Message m, int intId)
        {
            return m.Msg == WM_SYSCOMMAND && (int)m.WParam == intId;
        }
    }

    /// <summary>Registers the gateway as a Windows service (sc.exe). There is no service manager under Mono.</summary>
    public static class CServiceInstaller
    {
        public static void InstallService(string strExePath, string strServiceName, string strDisplayName, string strDescription, string[] arrDependencies)
        {
            string strDepend = arrDependencies == null || arrDependencies.Length == 0 ? string.Empty
                : " depend= \"" + string.Join("/", arrDependencies) + "\"";
            RunSc(string.Format("create \"{0}\" binPath= \"\\\"{1}\\\"\" start= auto DisplayName= \"{2}\"{3}",
                strServiceName, strExePath, strDisplayName, strDepend));
            if (!string.IsNullOrEmpty(strDescription))
                RunSc(string.Format("description \"{0}\" \"{1}\"", strServiceName, strDescription));
        }

        public static void UnInstallService(string strServiceName)
        {
            RunSc(string.Format("delete \"{0}\"", strServiceName));
        }

        /// <summary>Whether the service's registry key exists; null if the registry cannot be read.</summary>
        public static bool? ServiceKeyFound(string strServiceName)
        {
            try
            {
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Services\" + strServiceName))
                    return key != null;
            }
            catch (Exception)
            {
                return null;
            }
        }

        private static void RunSc(string strArgs)
        {
            if (!CUtil.IsWindows)
                throw new PlatformNotSupportedException("Services are installed through the Windows service manager; on this system run the service with mono-service.");
            var psi = new ProcessStartInfo("sc.exe", strArgs) { UseShellExecute = false, CreateNoWindow = true, RedirectStandardOutput = true };
            using (Process p = Process.Start(psi))
            {
                string strOut = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new InvalidOperationException(strOut.Trim());
            }
        }
    }

    internal static class NativeMethods
    {
        [DllImport("kernel32", CharSet = CharSet.Auto)]
        internal static extern int GetShortPathName(string lpszLongPath, StringBuilder lpszShortPath, int cchBuffer);

        [DllImport("user32", CharSet = CharSet.Auto)]
        internal static extern int RegisterWindowMessage(string lpString);

        [DllImport("user32")]
        internal static extern bool PostMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

        [DllImport("user32")]
        internal static extern IntPtr GetSystemMenu(IntPtr hWnd, bool bRevert);

        [DllImport("user32", CharSet = CharSet.Auto)]
        internal static extern bool AppendMenu(IntPtr hMenu, int uFlags, int uIDNewItem, string lpNewItem);

        [DllImport("user32", CharSet = CharSet.Auto)]
        internal static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, string lParam);
    }
}
