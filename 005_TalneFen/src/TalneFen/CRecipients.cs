using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

namespace TalneFen
{
  /// <summary>
  /// The internal mailboxes (recipients) to which the messages of the POP3 accounts are routed:
  /// one tab-separated line per recipient in PmgRecipients.csv in the config folder.
  /// </summary>
  public class CRecipients
  {
    public const string CSVFILE_Recipients = "PmgRecipients.csv";
    private const int FIELDS_Mandatory = 3;

    private CConfig moConfig;
    private CPop3Accounts moPop3Accounts;

    public CRecipients(CConfig oConfig, CPop3Accounts oPop3Accounts)
    {
      moConfig = oConfig;
      moPop3Accounts = oPop3Accounts;
      PList = new List<CRecipient>();
    }

    public List<CRecipient> PList { get; private set; }
    public bool PListEmpty { get { return PList.Count == 0; } }
    public string PSaveCSVErrMsg { get; private set; }
    public string PFileName { get { return Path.Combine(moConfig.PConfigFolder, CSVFILE_Recipients); } }

    /// <summary>
    /// Nothing is cached beside the list, which MFromFile reloads.
    /// </summary>
    public void MRefresh()
    {
    }

    /// <summary>
    /// Loads the list from the file (fFromFile false keeps the list); the POP3 account of a line is
    /// found by its key. A missing file is an empty list.
    /// </summary>
    public CConfig.FILEACCESSRESULT MFromFile(bool fFromFile, ref string strErrMsg)
    {
      if (!fFromFile)
      {
        return CConfig.FILEACCESSRESULT.OK;
      }
      List<CRecipient> lst = new List<CRecipient>();
      bool fAllRead;
      CConfig.FILEACCESSRESULT enuRet = CCsvFile.Read(moConfig, PFileName, FIELDS_Mandatory, "Recipients", ref strErrMsg, out fAllRead, f =>
      {
        CRecipient o = new CRecipient(moConfig);
        o.PSmtpAddress = f[0];
        o.PPop3Account = moPop3Accounts == null ? null : moPop3Accounts.PList.Find(a => string.Equals(a.PstrKey, f[1], StringComparison.OrdinalIgnoreCase));
        o.PRoutingInfo = f[2];
        o.PDontDelete = CCsvFile.Bool(f, 3);
        o.PSendUnroutable = CCsvFile.Bool(f, 4);
        o.PSendLogMessage = CCsvFile.Bool(f, 5);
        o.PMaxMessageSize = CCsvFile.Int(f, 6);
        lst.Add(o);
      });
      if (enuRet == CConfig.FILEACCESSRESULT.OK)
      {
        PList.Clear();
        PList.AddRange(lst);
        moConfig.PfNotAllRecipients = !fAllRead;
      }
      return enuRet;
    }

    public bool MToFile()
    {
      List<string[]> lstLines = PList.ConvertAll(o => new[] {
        o.PSmtpAddress, o.PPop3Account == null ? string.Empty : o.PPop3Account.PstrKey, o.PRoutingInfo,
        CConfig.BoolToString(o.PDontDelete), CConfig.BoolToString(o.PSendUnroutable), CConfig.BoolToString(o.PSendLogMessage), o.PMaxMessageSize.ToString() });
      string strMsg;
      bool fOk = CCsvFile.Write(PFileName, "Recipients: SMTP address, POP3 account, routing info, flags, maximum message size (tab-separated)", lstLines, out strMsg);
      PSaveCSVErrMsg = strMsg;
      return fOk;
    }

    /// <summary>
    /// Called when the configuration program ends: the file is not held open between reads.
    /// </summary>
    public void MTerminate()
    {
    }

    public void MSetPop3AccountRefToNull(CPop3Account oPop3Account)
    {
      PList.ForEach(r => { if (r.PPop3Account == oPop3Account) r.PPop3Account = null; });
    }

    /// <summary>
    /// Addresses of the recipients who receive the session log message.
    /// </summary>
    public List<string> MGetRecips4SessionLog()
    {
      List<string> lst = new List<string>();
      PList.ForEach(r => { if (r.PSendLogMessage && !lst.Exists(s => string.Equals(s, r.PSmtpAddress, StringComparison.OrdinalIgnoreCase))) lst.Add(r.PSmtpAddress); });
      return lst;
    }
  }

  public class CRecipient
  {
    public const string ROUTING_AllMessages = "*";

    private CConfig moConfig;

