/*
 * Lists each recipient SMTP address in a two-column list view and checks every address against the
 * configured LDAP directory on a background worker, writing "ok" or a not-found text into the
 * status column. Showing the form fills and sorts the list, then starts the worker. The worker
 * marshals each per-address check back to the UI thread through Invoke, so the list view and the
 * LDAP objects are touched on the thread that owns the form. A shared argument object carries the
 * item count, the not-found tally and a stop flag between the worker and those UI-thread calls.
 * When the worker finishes, the form shows either a summary label or the LDAP error messages.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using ConfigProg.Properties;
using GenUtil;
using TalneFen;

namespace ConfigProg.Utility
{
    public class frmCheckSmtpAddresses : Form
    {
        /// <summary>
        /// args for background worker
        /// </summary>
        #region private class CBgroundArgs
        private class CBgroundArgs
        {
            public CBgroundArgs()
            {
                P_CountNotFound = 0;
            }
            public ListView P_Lvw { get; set; }
            public int P_LvwItemCount { get; set; }
            public int P_CountNotFound { get; set; }
            public bool P_CancelNow { get; set; }
        }
        #endregion private class CBgroundArgs

        #region delegates
        private delegate void CheckSmtpAddrInLViewCallBack(CBgroundArgs args, int i);
        private delegate void SetSubItemCallBack(ListViewItem.ListViewSubItem contr, string str);
        private delegate void SetTextCallBack(Control contr, string strNewText);
        private delegate void SetTextCallBackInt(Control contr, int CountNotFound);
        #endregion delegates

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.ListView lstvwSmtpAddresses;
        private System.Windows.Forms.Button cmdClose;
        private System.Windows.Forms.ColumnHeader COL_SmtpAddr;
        private System.Windows.Forms.ColumnHeader COL_Status;
        private System.Windows.Forms.Label lbAddressesNotFound;
        private System.Windows.Forms.Label lbLdapError;

        private CInternalMailServer moInternalMailServer;
        private CRecipients moRecipients;
        private COutgoing moOutgoing;
        private BackgroundWorker mbGround;
        /// <summary>
        /// Set while minimized so the column width is not recomputed from a collapsed client area,
        /// and cleared again once the window is back to Normal.
        /// </summary>
        private bool mfResizing;                // guard to avoid reentry during resize event
        System.Globalization.CultureInfo mcurrCult = System.Threading.Thread.CurrentThread.CurrentUICulture;

        /// <summary>
        /// according to the overview
        /// it is not allowed to edit the list of recipients
        /// </summary>
        public frmCheckSmtpAddresses(CRecipients oRecipients, CInternalMailServer oInternalMailServer, COutgoing oOutgoing)
        {
            InitializeComponent();

            // member variables
            moInternalMailServer = oInternalMailServer;
            moRecipients = oRecipients;
            moOutgoing = oOutgoing;

            // The button text comes from the localized resources.
            cmdClose.Text = Properties.Resources.GEN_Close;
        }

        #region private methods
        // fill in the list view with the smtp addresses
        private void m_Display(CRecipients oRecipients, COutgoing oOutgoing)
        {
            // Only the recipients feed the address list, and each address becomes one row whose
            // status sub-item starts empty.
            CSmtpAddresses oAddresses = new CSmtpAddresses(oRecipients, null, true);
            ListViewItem item;

            foreach (CSmtpAddress oAddr in oAddresses.PList)
            {
                item = new ListViewItem(oAddr.P_strSmtpAddress);
                // The empty sub-item gives every row a SubItems[1], which the check later writes
                // into.
                item.SubItems.Add(string.Empty);
                lstvwSmtpAddresses.Items.Add(item);
            }

            lstvwSmtpAddresses.Sorting = SortOrder.Ascending;
            lstvwSmtpAddresses.Sort();
            // Lets the sorted list paint before the check starts.
            Application.DoEvents();
            CheckAllSmtpaddressesInBGround();
        }

        private void CheckAllSmtpaddressesInBGround()
        {
            mbGround = new BackgroundWorker();
            mbGround.WorkerReportsProgress = true;
            mbGround.DoWork += new DoWorkEventHandler(mbGround_DoWork);
            mbGround.RunWorkerCompleted += new RunWorkerCompletedEventHandler(mbGround_RunWorkerCompleted);
            mbGround.ProgressChanged += new ProgressChangedEventHandler(mbGround_ProgressChanged);
            mbGround.WorkerSupportsCancellation = true;
            CBgroundArgs args = new CBgroundArgs();
            args.P_Lvw = this.lstvwSmtpAddresses;
            // The count is fixed before the worker runs, so the loop bound does not depend on
            // later changes to the list.
            args.P_LvwItemCount = lstvwSmtpAddresses.Items.Count;
            mbGround.RunWorkerAsync(args);
        }

        private void mbGround_DoWork(object sender, DoWorkEventArgs e)
        {
            CBgroundArgs args = e.Argument as CBgroundArgs;
            // Domino is searched once up front, and each address is then compared against the
            // loaded list. ADSI is instead searched once for each address inside the check. A
            // Domino connect error cancels the run before any row is checked.
            if (!(moInternalMailServer.PLdap is CLdapAdsi) && moInternalMailServer.PLdap is CLdapDomino)
            {
                CLdapDomino oLdapDomino = moInternalMailServer.PLdap as CLdapDomino;
                oLdapDomino.M_ConnectAndSearch(moInternalMailServer.P_strLdapSrvIpAddr, moInternalMailServer.P_intLdapSrvPort, string.Empty);
                if (oLdapDomino.PErrMessage != null)
                {
                    e.Cancel = true;
                    return;
                }
            }
            // The loop stops after the current item when an ADSI error sets P_CancelNow or when
            // Close calls CancelAsync.
            for (int i = 0; i < args.P_LvwItemCount && !args.P_CancelNow && !mbGround.CancellationPending; i++)
            {
                CheckSmtpAddrInLView(args, i);
                // The percentage is ignored, and each report only makes the UI thread repaint the
                // list after one row.
                this.mbGround.ReportProgress(0);
            }
            if (args.P_CancelNow || mbGround.CancellationPending)
            {
                e.Cancel = true;
                return;
            }
            // Result is set only on a full run, and the completion handler uses it to tell a
            // finished run from a stopped one.
            e.Result = args;
        }

        private void mbGround_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            lstvwSmtpAddresses.Refresh();
            Application.DoEvents();
        }

        private void mbGround_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error == null)
            {
                // Cancelled is tested first because reading Result on a cancelled run throws
                // InvalidOperationException.
                if (e.Cancelled || e.Result == null)
                {
                    if (moInternalMailServer.PLdap.PErrMessage != null)
                    {
                        // The label's resource text is used as a format string, and the joined
                        // error messages, one per line, fill its placeholder.
                        lbLdapError.Text = string.Format(lbLdapError.Text, Environment.NewLine + string.Join(Environment.NewLine, moInternalMailServer.PLdap.PErrMessage.ToArray()));
                        lbLdapError.Visible = true;
                    }
                }
                else
                {
                    CBgroundArgs args = e.Result as CBgroundArgs;
                    if (lstvwSmtpAddresses.Items.Count > 0)
                    {
                        // With no rows the summary label stays hidden. A zero tally shows the
                        // all-found text, and any other tally goes into the label's format text,
                        // so a text like "{0} not found" with 3 misses reads "3 not found".
                        if (args.P_CountNotFound == 0)
                        {
                            SetText(lbAddressesNotFound, Resources.CHECKSMTPADDR_FoundAll);
                        }
                        else
                        {
                            SetText(lbAddressesNotFound, args.P_CountNotFound);
                        }
                    }
                    // sort and deselect the smtp address - otherwise the item would still left be displayed inverted
                    if (lstvwSmtpAddresses.SelectedItems != null && lstvwSmtpAddresses.SelectedItems.Count > 0)
                        lstvwSmtpAddresses.SelectedItems[0].Selected = false;
                }
            }
        }

        /// <summary>
        /// Runs on the UI thread. Called from the worker, it forwards itself through Invoke, which
        /// blocks the worker until that one row is done.
        /// </summary>
        private void CheckSmtpAddrInLView(CBgroundArgs args, int i)
        {
            // in order to manipulate the contents of the UI control, invoke the thread that created the control.
            if (this.InvokeRequired)
            {
                try
                {
                    this.Invoke(new CheckSmtpAddrInLViewCallBack(CheckSmtpAddrInLView), new object[] { args, i });
                }
                catch (InvalidOperationException)
                {
                    // Invoke fails once the form's handle is gone. That failure is swallowed only
                    // when a close has already requested cancellation.
                    if (!mbGround.CancellationPending)
                        throw;
                }
                return;
            }
            if (mbGround.CancellationPending)
                return;
            ListViewItem lvItem = args.P_Lvw.Items[i];
            // Selecting the row and scrolling to it marks which address is being checked. The
            // completion handler clears the selection afterwards.
            lvItem.Selected = true;
            lvItem.EnsureVisible();
            if (moInternalMailServer.PLdap is CLdapAdsi)
            {
                CLdapAdsi oLdapAdsi = moInternalMailServer.PLdap as CLdapAdsi;
                oLdapAdsi.M_ConnectAndSearch(CLdapAdsi.AddressCrit(lvItem.Text));
                if (oLdapAdsi.PErrMessage != null)
                {
                    // After a directory error no status is written for this row, and the worker
                    // loop stops before the next row.
                    args.P_CancelNow = true;
                    return;
                }
                ListViewItem.ListViewSubItem oItem = lvItem.SubItems[1];
                if (oLdapAdsi.PSmtpAddresses.Count > 0)
                {
                    SetSubItemText(oItem, "ok");
                }
                else
                {
                    SetSubItemText(oItem, Resources.CHKSMTPADDR_NotFound);
                    args.P_CountNotFound++;
                }
            }
            else if (moInternalMailServer.PLdap is CLdapDomino)
            {
                CLdapDomino oLdapDomino = moInternalMailServer.PLdap as CLdapDomino;
                ListViewItem.ListViewSubItem oItem = lvItem.SubItems[1];
                // The compare ignores case, so an address listed in Domino with different capitals
                // still counts as found.
                if (oLdapDomino.PSmtpAddresses.Exists(delegate (string adr)
                {
                    return string.Equals(adr, lvItem.Text, StringComparison.InvariantCultureIgnoreCase);
                }))
                {
                    SetSubItemText(oItem, "ok");
                }
                else
                {
                    SetSubItemText(oItem, Resources.CHKSMTPADDR_NotFound);
                    args.P_CountNotFound++;
                }
            }
            return;
        }

        /// <summary>
        /// Called directly from the UI-thread check, so the Invoke branch is taken only when it is
        /// called from another thread.
        /// </summary>
        private void SetSubItemText(ListViewItem.ListViewSubItem contr, string str)
        {
            // in order to manipulate the contents of the UI control, invoke the thread that created the control.
            if (this.InvokeRequired)
            {
                this.Invoke(new SetSubItemCallBack(SetSubItemText), new object[] { contr, str });
                return;
            }
            contr.Text = str;
        }

        private void SetText(Control contr, Int32 CountNotFound)
        {
            // in order to manipulate the contents of the UI control, invoke the thread that created the control.
            if (this.InvokeRequired)
            {
                this.Invoke(new SetTextCallBackInt(SetText), new object[] { contr, CountNotFound });
                return;
            }
            // The label's existing text must hold a {0} placeholder. Once formatted, the
            // placeholder is gone, so a second call leaves the text unchanged.
            contr.Text = string.Format(contr.Text, CountNotFound);
            contr.Visible = true;
        }

        private void SetText(Control contr, string strNewText)
        {
            // in order to manipulate the contents of the UI control, invoke the thread that created the control.
            if (this.InvokeRequired)
            {
                this.Invoke(new SetTextCallBack(SetText), new object[] { contr, strNewText });
                return;
            }
            contr.Text = strNewText;
            contr.Visible = true;
        }

        private void lstvwSmtpAddresses_SizeChanged(object sender, EventArgs e)
        {
            if (WindowState == FormWindowState.Minimized)
                mfResizing = true;
            else if (WindowState == FormWindowState.Normal)
                mfResizing = false;

            if (!mfResizing)
            {
                mfResizing = true;
                // The guard is set for the width change because resizing a column can raise
                // further size events.
                ListView lvw = sender as ListView;
                {
                    if (lvw != null)
                    {
                        // The address column takes whatever width the status column leaves. A
                        // client width of 400 with a status width of 80 gives 320.
                        COL_SmtpAddr.Width = lvw.ClientRectangle.Width - COL_Status.Width;
                    }
                    mfResizing = false;
                }
            }
        }
        #endregion private methods

        #region event handling

        #region private handlers
        private void cmdClose_Click(object sender, EventArgs e)
        {
            // CancelAsync sets a flag that DoWork and the per-item check read, so a running check
            // stops before the next address.
            mbGround.CancelAsync();
            // The worker is created only in m_Display, which runs from Shown.
            mbGround.Dispose();
            this.Close();
        }

        private void frmCheckSmtpAddresses_Shown(object sender, EventArgs e)
        {
            // make App-Icons identical
            this.Icon = this.Owner.Icon;
            // The list is built and the check started in Shown rather than the constructor, so the
            // window is already visible while the check runs.
            m_Display(moRecipients, moOutgoing);
        }

        private void frmCheckSmtpAddresses_FormClosed(object sender, FormClosedEventArgs e)
        {
        }
        #endregion private handlers
        #endregion event handling

        protected override void Dispose(bool disposing)
        {
            // The background worker is not held in components, so this does not dispose it.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Making cmdClose the CancelButton means pressing Esc clicks it, which runs the same
        /// cancel-and-close handler.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmCheckSmtpAddresses));
            this.lstvwSmtpAddresses = new System.Windows.Forms.ListView();
            this.COL_SmtpAddr = new System.Windows.Forms.ColumnHeader();
            this.COL_Status = new System.Windows.Forms.ColumnHeader();
            this.cmdClose = new System.Windows.Forms.Button();
            this.lbAddressesNotFound = new System.Windows.Forms.Label();
            this.lbLdapError = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lstvwSmtpAddresses
            // 
            resources.ApplyResources(this.lstvwSmtpAddresses, "lstvwSmtpAddresses");
            this.lstvwSmtpAddresses.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lstvwSmtpAddresses.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.COL_SmtpAddr,
            this.COL_Status});
            this.lstvwSmtpAddresses.FullRowSelect = true;
            this.lstvwSmtpAddresses.GridLines = true;
            this.lstvwSmtpAddresses.HideSelection = false;
            this.lstvwSmtpAddresses.MultiSelect = false;
            this.lstvwSmtpAddresses.Name = "lstvwSmtpAddresses";
            this.lstvwSmtpAddresses.ShowGroups = false;
            this.lstvwSmtpAddresses.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.lstvwSmtpAddresses.UseCompatibleStateImageBehavior = false;
            this.lstvwSmtpAddresses.View = System.Windows.Forms.View.Details;
            this.lstvwSmtpAddresses.SizeChanged += new System.EventHandler(this.lstvwSmtpAddresses_SizeChanged);
            // 
            // COL_SmtpAddr
            // 
            resources.ApplyResources(this.COL_SmtpAddr, "COL_SmtpAddr");
            // 
            // COL_Status
            // 
            resources.ApplyResources(this.COL_Status, "COL_Status");
            // 
            // cmdClose
            // 
            resources.ApplyResources(this.cmdClose, "cmdClose");
            this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdClose.Name = "cmdClose";
            this.cmdClose.UseVisualStyleBackColor = true;
            this.cmdClose.Click += new System.EventHandler(this.cmdClose_Click);
            // 
            // lbAddressesNotFound
            // 
            resources.ApplyResources(this.lbAddressesNotFound, "lbAddressesNotFound");
            this.lbAddressesNotFound.Name = "lbAddressesNotFound";
            // 
            // lbLdapError
            // 
            resources.ApplyResources(this.lbLdapError, "lbLdapError");
            this.lbLdapError.BackColor = System.Drawing.Color.LemonChiffon;
            this.lbLdapError.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbLdapError.Name = "lbLdapError";
            // 
            // frmCheckSmtpAddresses
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cmdClose;
            this.Controls.Add(this.lbLdapError);
            this.Controls.Add(this.lbAddressesNotFound);
            this.Controls.Add(this.cmdClose);
            this.Controls.Add(this.lstvwSmtpAddresses);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmCheckSmtpAddresses";
            this.ShowInTaskbar = false;
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmCheckSmtpAddresses_FormClosed);
            this.Shown += new System.EventHandler(this.frmCheckSmtpAddresses_Shown);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
