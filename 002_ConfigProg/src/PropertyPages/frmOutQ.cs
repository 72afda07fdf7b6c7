// TODO issue 12: window not written yet
using System.Windows.Forms;
using TalneFen;

namespace ConfigProg.PropertyPages
{
    public class frmOutQ : Form
    {
        public frmOutQ(COutgoing oOutgoing, CConfig oConfig, bool fForceSave) { }
    }
}
