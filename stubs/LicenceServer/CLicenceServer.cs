// STAND-IN for the vendor's licence server, which cannot be had here. It is not the real
// service and never hands out a key: every order is refused. GenUtilB.CLicensePmg.EinbauZumAusprob
// sends its trial-key orders here.
using System;

namespace LicenceServer
{
    public class CLicenceServer
    {
        /// <summary>Order of a trial key for strProduct (intOrderParm as the caller passes it); always refused, with the reason in strReply.</summary>
        public bool OrderTrialKey(string strProduct, int intOrderParm, string strMachine, out string strReply)
        {
            strReply = string.Format("The licence server refused the trial order for {0} on {1}: "
                + "this installation has no connection to the vendor's licence service.", strProduct, strMachine);
            return false;
        }
    }
}
