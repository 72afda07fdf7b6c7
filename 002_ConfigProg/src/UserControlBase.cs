using System.Windows.Forms;

namespace ConfigProg
{
    /// <summary>
    /// Base of the user controls that wrap one input box (uctlPassword, uctlSizelimit):
    /// SnapLineControl names the inner control whose text line the control lines up with.
    /// </summary>
    public class UserControlBase : UserControl
    {
        protected virtual Control SnapLineControl
        {
            get { return null; }
        }
    }
}
