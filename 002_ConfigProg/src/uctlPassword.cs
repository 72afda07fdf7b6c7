/*
 * Wraps a password box with a button that shows the typed text only while the button is held by
 * mouse or key. It also passes the inner box's TextChanged on to subscribers of Text_Changed.
 */
using System;
using System.Windows.Forms;

namespace ConfigProg
{
    public partial class uctlPassword : UserControlBase
    {
        public event System.EventHandler Text_Changed;
        public uctlPassword()
        {
            InitializeComponent();
        }
        
        private void cmdShow_MouseDown(object sender, MouseEventArgs e)
        {
            // A PasswordChar of '\0' makes the box show its text plainly.
            txtPassword.PasswordChar = '\0';
        }

        private void cmdShow_MouseUp(object sender, MouseEventArgs e)
        {
            txtPassword.PasswordChar = '*';
        }

        private void RaiseTextChanged(object sender, EventArgs e)
        {
            if (Text_Changed != null)
                Text_Changed(sender, e);                    
        }
        
        private void cmdShow_KeyDown(object sender, KeyEventArgs e)
        {
            // Key presses with Alt, Ctrl or Shift do not reveal the text, but KeyUp hides it for
            // any key.
            if (!e.Alt && !e.Control && !e.Shift)
            {
                cmdShow_MouseDown(null, null);
            }
        }

        private void cmdShow_KeyUp(object sender, KeyEventArgs e)
        {
            cmdShow_MouseUp(null, null);
        }    
    }
}
