namespace Pmg.Service.Properties {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Pmg.Service.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static string GEN_All {
            get {
                return ResourceManager.GetString("GEN_All", resourceCulture);
            }
        }
        
        internal static string GEN_AlreadyDoneToday {
            get {
                return ResourceManager.GetString("GEN_AlreadyDoneToday", resourceCulture);
            }
        }
        
        internal static string GEN_Config_Init {
            get {
                return ResourceManager.GetString("GEN_Config_Init", resourceCulture);
            }
        }
        
        internal static string GEN_Config_Read {
            get {
                return ResourceManager.GetString("GEN_Config_Read", resourceCulture);
            }
        }
        
        internal static string GEN_Config_Update {
            get {
                return ResourceManager.GetString("GEN_Config_Update", resourceCulture);
            }
        }
        
        internal static string GEN_Day {
            get {
                return ResourceManager.GetString("GEN_Day", resourceCulture);
            }
        }
        
        internal static string GEN_Days {
            get {
                return ResourceManager.GetString("GEN_Days", resourceCulture);
            }
        }
        
        internal static string GEN_Debug {
            get {
                return ResourceManager.GetString("GEN_Debug", resourceCulture);
            }
        }
        
        internal static string GEN_Default {
            get {
                return ResourceManager.GetString("GEN_Default", resourceCulture);
            }
        }
        
        internal static string GEN_Done {
            get {
                return ResourceManager.GetString("GEN_Done", resourceCulture);
            }
        }
        
        internal static string GEN_Error {
            get {
                return ResourceManager.GetString("GEN_Error", resourceCulture);
            }
        }
        
        internal static string GEN_Failed {
            get {
                return ResourceManager.GetString("GEN_Failed", resourceCulture);
            }
        }
        
        internal static string GEN_No {
            get {
                return ResourceManager.GetString("GEN_No", resourceCulture);
            }
        }
        
        internal static string GEN_NotAvailable {
            get {
                return ResourceManager.GetString("GEN_NotAvailable", resourceCulture);
            }
        }
        
        internal static string GEN_ServerResponse {
            get {
                return ResourceManager.GetString("GEN_ServerResponse", resourceCulture);
            }
        }
        
        internal static string GEN_Some {
            get {
                return ResourceManager.GetString("GEN_Some", resourceCulture);
            }
        }
        
        internal static string GEN_Success {
            get {
                return ResourceManager.GetString("GEN_Success", resourceCulture);
            }
        }
        
        internal static string GEN_UnexpectedErr {
            get {
                return ResourceManager.GetString("GEN_UnexpectedErr", resourceCulture);
            }
        }
        
        internal static string GEN_Unknown {
            get {
                return ResourceManager.GetString("GEN_Unknown", resourceCulture);
            }
        }
        
        internal static string GEN_Version {
            get {
                return ResourceManager.GetString("GEN_Version", resourceCulture);
            }
        }
        
        internal static string GEN_Warning {
            get {
                return ResourceManager.GetString("GEN_Warning", resourceCulture);
            }
        }
        
        internal static string LIC_InvalidUpgrade1 {
            get {
                return ResourceManager.GetString("LIC_InvalidUpgrade1", resourceCulture);
            }
        }
        
        internal static string LIC_InvalidUpgrade2 {
            get {
                return ResourceManager.GetString("LIC_InvalidUpgrade2", resourceCulture);
            }
        }
        
        internal static string LIC_InvalidUpgrade3 {
            get {
                return ResourceManager.GetString("LIC_InvalidUpgrade3", resourceCulture);
            }
        }
        
        internal static string OUT_RcptTo {
            get {
                return ResourceManager.GetString("OUT_RcptTo", resourceCulture);
            }
        }
        
        internal static string OUT_RcptTo_More {
            get {
                return ResourceManager.GetString("OUT_RcptTo_More", resourceCulture);
            }
        }
        
        internal static string OUT_Subject {
            get {
                return ResourceManager.GetString("OUT_Subject", resourceCulture);
            }
        }
        
