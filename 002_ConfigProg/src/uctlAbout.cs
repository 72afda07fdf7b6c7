// TODO issue 9/10: page not written yet
using System;

namespace ConfigProg
{
    public class uctlAbout : uctlConfig
    {
        public uctlAbout(CPmgConfig oPmgConfig) { }
        public event EventHandler SettingsChanged;
        public override void M_DisplayConfig() { }
        public override bool M_Commit(out bool fIntterListDirty) { fIntterListDirty = false; return false; }
    }
}
