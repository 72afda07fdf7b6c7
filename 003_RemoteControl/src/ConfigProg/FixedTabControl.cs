/*
 * A TabControl that passes its native handle to uxtheme's SetWindowTheme as soon as the handle is
 * created, before the base handling runs.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace ConfigProg
{
    public class FixedTabControl : TabControl
    {
        [DllImport("uxtheme.dll", CharSet = CharSet.Unicode)]
        static extern int SetWindowTheme(IntPtr hWnd, String appname, String idlist);

        protected override void OnHandleCreated(EventArgs e)
        {
            SetWindowTheme(Handle, "", "");
            base.OnHandleCreated(e);
        }
    }
}