        internal static string OUTDEQ {
            get {
                return ResourceManager.GetString("OUTDEQ", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_Connect_AuthFailed {
            get {
                return ResourceManager.GetString("OUTDEQ_Connect_AuthFailed", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_Connect_AuthSuccessful {
            get {
                return ResourceManager.GetString("OUTDEQ_Connect_AuthSuccessful", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_Connect_Login {
            get {
                return ResourceManager.GetString("OUTDEQ_Connect_Login", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_Connecting {
            get {
                return ResourceManager.GetString("OUTDEQ_Connecting", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_DomainDone {
            get {
                return ResourceManager.GetString("OUTDEQ_DomainDone", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_EmptyMailFromChanged {
            get {
                return ResourceManager.GetString("OUTDEQ_EmptyMailFromChanged", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_Err_Protocol {
            get {
                return ResourceManager.GetString("OUTDEQ_Err_Protocol", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_Err_ServerResponse {
            get {
                return ResourceManager.GetString("OUTDEQ_Err_ServerResponse", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_Err_SizeLimit {
            get {
                return ResourceManager.GetString("OUTDEQ_Err_SizeLimit", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_ErrorConnectingToRelay {
            get {
                return ResourceManager.GetString("OUTDEQ_ErrorConnectingToRelay", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_MailFrom {
            get {
                return ResourceManager.GetString("OUTDEQ_MailFrom", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_MessageSent {
            get {
                return ResourceManager.GetString("OUTDEQ_MessageSent", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_OofAddressRemoved {
            get {
                return ResourceManager.GetString("OUTDEQ_OofAddressRemoved", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_Relay_MsgNotSent {
            get {
                return ResourceManager.GetString("OUTDEQ_Relay_MsgNotSent", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_Relay_SenderNotified {
            get {
                return ResourceManager.GetString("OUTDEQ_Relay_SenderNotified", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_SslNotAllowed {
            get {
                return ResourceManager.GetString("OUTDEQ_SslNotAllowed", resourceCulture);
            }
        }
        
        internal static string OUTDEQ_Status {
            get {
                return ResourceManager.GetString("OUTDEQ_Status", resourceCulture);
            }
        }
        
        internal static string OUTQ {
            get {
                return ResourceManager.GetString("OUTQ", resourceCulture);
            }
        }
        
        internal static string OUTQ_ConnectionAccepted {
            get {
                return ResourceManager.GetString("OUTQ_ConnectionAccepted", resourceCulture);
            }
        }
        
        internal static string OUTQ_ConnectionClosed {
            get {
                return ResourceManager.GetString("OUTQ_ConnectionClosed", resourceCulture);
            }
        }
        
        internal static string OUTQ_DroppedMessage {
            get {
                return ResourceManager.GetString("OUTQ_DroppedMessage", resourceCulture);
            }
        }
        
        internal static string OUTQ_KnownAddressesOnly {
            get {
                return ResourceManager.GetString("OUTQ_KnownAddressesOnly", resourceCulture);
            }
        }
        
        internal static string OUTQ_MailFrom {
            get {
                return ResourceManager.GetString("OUTQ_MailFrom", resourceCulture);
            }
        }
        
        internal static string OUTQ_MailFromRefused {
            get {
                return ResourceManager.GetString("OUTQ_MailFromRefused", resourceCulture);
            }
        }
        
        internal static string OUTQ_MailFromRefused_NoCredentials {
            get {
                return ResourceManager.GetString("OUTQ_MailFromRefused_NoCredentials", resourceCulture);
            }
        }
        
        internal static string OUTQ_MailFromRefused_NotAllowed {
            get {
                return ResourceManager.GetString("OUTQ_MailFromRefused_NotAllowed", resourceCulture);
            }
        }
        
        internal static string OUTQ_MailFromRefused_TooBig {
            get {
                return ResourceManager.GetString("OUTQ_MailFromRefused_TooBig", resourceCulture);
            }
        }
        
        internal static string OUTQ_ReceivedFromUnknown {
            get {
                return ResourceManager.GetString("OUTQ_ReceivedFromUnknown", resourceCulture);
            }
        }
        
        internal static string OUTQM_NoNotificationSenderUnknown {
            get {
                return ResourceManager.GetString("OUTQM_NoNotificationSenderUnknown", resourceCulture);
            }
        }
        
        internal static string OUTQM_Notification {
            get {
                return ResourceManager.GetString("OUTQM_Notification", resourceCulture);
            }
        }
        
        internal static string OUTQM_PutInOutQ {
            get {
                return ResourceManager.GetString("OUTQM_PutInOutQ", resourceCulture);
            }
        }
        
        internal static string OUTQM_QueueFull {
            get {
                return ResourceManager.GetString("OUTQM_QueueFull", resourceCulture);
            }
        }
        
        internal static string OUTQM_RemovedByAdmin {
            get {
                return ResourceManager.GetString("OUTQM_RemovedByAdmin", resourceCulture);
            }
        }
        
        internal static string OUTQM_SmtpErrorNotify {
            get {
                return ResourceManager.GetString("OUTQM_SmtpErrorNotify", resourceCulture);
            }
        }
        
        internal static string OUTQM_StillUndeliveredWarning {
            get {
                return ResourceManager.GetString("OUTQM_StillUndeliveredWarning", resourceCulture);
            }
        }
        
        internal static string OUTQM_ToArchive {
            get {
                return ResourceManager.GetString("OUTQM_ToArchive", resourceCulture);
            }
        }
        
        internal static string OUTQM_TooLongErrorInfo {
            get {
                return ResourceManager.GetString("OUTQM_TooLongErrorInfo", resourceCulture);
            }
        }
        
        internal static string OUTQM_TooLongInQ {
            get {
                return ResourceManager.GetString("OUTQM_TooLongInQ", resourceCulture);
            }
        }
        
        internal static string OUTQM_TooLongReturnToSender {
            get {
                return ResourceManager.GetString("OUTQM_TooLongReturnToSender", resourceCulture);
            }
        }
        
        internal static string POP3_ByRuleIntercept {
            get {
                return ResourceManager.GetString("POP3_ByRuleIntercept", resourceCulture);
            }
        }
        
        internal static string POP3_ByRulePassThrough {
            get {
                return ResourceManager.GetString("POP3_ByRulePassThrough", resourceCulture);
            }
        }
        
        internal static string POP3_ConcurrentNotAllowed {
            get {
                return ResourceManager.GetString("POP3_ConcurrentNotAllowed", resourceCulture);
            }
        }
        
        internal static string POP3_ConnectDoneErr {
            get {
                return ResourceManager.GetString("POP3_ConnectDoneErr", resourceCulture);
            }
        }
        
        internal static string POP3_ConnectDoneM0 {
            get {
                return ResourceManager.GetString("POP3_ConnectDoneM0", resourceCulture);
            }
        }
        
        internal static string POP3_ConnectDoneM1 {
            get {
                return ResourceManager.GetString("POP3_ConnectDoneM1", resourceCulture);
            }
        }
        
        internal static string POP3_Connecting {
            get {
                return ResourceManager.GetString("POP3_Connecting", resourceCulture);
            }
        }
        
        internal static string POP3_ConnectionLost {
            get {
                return ResourceManager.GetString("POP3_ConnectionLost", resourceCulture);
            }
        }
        
        internal static string POP3_Deleted {
            get {
                return ResourceManager.GetString("POP3_Deleted", resourceCulture);
            }
        }
        
        internal static string POP3_DisconnectDoneErr {
            get {
                return ResourceManager.GetString("POP3_DisconnectDoneErr", resourceCulture);
            }
        }
        
        internal static string POP3_Disconnecting {
            get {
                return ResourceManager.GetString("POP3_Disconnecting", resourceCulture);
            }
        }
        
        internal static string POP3_EmptyReturnPath {
            get {
                return ResourceManager.GetString("POP3_EmptyReturnPath", resourceCulture);
            }
        }
        
        internal static string POP3_ErrHeaderDownload {
            get {
                return ResourceManager.GetString("POP3_ErrHeaderDownload", resourceCulture);
            }
        }
        
        internal static string POP3_ForceTermination {
            get {
                return ResourceManager.GetString("POP3_ForceTermination", resourceCulture);
            }
        }
        
        internal static string POP3_GoToNexeMsg {
            get {
                return ResourceManager.GetString("POP3_GoToNexeMsg", resourceCulture);
            }
        }
        
        internal static string POP3_GoToNextAccount {
            get {
                return ResourceManager.GetString("POP3_GoToNextAccount", resourceCulture);
            }
        }
        
        internal static string POP3_Headers_For {
            get {
                return ResourceManager.GetString("POP3_Headers_For", resourceCulture);
            }
        }
        
        internal static string POP3_Headers_RetrieveTooBig {
            get {
                return ResourceManager.GetString("POP3_Headers_RetrieveTooBig", resourceCulture);
            }
        }
        
        internal static string POP3_Headers_Retrieving {
            get {
                return ResourceManager.GetString("POP3_Headers_Retrieving", resourceCulture);
            }
        }
        
        internal static string POP3_Headers_TooBigNoNotification {
            get {
                return ResourceManager.GetString("POP3_Headers_TooBigNoNotification", resourceCulture);
            }
        }
        
        internal static string POP3_LeftOnServer {
            get {
                return ResourceManager.GetString("POP3_LeftOnServer", resourceCulture);
            }
        }
        
        internal static string POP3_Msg_Attachments {
            get {
                return ResourceManager.GetString("POP3_Msg_Attachments", resourceCulture);
            }
        }
        
        internal static string POP3_Msg_SendersIP {
            get {
                return ResourceManager.GetString("POP3_Msg_SendersIP", resourceCulture);
            }
        }
        
        internal static string POP3_NotDwn_AlreadyDone {
            get {
                return ResourceManager.GetString("POP3_NotDwn_AlreadyDone", resourceCulture);
            }
        }
        
        internal static string POP3_NotDwn_DoneOn {
            get {
                return ResourceManager.GetString("POP3_NotDwn_DoneOn", resourceCulture);
            }
        }
        
        internal static string POP3_NotDwn_Downloaded {
            get {
                return ResourceManager.GetString("POP3_NotDwn_Downloaded", resourceCulture);
            }
        }
        
        internal static string POP3_NotDwn_Forwarded {
            get {
                return ResourceManager.GetString("POP3_NotDwn_Forwarded", resourceCulture);
            }
        }
        
        internal static string POP3_NotDwn_Item {
            get {
                return ResourceManager.GetString("POP3_NotDwn_Item", resourceCulture);
            }
        }
        
        internal static string POP3_NotDwn_Items {
            get {
                return ResourceManager.GetString("POP3_NotDwn_Items", resourceCulture);
            }
        }
        
        internal static string POP3_NotDwn_OrBefore {
            get {
                return ResourceManager.GetString("POP3_NotDwn_OrBefore", resourceCulture);
            }
        }
        
        internal static string POP3_NotDwn_OrEarlier {
            get {
                return ResourceManager.GetString("POP3_NotDwn_OrEarlier", resourceCulture);
            }
        }
        
        internal static string POP3_NotDwn_TooBigNotificationNotSent {
            get {
                return ResourceManager.GetString("POP3_NotDwn_TooBigNotificationNotSent", resourceCulture);
            }
        }
        
        internal static string POP3_NotDwn_WillBeDeleted {
            get {
                return ResourceManager.GetString("POP3_NotDwn_WillBeDeleted", resourceCulture);
            }
        }
        
        internal static string POP3_NotDwn_WillBeDeletedSoon {
            get {
                return ResourceManager.GetString("POP3_NotDwn_WillBeDeletedSoon", resourceCulture);
            }
        }
        
        internal static string POP3_NotifBackToSenderForTooBig {
            get {
                return ResourceManager.GetString("POP3_NotifBackToSenderForTooBig", resourceCulture);
            }
        }
        
        internal static string POP3_NotifUnknownInDomain {
            get {
                return ResourceManager.GetString("POP3_NotifUnknownInDomain", resourceCulture);
            }
        }
        
        internal static string POP3_NotRoutedToAny {
            get {
                return ResourceManager.GetString("POP3_NotRoutedToAny", resourceCulture);
            }
        }
        
        internal static string POP3_RejectedAsSpamByInternalMailSrv {
            get {
                return ResourceManager.GetString("POP3_RejectedAsSpamByInternalMailSrv", resourceCulture);
            }
        }
        
        internal static string POP3_RejectedByInternalMailSrv {
            get {
                return ResourceManager.GetString("POP3_RejectedByInternalMailSrv", resourceCulture);
            }
        }
        
        internal static string POP3_RejectedByInternalMailSrvErr {
            get {
                return ResourceManager.GetString("POP3_RejectedByInternalMailSrvErr", resourceCulture);
            }
        }
        
        internal static string POP3_RejectedRecipient {
            get {
                return ResourceManager.GetString("POP3_RejectedRecipient", resourceCulture);
            }
        }
        
        internal static string POP3_Route_MailFrom {
            get {
                return ResourceManager.GetString("POP3_Route_MailFrom", resourceCulture);
            }
        }
        
        internal static string POP3_Route_RcptTo {
            get {
                return ResourceManager.GetString("POP3_Route_RcptTo", resourceCulture);
            }
        }
        
        internal static string POP3_Route_Subject {
            get {
                return ResourceManager.GetString("POP3_Route_Subject", resourceCulture);
            }
        }
        
        internal static string POP3_Route_To {
            get {
                return ResourceManager.GetString("POP3_Route_To", resourceCulture);
            }
        }
        
        internal static string POP3_Route_TooBigNotif {
            get {
                return ResourceManager.GetString("POP3_Route_TooBigNotif", resourceCulture);
            }
        }
        
        internal static string POP3_Route_TooBigNotifNoMore {
            get {
                return ResourceManager.GetString("POP3_Route_TooBigNotifNoMore", resourceCulture);
            }
        }
        
        internal static string POP3_Route_TooBigTo {
            get {
                return ResourceManager.GetString("POP3_Route_TooBigTo", resourceCulture);
            }
        }
        
        internal static string POP3_Route_TooManyDest {
            get {
                return ResourceManager.GetString("POP3_Route_TooManyDest", resourceCulture);
            }
        }
        
        internal static string POP3_RuleFwdNotif {
            get {
                return ResourceManager.GetString("POP3_RuleFwdNotif", resourceCulture);
            }
        }
        
        internal static string POP3_RuleFwdNotifAndMsg {
            get {
                return ResourceManager.GetString("POP3_RuleFwdNotifAndMsg", resourceCulture);
            }
        }
        
        internal static string POP3_RuleFwdPlainMsg {
            get {
                return ResourceManager.GetString("POP3_RuleFwdPlainMsg", resourceCulture);
            }
        }
        
        internal static string POP3_RuleNotifToSender {
            get {
                return ResourceManager.GetString("POP3_RuleNotifToSender", resourceCulture);
            }
        }
        
        internal static string POP3_SmtpConnectionChecked {
            get {
                return ResourceManager.GetString("POP3_SmtpConnectionChecked", resourceCulture);
            }
        }
        
        internal static string POP3_SmtpConnectionFailed {
            get {
                return ResourceManager.GetString("POP3_SmtpConnectionFailed", resourceCulture);
            }
        }
        
        internal static string POP3_SpamAssassin {
            get {
                return ResourceManager.GetString("POP3_SpamAssassin", resourceCulture);
            }
        }
        
        internal static string POP3_SpamAssassin_CmdFileNotFound {
            get {
                return ResourceManager.GetString("POP3_SpamAssassin_CmdFileNotFound", resourceCulture);
            }
        }
        
        internal static string POP3_SpamAssassin_HiLevelSpam {
            get {
                return ResourceManager.GetString("POP3_SpamAssassin_HiLevelSpam", resourceCulture);
            }
        }
        
        internal static string POP3_SpamAssassin_LowLevelSpam {
            get {
                return ResourceManager.GetString("POP3_SpamAssassin_LowLevelSpam", resourceCulture);
            }
        }
        
        internal static string POP3_SpamAssassin_OnlySmall {
            get {
                return ResourceManager.GetString("POP3_SpamAssassin_OnlySmall", resourceCulture);
            }
        }
        
        internal static string POP3_SpamAssassin_Status {
            get {
                return ResourceManager.GetString("POP3_SpamAssassin_Status", resourceCulture);
            }
        }
        
        internal static string POP3_SpamCheck {
            get {
                return ResourceManager.GetString("POP3_SpamCheck", resourceCulture);
            }
        }
        
        internal static string POP3_SslNotAllowed {
            get {
                return ResourceManager.GetString("POP3_SslNotAllowed", resourceCulture);
            }
        }
        
        internal static string POP3_TempFolder {
            get {
                return ResourceManager.GetString("POP3_TempFolder", resourceCulture);
            }
        }
        
        internal static string POP3_TooBig_Pop3AccountProperty {
            get {
                return ResourceManager.GetString("POP3_TooBig_Pop3AccountProperty", resourceCulture);
            }
        }
        
        internal static string POP3_TooBig_SmtpServerLimit {
            get {
                return ResourceManager.GetString("POP3_TooBig_SmtpServerLimit", resourceCulture);
            }
        }
        
        internal static string POP3_TooBig_UnknownReason {
            get {
                return ResourceManager.GetString("POP3_TooBig_UnknownReason", resourceCulture);
            }
        }
        
        internal static string POP3_TooBig_WillBeDeletedIn {
            get {
                return ResourceManager.GetString("POP3_TooBig_WillBeDeletedIn", resourceCulture);
            }
        }
        
        internal static string POP3_UnexpectedDisconnection {
            get {
                return ResourceManager.GetString("POP3_UnexpectedDisconnection", resourceCulture);
            }
        }
        
        internal static string POP3_VCheck {
            get {
                return ResourceManager.GetString("POP3_VCheck", resourceCulture);
            }
        }
        
        internal static string POP3_Vcheck_AccessDenied {
            get {
                return ResourceManager.GetString("POP3_Vcheck_AccessDenied", resourceCulture);
            }
        }
        
        internal static string POP3_VCheck_Activated {
            get {
                return ResourceManager.GetString("POP3_VCheck_Activated", resourceCulture);
            }
        }
        
        internal static string POP3_Vcheck_Cleaned {
            get {
                return ResourceManager.GetString("POP3_Vcheck_Cleaned", resourceCulture);
            }
        }
        
        internal static string POP3_Vcheck_InsufficientPermissions {
            get {
                return ResourceManager.GetString("POP3_Vcheck_InsufficientPermissions", resourceCulture);
            }
        }
        
        internal static string POP3_Vcheck_NotAllowed {
            get {
                return ResourceManager.GetString("POP3_Vcheck_NotAllowed", resourceCulture);
            }
        }
        
        internal static string POP3_Vcheck_NotifyOther {
            get {
                return ResourceManager.GetString("POP3_Vcheck_NotifyOther", resourceCulture);
            }
        }
        
        internal static string POP3_Vcheck_NotifyRecips {
            get {
                return ResourceManager.GetString("POP3_Vcheck_NotifyRecips", resourceCulture);
            }
        }
        
        internal static string POP3_Vcheck_Swallowed {
            get {
                return ResourceManager.GetString("POP3_Vcheck_Swallowed", resourceCulture);
            }
        }
        
        internal static string POP3NotifLeftCompany {
            get {
                return ResourceManager.GetString("POP3NotifLeftCompany", resourceCulture);
            }
        }
        
        internal static string SCHED_CannotStart {
            get {
                return ResourceManager.GetString("SCHED_CannotStart", resourceCulture);
            }
        }
        
        internal static string SCHED_CriticalOutQ {
            get {
                return ResourceManager.GetString("SCHED_CriticalOutQ", resourceCulture);
            }
        }
        
        internal static string SCHED_ErrorRetry {
            get {
                return ResourceManager.GetString("SCHED_ErrorRetry", resourceCulture);
            }
        }
        
        internal static string SCHED_ImmediateSession {
            get {
                return ResourceManager.GetString("SCHED_ImmediateSession", resourceCulture);
            }
        }
        
        internal static string SCHED_ScheduledSession {
            get {
                return ResourceManager.GetString("SCHED_ScheduledSession", resourceCulture);
            }
        }
        
        internal static string SCHED_SuppContr {
            get {
                return ResourceManager.GetString("SCHED_SuppContr", resourceCulture);
            }
        }
        
        internal static string SCHED_SuppContr_Since {
            get {
                return ResourceManager.GetString("SCHED_SuppContr_Since", resourceCulture);
            }
        }
        
        internal static string SCHED_SuppContr_Valid {
            get {
                return ResourceManager.GetString("SCHED_SuppContr_Valid", resourceCulture);
            }
        }
        
        internal static string SESS_Inbound {
            get {
                return ResourceManager.GetString("SESS_Inbound", resourceCulture);
            }
        }
        
        internal static string SESS_LicExpired {
            get {
                return ResourceManager.GetString("SESS_LicExpired", resourceCulture);
            }
        }
        
        internal static string SESS_LicWillExpire {
            get {
                return ResourceManager.GetString("SESS_LicWillExpire", resourceCulture);
            }
        }
        
        internal static string SESS_Log {
            get {
                return ResourceManager.GetString("SESS_Log", resourceCulture);
            }
        }
        
        internal static string SESS_MsgCounts {
            get {
                return ResourceManager.GetString("SESS_MsgCounts", resourceCulture);
            }
        }
        
        internal static string SESS_NotRouted {
            get {
                return ResourceManager.GetString("SESS_NotRouted", resourceCulture);
            }
        }
        
        internal static string SESS_Outbound {
            get {
                return ResourceManager.GetString("SESS_Outbound", resourceCulture);
            }
        }
        
        internal static string SESS_OutSend {
            get {
                return ResourceManager.GetString("SESS_OutSend", resourceCulture);
            }
        }
        
        internal static string SESS_Received {
            get {
                return ResourceManager.GetString("SESS_Received", resourceCulture);
            }
        }
        
        internal static string SESS_RequestStart {
            get {
                return ResourceManager.GetString("SESS_RequestStart", resourceCulture);
            }
        }
        
        internal static string SESS_RequestStop {
            get {
                return ResourceManager.GetString("SESS_RequestStop", resourceCulture);
            }
        }
        
        internal static string SESS_Sent {
            get {
                return ResourceManager.GetString("SESS_Sent", resourceCulture);
            }
        }
        
        internal static string SESS_Spam {
            get {
                return ResourceManager.GetString("SESS_Spam", resourceCulture);
            }
        }
        
        internal static string SESS_Terminated_RecvOnly {
            get {
                return ResourceManager.GetString("SESS_Terminated_RecvOnly", resourceCulture);
            }
        }
        
        internal static string SESS_TerminatedRecvSend {
            get {
                return ResourceManager.GetString("SESS_TerminatedRecvSend", resourceCulture);
            }
        }
        
        internal static string SESS_TooBig {
            get {
                return ResourceManager.GetString("SESS_TooBig", resourceCulture);
            }
        }
        
        internal static string SESS_VCheck {
            get {
                return ResourceManager.GetString("SESS_VCheck", resourceCulture);
            }
        }
        
        internal static string SMTP_Queue_ConnectionWillBeAccepted {
            get {
                return ResourceManager.GetString("SMTP_Queue_ConnectionWillBeAccepted", resourceCulture);
            }
        }
    }
}
