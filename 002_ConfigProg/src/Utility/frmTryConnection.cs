// TODO issue 9/10: page not written yet
using System.Windows.Forms;
using RenroLin;
using TalneFen;

namespace ConfigProg.Utility
{
    public class frmTryConnection : Form
    {
        public frmTryConnection(Form frmOwner) { }
        public void MCheckStmpConnection(string strHelo, string strServer, int intPort, C_SmtpClient.SSLOption enumSsl, bool fAuth,
            string strUser, string strPwd, COptions oOptions, bool f, string str) { }
        public void MCheckPop3Connection(string strServer, C_SmtpClient.SSLOption enumSsl, int intPort, string strUser, string strPwd,
            COptions oOptions, bool f) { }
        public void MSendTestMessage(COptions oOptions, string strServer, int intPort, C_SmtpClient.SSLOption enumSsl, string strUser,
            string strPwd, object enumSmtpAuth, string strTo) { }
        public void MSendFile(COptions oOptions, string strServer, int intPort, C_SmtpClient.SSLOption enumSsl, string strUser,
            string strPwd, object enumSmtpAuth, string strTo, string strFile) { }
    }
}
