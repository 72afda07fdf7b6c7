using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

using GenUtilC;
using RenroLin;

namespace TalneFen
{
  /// <summary>
  /// One POP3 mailbox that the service downloads: one line of the POP3 account file (CPop3Accounts).
  /// </summary>
  public class CPop3Account
  {
    public const string FILE_LeftCompany = "PmgLeftCompany.txt";

    public CPop3Account()
    {
      PPop3Server = string.Empty;
      PPop3UserName = string.Empty;
      PPop3Password = string.Empty;
      PstrComment = string.Empty;
      PSave2FolderPath2Save2 = string.Empty;
      PSubFolder = string.Empty;
      PSpamAssassinParms = string.Empty;
      PstrEnvelopeInfoHeader = string.Empty;
      PintPop3Port = 110;
      PfTopSupported = true;
    }

    public string PPop3Server { get; set; }
    public int PintPop3Port { get; set; }
    public string PPop3UserName { get; set; }
    public string PPop3Password { get; set; }
    public C_SmtpClient.SSLOption PSslOption { get; set; }
    public string PstrComment { get; set; }
    /// <summary>
    /// Identifies the account in the recipient file and the logs: user@server.
    /// </summary>
    public string PstrKey { get { return PPop3UserName + "@" + PPop3Server; } }
    public string PstrLabel { get { return string.IsNullOrEmpty(PstrComment) ? PstrKey : PstrComment + " (" + PstrKey + ")"; } }
    public string PDisplayName { get { return PstrLabel; } }
    public bool PfDisable { get; set; }
    public bool PNoWarn { get; set; }
    public bool PfTopSupported { get; set; }
    public bool PIsBritishTelecom { get; set; }
    public int PintIncomingSizeLimit_kB { get; set; }
    public int PintDaysBeforeDeleteMsg { get; set; }
    public bool PSave2Folder { get; set; }
    public string PSave2FolderPath2Save2 { get; set; }
    public string PSubFolder { get; set; }
    public int PDelAfterHours { get; set; }
    /// <summary>
    /// Virus check of this account when the check is per account: null = not set.
    /// </summary>
    public bool? PVcheck { get; set; }
    public bool PVcheckAlwaysDelete { get; set; }
    public string PSpamAssassinParms { get; set; }
    public string PstrEnvelopeInfoHeader { get; set; }
    public bool PfEnvelopeHeaderKW { get; set; }
    public bool PfEnvelopeHeaderExclusive { get; set; }
    public bool PfUnknownInDomainSendBounceMsg { get; set; }
    public bool PfUnknownInDomainSendBounceMsgOnly { get; set; }
    public bool PfLeftCompanyBounce { get; set; }
    public bool PfLeftCompanyBounceOnly { get; set; }
    public bool PfTooBigSendBounceMsg { get; set; }
    /// <summary>
    /// True when no recipient takes the messages that cannot be routed, so they stay on the server.
    /// </summary>
    public bool PfLeaveUnroutableOnServer { get; set; }

    /// <summary>
    /// Routing criteria of the recipients of this account: lower-case criterion and its recipient
    /// ("*" = every message). Built by M_MakeRoutingAtomList.
    /// </summary>
    public List<KeyValuePair<string, CRecipient>> ParrRoutingCrit { get; private set; }
    /// <summary>
    /// Addresses of people who left the organisation (lower case), from M_GetLeftCompanyList.
    /// </summary>
    public List<string> PLeftCompany { get; private set; }

