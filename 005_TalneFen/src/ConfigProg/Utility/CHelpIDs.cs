/*
 * Gathers named integer constants in one class with no state and no methods, so callers refer to
 * each value by its name. Each value here is distinct, but the declaration order does not follow
 * the numeric order, so a new entry must be checked against the whole list for an unused value.
 */
namespace ConfigProg.Utility
{
  /// <summary>
  /// Only const members are declared, so the class is never instantiated for its values; they are
  /// read as CHelpIDs.Name.
  /// </summary>
  public class CHelpIDs
  {
    /// <summary>
    /// Being const, every value is copied into the code that uses it at build time, so changing a
    /// number takes effect in another assembly only after that assembly is rebuilt.
    /// </summary>
    public const int Hlp_LOGGING_OPTIONS = 330 ;
    public const int Hlp_SETUP_GENERAL = 20 ;
    public const int Hlp_SUMMARY = 10 ;
    public const int Hlp_EXCHANGE_SERVER_DETAILS = 380 ;
    public const int Hlp_Scheduling = 370 ;
    public const int Hlp_Scenarios = 400 ;
    public const int Hlp_OUTGOING = 410 ;
    public const int Hlp_MAILBOXES = 430 ;
    public const int Hlp_Configure_Dialup = 30 ;
    public const int Hlp_ConfigureExchangeServer = 530 ;
    public const int Hlp_Running_BribeVio_As_Service = 550 ;
    public const int Hlp_Remote_Control = 560 ;
    public const int Hlp_POP_accounts = 570 ;
    public const int Hlp_USER_LICENSE = 580 ;
    public const int Hlp_License_Agreement = 600 ;
    public const int Hlp_General_Smtp_Server = 610 ;
    public const int Hlp_RecipientFile = 620 ;
    public const int Hlp_SmtpMTA = 630 ;
    public const int Hlp_LinkToOtherSMTP = 650 ;
    public const int Hlp_LinkToDomino = 640 ;
    /// <summary>
    /// From here the values run mostly in steps of one from 700, with a few entries of the sequence
    /// placed out of order further down.
    /// </summary>
    public const int Hlp_Routing_Information = 700 ;
    public const int Hlp_Communication_Task = 710 ;
    public const int Hlp_Incoming_Mail = 711 ;
    public const int Hlp_Message_Routing = 712 ;
    public const int Hlp_Smtp_Port_Exchange = 713 ;
    public const int Hlp_AddressValidation = 714 ;
    public const int Hlp_Recipient_LogMessage = 715 ;
    public const int Hlp_Smtp_Port_Domino = 716 ;
    public const int Hlp_ConfigProgram_Shortcut = 717 ;
    public const int Hlp_Domino_LDAP = 718 ;
    public const int Hlp_ExchangeServer_LDAP = 719 ;
    public const int Hlp_GenericSMTP_LDAP = 720 ;
    public const int Hlp_HumanReadablePart = 721 ;
    public const int Hlp_CommunicationDiagnostic = 722 ;
    public const int Hlp_Pop3Account_RoutingHeader = 723 ;
    public const int Hlp_DominoR5_Prepare = 724 ;
    public const int Hlp_DominoR5_Config = 725 ;
    public const int Hlp_DominoR5_LDAP = 726 ;
    public const int Hlp_Smtp_Port_DominoR5 = 727 ;
    /// <summary>
    /// 729, 731 and then 730 follow each other here, so reading the list top to bottom does not
    /// show the values in sequence.
    /// </summary>
    public const int Hlp_Outbound_Queue_Management = 729 ;
    public const int HLP_Content_Checking = 731 ;
    public const int Hlp_AccountsInSeparateFile = 730 ;
    public const int Hlp_Exch2k = 732 ;
    public const int Hlp_Exch2k_Config = 733;
    public const int Hlp_Exch2k_Ldap = 734;
    public const int Hlp_SMTP_Port_Exch2k = 735;
    public const int Hlp_Disclaimer = 736;
    public const int Hlp_Templates = 737;
    public const int Hlp_Sched_FreezeBig = 738;
    public const int Hlp_View_Messages_on_POP3_Account = 739;
    public const int How_UseKeyboard = 740;
    public const int Hlp_OutQManagementProg = 741;
    public const int Files_Installed_by_Setup = 742;
    public const int Add_Recipient_Entries = 743;
    public const int Hlp_TryRouting = 744;
    public const int Hlp_NotificationsBackToSender = 745;
    public const int Hlp_SpamAssassin = 746;
    public const int Hlp_IncomingUnroutable = 747;
    public const int Hlp_Outgoing_UseEsmtp = 748;
    public const int Hlp_Session_Log_Msg = 749;
    public const int Hlp_VCheck = 750;
    public const int Hlp_ExcludeTempFolder = 751;
    public const int Hlp_VCheck_Try = 752;
    public const int Hlp_RoutingHeaderOnlyAlso = 753;
    public const int Hlp_VCheck_WhatToDo = 754;
    public const int TemplateNotificationInterceptBounce = 755;
    public const int TemplateNotificationLeftOrg = 756;
    public const int Hlp_TemplateUnknownInDomain = 757;
    /// <summary>
    /// 728 is declared here, between 757 and 758, rather than beside 727 and 729.
    /// </summary>
    public const int Rewrite_Human_Readable_Names = 728;
    public const int Outgoing_make_unique_tag =  758;
    /// <summary>
    /// A separate block starts at 800, leaving 759 to 799 unused by any constant in this class.
    /// </summary>
    public const int Hlp_Exch2k7_Config = 800;
    public const int Hlp_Exch2k7 = 801;
    public const int Hlp_Exch2k7_Ldap = 802;
    public const int Hlp_SMTP_Port_Exch2k7 = 803;
    public const int Hlp_Pop3MultiTask = 804;
    public const int Hlp_SmtpRelays = 805;

  }
}