    public CRecipient(CConfig oConfig)
    {
      moConfig = oConfig;
      PSmtpAddress = string.Empty;
      PRoutingInfo = string.Empty;
    }

    public string PSmtpAddress { get; set; }
    public CPop3Account PPop3Account { get; set; }
    /// <summary>
    /// Criteria separated by ';': "*" takes every message of the account, words without '@' are
    /// keywords looked for in the addressees, addresses are further SMTP addresses of this
    /// recipient; COutgoing.TAG_SMTPLOGIN (also glued to the last entry) marks SMTP login.
    /// </summary>
    public string PRoutingInfo { get; set; }
    public bool PDontDelete { get; set; }
    public bool PSendUnroutable { get; set; }
    public bool PSendLogMessage { get; set; }
    /// <summary>
    /// Size limit of outgoing messages: -1 = may not send, 0 = default limit.
    /// </summary>
    public int PMaxMessageSize { get; set; }

    public string PPop3Server { get { return PPop3Account == null ? string.Empty : PPop3Account.PPop3Server; } }
    public string PPop3UserName { get { return PPop3Account == null ? string.Empty : PPop3Account.PPop3UserName; } }
    public string PRoutingCritToString
    {
      get
      {
        bool fAll, fTag;
        List<string> lstRouting, lstOther;
        MDispatchRoutingInfo(out fAll, out lstRouting, out lstOther, out fTag);
        if (fAll) lstRouting.Insert(0, ROUTING_AllMessages);
        return string.Join("; ", lstRouting.ToArray());
      }
    }

    public void MDispatchRoutingInfo(out bool fAllMessages, out List<string> listRoutingInfo, out List<string> listOtherSmtpAddr, out bool fSmtpLoginTag)
    {
      fAllMessages = false;
      fSmtpLoginTag = false;
      listRoutingInfo = new List<string>();
      listOtherSmtpAddr = new List<string>();
      foreach (string strEntry in (PRoutingInfo ?? string.Empty).Split(CConfig.SEP_List))
      {
        string strItem = strEntry.Trim();
        if (strItem.EndsWith(COutgoing.TAG_SMTPLOGIN, StringComparison.OrdinalIgnoreCase))
        {
          fSmtpLoginTag = true;
          strItem = strItem.Substring(0, strItem.Length - COutgoing.TAG_SMTPLOGIN.Length).Trim();
        }
        if (strItem.Length == 0) continue;
        if (strItem == ROUTING_AllMessages)
        {
          fAllMessages = true;
        }
        else if (strItem.IndexOf('@') < 0)
        {
          listRoutingInfo.Add(strItem);
        }
        else if (!string.Equals(strItem, PSmtpAddress, StringComparison.OrdinalIgnoreCase))
        {
          listOtherSmtpAddr.Add(strItem);
        }
      }
    }

    public int MGetNumberOfRelatedRules(CRules oRules, ref string strRules)
    {
      List<CRule> lst = oRules == null ? new List<CRule>() : oRules.PList.FindAll(r => r.PDest1 == this || r.PDest2 == this);
      strRules = string.Join(", ", lst.ConvertAll(r => r.PstrDisplayname).ToArray());
      return lst.Count;
    }
  }

  /// <summary>
  /// Sorts recipients for the recipient grid.
  /// </summary>
  public class RecipSorter : IComparer<CRecipient>
  {
    public enum SortField { SmtpAddress, Pop3Server, Pop3UserName, RoutingCrit }

    private SortField menuField;
    private SortOrder menuOrder;

    public RecipSorter(SortField enuField, SortOrder enuOrder)
    {
      menuField = enuField;
      menuOrder = enuOrder;
    }

    public int Compare(CRecipient x, CRecipient y)
    {
      int intRet;
      switch (menuField)
      {
        case SortField.Pop3Server: intRet = string.Compare(x.PPop3Server, y.PPop3Server, StringComparison.CurrentCultureIgnoreCase); break;
        case SortField.Pop3UserName: intRet = string.Compare(x.PPop3UserName, y.PPop3UserName, StringComparison.CurrentCultureIgnoreCase); break;
        case SortField.RoutingCrit: intRet = string.Compare(x.PRoutingCritToString, y.PRoutingCritToString, StringComparison.CurrentCultureIgnoreCase); break;
        default: intRet = string.Compare(x.PSmtpAddress, y.PSmtpAddress, StringComparison.CurrentCultureIgnoreCase); break;
      }
      return menuOrder == SortOrder.Descending ? -intRet : intRet;
    }
  }
}
