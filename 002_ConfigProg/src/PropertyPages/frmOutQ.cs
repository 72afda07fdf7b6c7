/*
 * Shows the outgoing queue in a list and lets the user ask for messages to be deleted, frozen or
 * unfrozen. MRefresh rebuilds the list from a fresh read of the queue and of the pending requests,
 * so each row's state takes into account requests not yet acted on. A row's Name holds the
 * message's file key and its Tag holds whether the message is frozen now. Every action goes
 * through WriteRequests, which reads both sources again, adds one request per chosen row whose
 * message is still queued, saves only if at least one was added, and then refreshes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using TalneFen;

namespace ConfigProg.PropertyPages
{
    /// <summary>
    /// The outgoing queue window: lists the messages of the queue index (Pmg_OutQ.xml) and writes
    /// the administrator's delete and freeze requests (PmgDelFromQ.xml), which the service carries
    /// out. Main window of OutQ.exe, and opened from the config program's dashboard.
    /// </summary>
    public class frmOutQ : Form
    {
        private COutgoing moOutgoing;

        private ListView lvwQueue;
        private Button cmdRefresh;
        private Button cmdDelete;
        private Button cmdDeleteAll;
        private Button cmdFreeze;
        private Button cmdClose;
        private Label lblStatus;

        /// <summary>
        /// fSaveSettings is set by OutQ.exe when the settings file was browsed for; the window itself
        /// changes no setting.
        /// </summary>
        public frmOutQ(COutgoing oOutgoing, CConfig oConfig, bool fSaveSettings)
        {
            moOutgoing = oOutgoing;
            InitializeComponent();
            MRefresh();
        }

        private void InitializeComponent()
        {
            lvwQueue = new ListView { Name = "lvwQueue", Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, HideSelection = false, MultiSelect = true };
            lvwQueue.Columns.Add("Queued", 120);
            lvwQueue.Columns.Add("From", 170);
            lvwQueue.Columns.Add("To", 200);
            lvwQueue.Columns.Add("Subject", 170);
            lvwQueue.Columns.Add("Size", 70, HorizontalAlignment.Right);
            lvwQueue.Columns.Add("State", 125);
            lvwQueue.Columns.Add("Frozen until", 130);

            cmdRefresh = NewButton("cmdRefresh", "Refresh", (s, e) => MRefresh());
            cmdDelete = NewButton("cmdDelete", Properties.Resources.GEN_Delete, (s, e) => DeleteMessages(false));
            cmdDeleteAll = NewButton("cmdDeleteAll", "Delete all", (s, e) => DeleteMessages(true));
            cmdFreeze = NewButton("cmdFreeze", "Freeze / Unfreeze...", (s, e) => FreezeMessages());
            cmdClose = NewButton("cmdClose", Properties.Resources.GEN_Close, (s, e) => Close());
            cmdFreeze.Width = 130;
            lblStatus = new Label { Name = "lblStatus", AutoSize = true, Margin = new Padding(8, 9, 3, 0) };

            FlowLayoutPanel pnlButtons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 38, FlowDirection = FlowDirection.RightToLeft, Padding = new Padding(4) };
            pnlButtons.Controls.AddRange(new Control[] { cmdClose, cmdFreeze, cmdDeleteAll, cmdDelete, cmdRefresh, lblStatus });

            Controls.Add(lvwQueue);
            Controls.Add(pnlButtons);
            CancelButton = cmdClose;
            ClientSize = new Size(1000, 420);
            MinimumSize = new Size(600, 250);
            Text = OutQ.Properties.Resources.PROGRAM_Title;
        }

        private static Button NewButton(string strName, string strText, EventHandler onClick)
        {
            Button cmd = new Button { Name = strName, Text = strText, Width = 90 };
            cmd.Click += onClick;
            return cmd;
        }

        /// <summary>
        /// Reads the queue index again and shows each message with the requests that the service
        /// has not carried out yet.
        /// </summary>
        public void MRefresh()
        {
            string strErr;
            CMsgsToDeleteFreeze oRequests = new CMsgsToDeleteFreeze(moOutgoing);
            // A load error does not stop the refresh; its text ends up in the status label.
            COblavikSmtpMsgs oQueue = new COblavikSmtpMsgs(moOutgoing, oRequests, out strErr);

            lvwQueue.BeginUpdate();
            lvwQueue.Items.Clear();
            // Oldest queued message first.
            foreach (COblavikSmtpMsg oMsg in oQueue.P_List.OrderBy(m => m.P_DateQueued))
            {
                // A pending freeze request overrides the message's own date, and a request dated
                // DateTime.MinValue is an unfreeze that clears it. Example: a message frozen until
                // tomorrow with a pending MinValue request shows as not frozen.
                CMsgToFreeze oFreeze = oRequests.FindItem(new CMsgToFreeze(oMsg.P_FileKey));
                DateTime? datFreezeUntil = oFreeze == null ? oMsg.P_FreezeUntil
                    : (oFreeze.P_FreezeUntil == DateTime.MinValue ? (DateTime?)null : oFreeze.P_FreezeUntil);
                // A freeze date already in the past counts as not frozen.
                bool fFrozen = datFreezeUntil.HasValue && datFreezeUntil.Value > DateTime.Now;

                string strState;
                // The first matching state wins. A pending deletion hides every other state, and a
                // frozen message that is being sent shows as "Being sent".
                if (oRequests.FindItem(new CMsgToDelete { P_FileKey = oMsg.P_FileKey }) != null)
                    strState = "Deletion requested";
                else if (!string.IsNullOrEmpty(oMsg.P_DeletedByAdmin))
                    strState = "Deleted by " + oMsg.P_DeletedByAdmin;
                else if (oMsg.P_Done)
                    strState = "Sent";
                else if (oMsg.P_BeingSent)
                    strState = "Being sent";
                else if (fFrozen)
                    strState = "Frozen";
                else
                    strState = "Waiting";

                ListViewItem item = new ListViewItem(new string[] {
                    oMsg.P_DateQueuedToString, oMsg.P_MailFromClean, oMsg.P_RcptToToString, oMsg.P_MessageSubject,
                    oMsg.P_SizeToString, strState,
                    fFrozen ? datFreezeUntil.Value.ToShortDateString() + " " + datFreezeUntil.Value.ToLongTimeString() : string.Empty });
                // The file key in Name lets WriteRequests find the message again after rereading
                // the queue; the frozen flag in Tag feeds FreezeMessages.
                item.Name = oMsg.P_FileKey;
                item.Tag = fFrozen;
                lvwQueue.Items.Add(item);
            }
            lvwQueue.EndUpdate();
            lblStatus.Text = strErr;
        }

        private List<ListViewItem> SelectedOrAll(bool fAll)
        {
            // Copied into a list so that the refresh after writing does not change the set being
            // worked on.
            return (fAll ? lvwQueue.Items : (System.Collections.IEnumerable)lvwQueue.SelectedItems).Cast<ListViewItem>().ToList();
        }

        private void DeleteMessages(bool fAll)
        {
            List<ListViewItem> items = SelectedOrAll(fAll);
            if (items.Count == 0)
                return;
            // Selects the rows about to be deleted so the user sees them while confirming; with
            // fAll, this selects every row.
            foreach (ListViewItem item in items)
                item.Selected = true;
            if (MessageBox.Show(this, Properties.Resources.OUTQ_ConfirmDelete, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
                return;
            WriteRequests(items, (oRequests, strKey) => oRequests.AddToList(new CMsgToDelete { P_FileKey = strKey, P_Admin = Environment.UserName }));
        }

        private void FreezeMessages()
        {
            // No selection means all rows.
            List<ListViewItem> items = SelectedOrAll(lvwQueue.SelectedItems.Count == 0);
            // The dialog is told whether every chosen row is frozen, whether none is, and whether
            // nothing was selected.
            using (frmOutQFreeze frm = new frmOutQFreeze(items.All(i => (bool)i.Tag), items.All(i => !(bool)i.Tag), lvwQueue.SelectedItems.Count == 0))
            {
                if (frm.ShowDialog(this) != DialogResult.OK)
                    return;
                // an unfreeze is written as a freeze until DateTime.MinValue
                DateTime datUntil = frm.P_Freeze ? frm.P_FreezeUntil : DateTime.MinValue;
                // The rows are collected again according to the dialog's P_AllMsg, which can
                // differ from the set used to open it.
                WriteRequests(SelectedOrAll(frm.P_AllMsg), (oRequests, strKey) => oRequests.AddToList(new CMsgToFreeze(strKey, datUntil)));
            }
        }

        /// <summary>
        /// Adds a request for each message still in the queue to the requests that the service has
        /// not read yet, and writes them to PmgDelFromQ.xml.
        /// </summary>
        private void WriteRequests(List<ListViewItem> items, Action<CMsgsToDeleteFreeze, string> addRequest)
        {
            string strErr = string.Empty, strLoadErr;
            CMsgsToDeleteFreeze oRequests = new CMsgsToDeleteFreeze(moOutgoing);
            COblavikSmtpMsgs oQueue = new COblavikSmtpMsgs(moOutgoing, oRequests, out strLoadErr);
            // Keys of rows whose message has left the queue since the list was shown; they get no
            // request and are reported after saving.
            List<string> lstGone = new List<string>();
            foreach (ListViewItem item in items)
            {
                if (oQueue.FindItem(item.Name) == null)
                    lstGone.Add(item.Name);
                else
                    addRequest(oRequests, item.Name);
            }
            // Nothing is written when every chosen message is gone. Example: with 3 chosen and 1
            // gone, the 2 requests are saved.
            if (lstGone.Count < items.Count)
                oRequests.M_ToXML(out strErr);
            if (!string.IsNullOrEmpty(strErr))
                MessageBox.Show(this, strErr, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            if (lstGone.Count > 0)
                MessageBox.Show(this, Properties.Resources.OUTQ_NoLongerInQueue + "\r\n" + string.Join("\r\n", lstGone), Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
            // Refreshes so the list shows the new requests and drops the messages that are gone.
            MRefresh();
        }
    }
}
