// TODO issue 9/10: page not written yet
using System;
using RenroLin;

namespace ConfigProg
{
    public class uctlOutgoing : uctlConfig
    {
        public uctlOutgoing(CPmgConfig oPmgConfig) { }
        public event EventHandler SettingsChanged;
        public override void M_DisplayConfig() { }
        public override bool M_Commit(out bool fIntterListDirty, out bool fStayInForm) { fIntterListDirty = fStayInForm = false; return false; }

        public class CCurrentParms
        {
            public string P_strHelo, P_strSendTo;
            public int P_SmtpPort;
            public C_SmtpClient.SSLOption P_SslOption;
        }
    }
}
