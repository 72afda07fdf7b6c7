using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using TalneFen;
using GenUtilC;
using ConfigProg.Utility;
using GenUtilB;

namespace ConfigProg
{
	/// <summary>User control for config dialog.</summary>
	public class uctlConfig : UserControl
	{
		#region Windows Form Designer generated code
		
		private System.ComponentModel.IContainer components;

		protected override void Dispose( bool disposing )
		{
			if (disposing && components != null)
				components.Dispose();
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// uctlConfig
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.Name = "uctlConfig";
			this.Size = new System.Drawing.Size(635, 374);
			this.ResumeLayout(false);
		}
		#endregion

		public uctlConfig()
		{
			InitializeComponent();
		}
		
		/// <summary>Displays the cofnig of this user control</summary>
		public virtual void M_DisplayConfig() { throw new NotImplementedException(); }

		/// <summary>Sets the focus to the tab last used by the user; mainly sets the focus 
		/// to the parent control = tab</summary>
		/// <remarks>Not all controls overwrite this method because the need to invoke it
		/// if nothing is overwritten.
		/// This method is called from frmConfigMain.OnActivated.</remarks>
		public virtual void M_SetFocusToTab() { }

		/// <summary>Commits all changes.</summary>
		public virtual bool M_Commit() { throw new NotImplementedException(); }
		/// <summary>Commits all changes; some controls need to notify to
		/// the main config dialog about changes; if also only +/- the number of rules or FL
		/// takes place, the tree view of form also needs to be updated</summary>
		public virtual bool M_Commit(out bool fIntterListDirty) { throw new NotImplementedException(); }
		/// <summary>Commits all changes; some controls need to notify to
		/// the main config dialog about changes; if also only +/- the number of rules or FL
		/// takes place;  also, user input might cause the form to stay open rather than close by the OK button</summary>
		public virtual bool M_Commit(out bool fIntterListDirty, out bool fStayInForm) { throw new NotImplementedException(); }

		#region Static

		/// <summary>
		/// Disabled accounts are ignored; any one enabled account or enabled rule that sends
		/// bounces is enough to return true, and empty lists give false.
		/// </summary>
		public static bool CheckConfigCanBounce(Control txtSenderBounceMsgs, CPop3Accounts oPop3Accounts, CRules oRules)
		{
			foreach (CPop3Account oPop3A in oPop3Accounts.PList)
			{
				if (oPop3A.PfDisable)
					continue;

				if (oPop3A.PfUnknownInDomainSendBounceMsg || oPop3A.PfLeftCompanyBounce || oPop3A.PfTooBigSendBounceMsg)
					return true;
			}

			foreach (CRule oRule in oRules.PList)
			{
				if (oRule.PfEnabled && oRule.PfSendBounceMsg)
					return true;
			}

			return false;
		}