    public void M_MakeRoutingAtomList(CRecipients oRecipients)
    {
      List<KeyValuePair<string, CRecipient>> lst = new List<KeyValuePair<string, CRecipient>>();
      foreach (CRecipient oRecip in RelatedRecipients(oRecipients))
      {
        bool fAll, fLoginTag;
        List<string> lstRouting, lstOther;
        oRecip.MDispatchRoutingInfo(out fAll, out lstRouting, out lstOther, out fLoginTag);
        if (fAll) lst.Add(new KeyValuePair<string, CRecipient>("*", oRecip));
        lstRouting.ForEach(s => lst.Add(new KeyValuePair<string, CRecipient>(s.ToLowerInvariant(), oRecip)));
        lstOther.ForEach(s => lst.Add(new KeyValuePair<string, CRecipient>(s.ToLowerInvariant(), oRecip)));
        if (!string.IsNullOrEmpty(oRecip.PSmtpAddress)) lst.Add(new KeyValuePair<string, CRecipient>(oRecip.PSmtpAddress.ToLowerInvariant(), oRecip));
      }
      ParrRoutingCrit = lst;
    }

    /// <summary>
    /// Reads the left-the-organisation list (one address a line) from the config folder; no file = empty list.
    /// </summary>
    public bool M_GetLeftCompanyList(CConfig oConfig, out string strErrMsg)
    {
      strErrMsg = string.Empty;
      PLeftCompany = new List<string>();
      string strFile = Path.Combine(oConfig.PConfigFolder, FILE_LeftCompany);
      try
      {
        if (File.Exists(strFile))
        {
          foreach (string strLine in File.ReadAllLines(strFile))
          {
            if (strLine.Trim().Length > 0) PLeftCompany.Add(strLine.Trim().ToLowerInvariant());
          }
        }
        return true;
      }
      catch (Exception ex)
      {
        strErrMsg = ex.Message;
        return false;
      }
    }

    public List<CRecipient> RelatedRecipients(CRecipients oRecipients)
    {
      return oRecipients == null ? new List<CRecipient>() : oRecipients.PList.FindAll(r => r.PPop3Account == this);
    }

    public List<string> MGetUnroutableDest(CRecipients oRecipients)
    {
      return RelatedRecipients(oRecipients).FindAll(r => r.PSendUnroutable).ConvertAll(r => r.PSmtpAddress);
    }

    public bool MHasAtLeastOneRecipient(CRecipients oRecipients)
    {
      return RelatedRecipients(oRecipients).Count > 0;
    }

    /// <summary>
    /// Number of recipients of this account; intNexp = those that may not send outgoing mail,
    /// fDirectSendRecipient = one of them may send outgoing mail.
    /// </summary>
    public int MGetNumberOfRelatedRecipients(CRecipients oRecipients, out int intNexp, out bool fDirectSendRecipient)
    {
      List<CRecipient> lst = RelatedRecipients(oRecipients);
      intNexp = lst.FindAll(r => r.PMaxMessageSize < 0).Count;
      fDirectSendRecipient = lst.Count > intNexp;
      return lst.Count;
    }

    public int MGetNumberOfRelatedRules(CRules oRules, out string strRules)
    {
      List<CRule> lst = oRules == null ? new List<CRule>() : oRules.PList.FindAll(r => r.PPop3Account == this);
      strRules = string.Join(", ", lst.ConvertAll(r => r.PstrDisplayname).ToArray());
      return lst.Count;
    }
  }

  /// <summary>
  /// Sorts POP3 accounts for the account grid.
  /// </summary>
  public class Pop3AccountSorter : IComparer<CPop3Account>
  {
    public enum SortField { eServer, eUserName, eComment }

    private SortField menuField;
    private SortOrder menuOrder;

    public Pop3AccountSorter(SortField enuField, SortOrder enuOrder)
    {
      menuField = enuField;
      menuOrder = enuOrder;
    }

    public int Compare(CPop3Account x, CPop3Account y)
    {
      int intRet;
      switch (menuField)
      {
        case SortField.eServer: intRet = string.Compare(x.PPop3Server, y.PPop3Server, StringComparison.CurrentCultureIgnoreCase); break;
        case SortField.eUserName: intRet = string.Compare(x.PPop3UserName, y.PPop3UserName, StringComparison.CurrentCultureIgnoreCase); break;
        default: intRet = string.Compare(x.PstrComment, y.PstrComment, StringComparison.CurrentCultureIgnoreCase); break;
      }
      return menuOrder == SortOrder.Descending ? -intRet : intRet;
    }
  }
}
