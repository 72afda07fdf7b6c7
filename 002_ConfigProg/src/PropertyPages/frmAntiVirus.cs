// TODO issue 9/10: page not written yet
using System.Windows.Forms;

namespace ConfigProg.PropertyPages
{
    public class frmAntiVirus : Form
    {
        public frmAntiVirus(CPmgConfig oPmgConfig) { }
    }
}