		/// <summary>Only notifies regarding problem between MailGate and incoming server,
		/// not between MailGate and outgoing server (would have been done in 3.17).</summary>
		protected static void MCheckAndNotifyIpPortParms(Form frmOwner, 
			CInternalMailServer oInternalMailServer, COutgoing oOutgoing)
		{
			string strErrMsg;
			// Only a failed check shows a message; success stays silent.
			if (!M_CheckIpPortParms(oInternalMailServer, oOutgoing, out strErrMsg))
				MessageBox.Show(frmOwner, strErrMsg, frmOwner.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
		}

		/// <summary>Only checks comaptibility between incoming and outgoing server, NOT
		/// incoming/MailGate port parms.</summary>
		private static bool M_CheckIpPortParms(CInternalMailServer oInternalMailServer, COutgoing oOutgoing, out string strErrMsg)
		{
			// Local server & exchange way and OUTBOUND manager takes care of outbound traffic and Exchange port = outgoing port
			int intSpecificPort = oInternalMailServer.P_intSendIncomingToPortForConfig == 0 ? 
				CConfig.DefaultPort(RenroLin.C_SmtpClient.SSLOption.NoSSL, CConfig.EnumProtocol.SMTP)
				: oInternalMailServer.P_intSendIncomingToPortForConfig;
			// A clash is only reported when the server is local, outgoing traffic is handled here
			// and not send-only, and the effective incoming port equals the port listened on; a
			// configured port of zero means the plain SMTP default, so with both at default they
			// clash.
			if (oInternalMailServer.P_IsLocal && oOutgoing.P_TakeCareOf && !oOutgoing.PAllowSendingOnly && intSpecificPort == oOutgoing.P_intListenOnPort)
			{
				CInternalMailServer.CMailServerType oMailServerType;
				string strErrMsgExchOrOther;

				// All Exchange versions get the Exchange wording with their own name; every other
				// server type is named as Other.
				switch (oInternalMailServer.P_ServerType)
				{
					case CInternalMailServer.SmtpServerType.Exchange2003:
					case CInternalMailServer.SmtpServerType.Exchange2007:
					case CInternalMailServer.SmtpServerType.Exchange2010:
					case CInternalMailServer.SmtpServerType.Exchange2013:
					case CInternalMailServer.SmtpServerType.Exchange2016:
						oMailServerType = new CInternalMailServer.CMailServerType(oInternalMailServer.P_ServerType);
						strErrMsgExchOrOther = string.Format(ConfigProg.Properties.Resources.UCTLCONFIG_PortProblemExchDom, oMailServerType.PName);
						break;
					default:
						oMailServerType = new CInternalMailServer.CMailServerType(CInternalMailServer.SmtpServerType.Other);
						strErrMsgExchOrOther = string.Format(ConfigProg.Properties.Resources.UCTLCONFIG_PortProblemOther, oMailServerType.PName);
						break;
				}
				strErrMsg = string.Format(ConfigProg.Properties.Resources.UCTLCONFIG_PortProblem,
					oMailServerType.PReceiveConnName, intSpecificPort, strErrMsgExchOrOther);
				return false;
			}

			// The message is only set on failure, so callers must read it only when false is
			// returned.
			strErrMsg = null;
			return true;
		}

		protected static void MShowsupportInfo(CLicensePmg oLicensePmg,
			TextBox txtSupportContractID, Label lbSupportContractExpires,
			ToolTip toolTip, LinkLabel linkCheckforUpgrade)
		{

			Color colBorderSoon = Color.Yellow;
			Color colBorderReg = Color.White;
			// ** Contract and version info

			#region Line1: Contract ID and Link to upgrade + Tooltip

			CProductSupport oProductSupport = new CProductSupport("BELBEDOR MailGate");
			oProductSupport.M_AboutSupport();
			txtSupportContractID.Text = oProductSupport.P_ShowContractSupportID;
			// An empty expiration label hides the expiry line and leaves the ID box uncoloured;
			// otherwise both are yellow only when expired.
			if (string.IsNullOrEmpty(oProductSupport.P_ExpirationLabel))
			{
				lbSupportContractExpires.Visible = false;
				txtSupportContractID.BackColor = colBorderReg;
			}
			else
			{
				lbSupportContractExpires.Visible = true;
				lbSupportContractExpires.Text = string.Format(ConfigProg.Properties.Resources.GEN_ExpiresOn,
					oProductSupport.P_ExpirationLabel);
				// No highlight in yellow if not expired
				lbSupportContractExpires.BackColor = 
					oProductSupport.P_IsExpired ? colBorderSoon : colBorderReg;
				txtSupportContractID.BackColor =
					oProductSupport.P_IsExpired ? colBorderSoon : colBorderReg;
			}

			// Only a license not bound to activation adds the query flag for the current download.
			bool fLicenseIsActivationBound = CLicensePmg.M_ActVal(true);
			string strShowDL4ver = fLicenseIsActivationBound ? string.Empty : "&ShowDL4current=1";
			// Set URL (T 6481)
			string strURL = string.Format(
				CConfig.URL_Pmg + "check4upgrade/?Lang={0}&ContractID={1}&InstalledVersion={2}" + strShowDL4ver,
				ConfigProg.Properties.Resources.GEN_LangFolderURL,
				oLicensePmg.P_Expires ? string.Empty : oProductSupport.P_strProductSupportIdFromReg,
				CUtil.ConstructAppVersionNumber());
			// Tooltip and link
			toolTip.SetToolTip(linkCheckforUpgrade, strURL);
			// Old links are cleared first so repeated calls leave a single link spanning the whole
			// label text.
			linkCheckforUpgrade.Links.Clear();
			linkCheckforUpgrade.Links.Add(new LinkLabel.Link(0, linkCheckforUpgrade.Text.Length, strURL));

			#endregion
		}

		#endregion

		internal void SetHelptopicID(System.Windows.Forms.Control control, int topicID)
		{
			// This cast requires the control to be hosted in frmConfigMain; any other parent form
			// throws.
			frmConfigMain oParentForm = (frmConfigMain)this.FindForm();
			oParentForm.SetHelptopicID(control, topicID);
		}

		#region Nested

		protected class CTemplateListItem
		{
			/// <summary>To be used for Combobox.DisplayMember; the property
			/// "PDisplayName" returns the name used for the value.</summary>
			public const string DISPLAYMEMBER = "PDisplayName";

			private TalneFen.CConfig moConfig;

			public CTemplateListItem(TalneFen.CConfig oConfig, CTemplate.TemplateType typTemp, string strDisplayName)
			{
				this.PType = typTemp;
				this.PDisplayName = strDisplayName;
				moConfig = oConfig;
			}

			private CTemplate.TemplateType PType { get; set; }
			public string PDisplayName { get; set; }
			/// <summary>
			/// Each read builds a new CTemplate from the stored config and type, so changes made to
			/// one instance are not kept by the item.
			/// </summary>
			public CTemplate PTemplate { get { return new CTemplate(moConfig, PType); } }
		}

		public class CTemplateSwitchLanguage
		{
			/// <summary>To be used for Combobox.DisplayMember; the property
			/// "PDisplayName" returns the name used for the value.</summary>
			private const string DISPLAYMEMBER = "PDisplayName";

			public CTemplateSwitchLanguage(CConfig.LangID enuLangID, string strDisplayName)
			{
				this.PLangID = enuLangID;
				this.PDisplayName = strDisplayName;
			}

			public CConfig.LangID PLangID { get; set; }
			public string PDisplayName { get; set; }

			public static void AddItemsToCombobox(ComboBox cmb)
			{
				cmb.Items.Clear();
				cmb.DisplayMember = CTemplateSwitchLanguage.DISPLAYMEMBER;
				cmb.Items.Add(new CTemplateSwitchLanguage(CConfig.LangID.Enu, ConfigProg.Properties.Resources.GEN_English));
				cmb.Items.Add(new CTemplateSwitchLanguage(CConfig.LangID.Fra, ConfigProg.Properties.Resources.GEN_French));
				cmb.Items.Add(new CTemplateSwitchLanguage(CConfig.LangID.Deu, ConfigProg.Properties.Resources.GEN_German));
			}

			/// <summary>Called from Templates as well as OUTBOUND</summary>
			public static bool SysTemplatesReplaceWithStandard(CConfig oConfig, COptions oOptions, COutgoing oOutgoing,
				CConfig.LangID enuLangID, Form frmOwner)
			{
				// No is the default button, so templates are only replaced after an explicit Yes.
				if (MessageBox.Show(frmOwner, ConfigProg.Properties.Resources.UCTLCONFIG_ReplaceWithStandardTemplates,
						ConfigProg.Properties.Resources.UCTLCONFIG_ReplaceWithStandardTemplatesTitle,
						MessageBoxButtons.YesNo, MessageBoxIcon.Question,
						MessageBoxDefaultButton.Button2) == DialogResult.Yes)
				{
					List<String> listErrMsg = new List<string>();
					CTemplate.MIncomingTemplatesCreateAllDefaults(oConfig,
						enuLangID, true, frmOwner, listErrMsg);
					bool fSkipAllIfWebPublished;
					CTemplate.MoutgoingTemplatesCreateAllDefaults(oConfig, oOptions,
						oOutgoing, enuLangID, true, frmOwner, listErrMsg, out fSkipAllIfWebPublished);
					// The template language option changes only after both default sets were
					// created, and only on Yes.
					oOptions.PenumTemplateLangID = enuLangID;
					// File creation problems will appear in MIncomingTemplatesCreateAllDefaults/MoutgoingTemplatesCreateAllDefaults
					return true;
				}
				return false;
			}
		}

		#endregion
	}
}
