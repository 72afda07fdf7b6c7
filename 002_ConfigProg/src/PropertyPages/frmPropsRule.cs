// TODO issue 9/10: page not written yet
using System.Windows.Forms;
using TalneFen;

namespace ConfigProg.PropertyPages
{
    public class frmPropsRule : Form
    {
        public frmPropsRule(CRule oRule, CPmgConfig oPmgConfig) { PRule = oRule; }
        public CRule PRule { get; private set; }
    }
}
