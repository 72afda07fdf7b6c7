/*
 * A settings page, hosted as a uctlConfig, that shows and edits the mail service's schedule,
 * incoming-mail and logging options held in a shared CPmgConfig. M_DisplayConfig copies the stored
 * options into the controls. The wired control events then keep dependent controls enabled or
 * consistent and mark the page dirty, and M_Commit validates the controls and writes them back
 * into the same CPmgConfig object. Dirty changes are reported to the owner through
 * SettingsChanged, except while M_Commit suppresses it. A button also opens a socket connection to
 * the service and sends it a ConnectNow message, and a timer closes that connection afterwards.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Drawing;
using System.Net;
using System.Net.Sockets;
using TalneFen;
using GenUtilB;
using Remote_Control;

using AsyncClientServerLib.Client;
using AsyncClientServerLib.Message;
using SocketServerLib.Client;

namespace ConfigProg
{
    /// <summary>
    /// Page class built around the CPmgConfig passed to the constructor; M_DisplayConfig should run
    /// before M_Commit, because the commit casts the selections of the three priority combos, which
    /// are only filled by M_DisplayConfig or the sequence radio handler.
    /// </summary>
    public class uctlServiceOptions : uctlConfig
    {
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.NumericUpDown numericPop3Tasks;
        private System.Windows.Forms.GroupBox groupboxTemplates;
        private System.Windows.Forms.TextBox txtSendLogMsgFromAddress;
        private System.Windows.Forms.Label lbSenderAddressInside;
        private System.Windows.Forms.TextBox txtSenderBounceMsgs;
        private System.Windows.Forms.Label lbGoodIdeaPostmaster;
        private System.Windows.Forms.Label lbSenderForSystemMessages;
        private ConfigProg.Controls.uctlDragButton uctlEditTemplate;
        private System.Windows.Forms.Label lbTemplates;
        private System.Windows.Forms.ComboBox cmbTemplateToEdit;
        private System.Windows.Forms.GroupBox groupboxTempFolder;
        private System.Windows.Forms.Button cmdChooseTemp;
        private System.Windows.Forms.TextBox txtTempFolder;
        private System.Windows.Forms.Label lbTemporaryExtension;
        private System.Windows.Forms.RadioButton radioThisFolder;
        private System.Windows.Forms.RadioButton radioDefault;
        private System.Windows.Forms.ComboBox cmbResetStandardTemplates;
        private System.Windows.Forms.Label lbActivateTempatesLanguage;
        private System.Windows.Forms.TabControl tabServiceOptions;
        private System.Windows.Forms.TabPage tabpageIncomingMail;
        private System.Windows.Forms.TabPage tabpageSchedule;
        private System.Windows.Forms.GroupBox groupboxCoordination;
        private System.Windows.Forms.RadioButton radioOutQIndependent;
        private System.Windows.Forms.GroupBox groupboxOutgoingSend;
        private System.Windows.Forms.GroupBox groupboxCollectIncoming;
        private System.Windows.Forms.TabPage tabpageLogging;
        private System.Windows.Forms.RadioButton radioInOutQBoth;
        private System.Windows.Forms.Button cmdStartDownloadSession;
        private System.Windows.Forms.RadioButton radioConnectManual;
        private System.Windows.Forms.RadioButton radioConnectEvery;
        private System.Windows.Forms.CheckBox chkEveryBetween;
        private System.Windows.Forms.DateTimePicker timepickEvery;
        private System.Windows.Forms.Label lb00Interval;
        private System.Windows.Forms.Label lbBetweenAnd;
        private System.Windows.Forms.DateTimePicker timepickBetweenHi;
        private System.Windows.Forms.DateTimePicker timepickBetweenLo;
        private System.Windows.Forms.Label lbOgPriHigh;
        private System.Windows.Forms.Label lbOgPriNormal;
        private System.Windows.Forms.Label lbOgPriLow;
        private System.Windows.Forms.DateTimePicker timepickOgPriHigh;
        private System.Windows.Forms.DateTimePicker timepickOgPriNormal;
        private System.Windows.Forms.DateTimePicker timepickOgPriLow;
        private System.Windows.Forms.ComboBox cmbOgPriHigh;
        private System.Windows.Forms.ComboBox cmbOgPriNormal;
        private System.Windows.Forms.ComboBox cmbOgPriLow;
        private System.Windows.Forms.DateTimePicker timepickRetryInterval;
        private System.Windows.Forms.Label lbRetryInterval;
        private System.Windows.Forms.Label lbRetryTimes;
        private System.Windows.Forms.NumericUpDown numericMaxRetries;
        private System.Windows.Forms.CheckBox chkRetryAfterError;
        private System.Windows.Forms.Label lb24hourFormat;
        private System.Windows.Forms.GroupBox groupBox3;
        private System.Windows.Forms.NumericUpDown numericErrThresholdPop3Connect;
        private System.Windows.Forms.Label lbErrorCountThreshold;
        private System.Windows.Forms.CheckBox chkSessionLogOnlyIfError;
        private System.Windows.Forms.TextBox txtSessionLog4Xtern;
        private System.Windows.Forms.Label lbSessionLog4Remote;
        private System.Windows.Forms.Button cmdListRecips4SessionLog;
        private System.Windows.Forms.Label lbSessionLog4Local;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.CheckBox chkLogOutgSubject;
        private System.Windows.Forms.CheckBox chkLogOutgTo;
        private System.Windows.Forms.CheckBox chkLogOutgFrom;
        private System.Windows.Forms.CheckBox chkLogIncOrigIP;
        private System.Windows.Forms.CheckBox chkLogIncSubject;
        private System.Windows.Forms.CheckBox chkLogIncTo;
        private System.Windows.Forms.CheckBox chkLogIncFrom;
        private System.Windows.Forms.CheckBox chkLogOutgDoIt;
        private System.Windows.Forms.CheckBox chkLogIncDoIt;
        private System.Windows.Forms.CheckBox chkLogConn;
        private System.Windows.Forms.RadioButton radioLogMonthly;
        private System.Windows.Forms.RadioButton radioLogDaily;
        private System.Windows.Forms.Label lbCreateLogFiles;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label lbCriticalEvents;
        private System.Windows.Forms.CheckBox chkEventlogConnErr;
        private System.Windows.Forms.CheckBox chkEventlogConnOK;
        private System.Windows.Forms.CheckBox chkEventlogStartConn;
        private System.Windows.Forms.Label lbPop3Tasks;
        private System.Windows.Forms.Label lbOgNotEnabled;
        private System.Windows.Forms.CheckBox chkSessionLogToDisk;
        /// <summary>
        /// Started after the ConnectNow message has been sent, and its tick closes the socket; its
        /// Interval is not set in InitializeComponent, so the Windows Forms Timer default applies.
        /// </summary>
        private System.Windows.Forms.Timer timDisconnectFromServ;
        private System.Windows.Forms.Label lbSwitchTab1;
        private System.Windows.Forms.Label lbSwitchTab2;
        private System.Windows.Forms.Label lbSwitchTab3;

        /// <summary>
        /// Shared configuration object, read by M_DisplayConfig and modified in place by M_Commit
        /// and by the template reset handler.
        /// </summary>
        private CPmgConfig moPmgConfig;
        /// <summary>
        /// Set by every change handler through SetDirty; M_Commit writes nothing back while it is
        /// false.
        /// </summary>
        private bool mfDirty;
        /// <summary>
        /// True while M_Commit validates, so that text rewritten by ValidateParms does not raise
        /// SettingsChanged through the TextChanged handlers.
        /// </summary>
        private bool mfNoSettingsChangedCalls;

        /// <summary>
        /// Radio buttons indexed by the integer value of COptions.CSchedule.SessionSequence; the
        /// constructor fills only slots 2 and 3, and M_Commit skips the empty slots.
        /// </summary>
        private RadioButton[] marrSequence = new RadioButton[4];

        /// <summary>
        /// Index i mirrors element i of PLogging.PLogIncoming in both directions; slot 0 is the
        /// master checkbox that enables the other four.
        /// </summary>
        private CheckBox[] marrLogInc = new CheckBox[5];
        /// <summary>
        /// Same index mapping for PLogging.PLogOutgoing, with slot 0 as the master checkbox for
        /// slots 1 to 3.
        /// </summary>
        private CheckBox[] marrLogOutg = new CheckBox[4];
        /// <summary>
        /// Indexed by COptions.CLogging.LogPeriod cast to int: slot 0 is daily and slot 1 is
        /// monthly.
        /// </summary>
        private RadioButton[] marrLogPeriod = new RadioButton[2];

        public uctlServiceOptions(CPmgConfig oPmgConfig)
        {
            // This call is required by the Windows Form Designer.
            InitializeComponent();

            // Stored before anything reads it; every later method reaches the configuration
            // through this reference.
            moPmgConfig = oPmgConfig;

            marrSequence[2] = radioInOutQBoth;
            marrSequence[3] = radioOutQIndependent;

            // Whether the outgoing-scheduling notice shows is decided once here, from whether the
            // outgoing part is taken care of.
            lbOgNotEnabled.Visible = !moPmgConfig.POutgoing.P_TakeCareOf;
            lbOgNotEnabled.Text = Properties.Resources.OUTGOING_NotEnabled;

            numericPop3Tasks.Maximum = 12;

            // The order must match the stored flag arrays, because display and commit copy them by
            // index.
            marrLogInc[0] = chkLogIncDoIt;
            marrLogInc[1] = chkLogIncFrom;
            marrLogInc[2] = chkLogIncTo;
            marrLogInc[3] = chkLogIncSubject;
            marrLogInc[4] = chkLogIncOrigIP;

            marrLogOutg[0] = chkLogOutgDoIt;
            marrLogOutg[1] = chkLogOutgFrom;
            marrLogOutg[2] = chkLogOutgTo;
            marrLogOutg[3] = chkLogOutgSubject;

            marrLogPeriod[0] = radioLogDaily;
            marrLogPeriod[1] = radioLogMonthly;

            uctlEditTemplate.PstrButtonText = Properties.Resources.GEN_EditTemplate;
            uctlEditTemplate.PstrToolTip = Properties.Resources.GEN_EditTemplateTooltip;
            lbSwitchTab1.Text = lbSwitchTab2.Text = lbSwitchTab3.Text = Properties.Resources.GEN_SwitchTab;
        }
        /// <summary>
        /// Raised by SetDirty with a null sender whenever a change marks the page dirty, except
        /// while M_Commit is validating.
        /// </summary>
        public event EventHandler SettingsChanged;  // to report to owner

        /// <summary>
        /// Disposes the designer container, which owns timDisconnectFromServ; sockClient was not
        /// added to it and is closed only by DisconnectFromService.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// Designer-built layout of three tab pages; most inputs are wired straight to
        /// Setdirty_call, and the rest go to handlers that also adjust related controls. The
        /// spinner ranges are 1 to 12 for POP3 tasks, 1 to 3 for retries, and 0 to 10 for the error
        /// threshold, whose minimum stays at the NumericUpDown default. chkRetryAfterError and
        /// chkEveryBetween run their handler on EnabledChanged as well as CheckedChanged, so
        /// disabling them also disables the controls that depend on them.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlServiceOptions));
            this.numericPop3Tasks = new System.Windows.Forms.NumericUpDown();
            this.groupboxTemplates = new System.Windows.Forms.GroupBox();
            this.cmbResetStandardTemplates = new System.Windows.Forms.ComboBox();
            this.lbActivateTempatesLanguage = new System.Windows.Forms.Label();
            this.txtSendLogMsgFromAddress = new System.Windows.Forms.TextBox();
            this.lbSenderAddressInside = new System.Windows.Forms.Label();
            this.txtSenderBounceMsgs = new System.Windows.Forms.TextBox();
            this.lbGoodIdeaPostmaster = new System.Windows.Forms.Label();
            this.lbSenderForSystemMessages = new System.Windows.Forms.Label();
            this.uctlEditTemplate = new ConfigProg.Controls.uctlDragButton();
            this.lbTemplates = new System.Windows.Forms.Label();
            this.cmbTemplateToEdit = new System.Windows.Forms.ComboBox();
            this.groupboxTempFolder = new System.Windows.Forms.GroupBox();
            this.cmdChooseTemp = new System.Windows.Forms.Button();
            this.txtTempFolder = new System.Windows.Forms.TextBox();
            this.lbTemporaryExtension = new System.Windows.Forms.Label();
            this.radioThisFolder = new System.Windows.Forms.RadioButton();
            this.radioDefault = new System.Windows.Forms.RadioButton();
            this.tabServiceOptions = new System.Windows.Forms.TabControl();
            this.tabpageSchedule = new System.Windows.Forms.TabPage();
            this.lbSwitchTab1 = new System.Windows.Forms.Label();
            this.groupboxCoordination = new System.Windows.Forms.GroupBox();
            this.radioInOutQBoth = new System.Windows.Forms.RadioButton();
            this.radioOutQIndependent = new System.Windows.Forms.RadioButton();
            this.groupboxOutgoingSend = new System.Windows.Forms.GroupBox();
            this.lbOgNotEnabled = new System.Windows.Forms.Label();
            this.timepickOgPriHigh = new System.Windows.Forms.DateTimePicker();
            this.timepickOgPriNormal = new System.Windows.Forms.DateTimePicker();
            this.timepickOgPriLow = new System.Windows.Forms.DateTimePicker();
            this.cmbOgPriHigh = new System.Windows.Forms.ComboBox();
            this.cmbOgPriNormal = new System.Windows.Forms.ComboBox();
            this.cmbOgPriLow = new System.Windows.Forms.ComboBox();
            this.lbOgPriHigh = new System.Windows.Forms.Label();
            this.lbOgPriNormal = new System.Windows.Forms.Label();
            this.lbOgPriLow = new System.Windows.Forms.Label();
            this.groupboxCollectIncoming = new System.Windows.Forms.GroupBox();
            this.lb24hourFormat = new System.Windows.Forms.Label();
            this.timepickRetryInterval = new System.Windows.Forms.DateTimePicker();
            this.lbRetryInterval = new System.Windows.Forms.Label();
            this.lbRetryTimes = new System.Windows.Forms.Label();
            this.numericMaxRetries = new System.Windows.Forms.NumericUpDown();
            this.chkRetryAfterError = new System.Windows.Forms.CheckBox();
            this.lbBetweenAnd = new System.Windows.Forms.Label();
            this.timepickBetweenHi = new System.Windows.Forms.DateTimePicker();
            this.timepickBetweenLo = new System.Windows.Forms.DateTimePicker();
            this.timepickEvery = new System.Windows.Forms.DateTimePicker();
            this.lb00Interval = new System.Windows.Forms.Label();
            this.chkEveryBetween = new System.Windows.Forms.CheckBox();
            this.cmdStartDownloadSession = new System.Windows.Forms.Button();
            this.radioConnectManual = new System.Windows.Forms.RadioButton();
            this.radioConnectEvery = new System.Windows.Forms.RadioButton();
            this.tabpageIncomingMail = new System.Windows.Forms.TabPage();
            this.lbSwitchTab2 = new System.Windows.Forms.Label();
            this.lbPop3Tasks = new System.Windows.Forms.Label();
            this.tabpageLogging = new System.Windows.Forms.TabPage();
            this.lbSwitchTab3 = new System.Windows.Forms.Label();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.chkSessionLogToDisk = new System.Windows.Forms.CheckBox();
            this.numericErrThresholdPop3Connect = new System.Windows.Forms.NumericUpDown();
            this.lbErrorCountThreshold = new System.Windows.Forms.Label();
            this.chkSessionLogOnlyIfError = new System.Windows.Forms.CheckBox();
            this.txtSessionLog4Xtern = new System.Windows.Forms.TextBox();
            this.lbSessionLog4Remote = new System.Windows.Forms.Label();
            this.cmdListRecips4SessionLog = new System.Windows.Forms.Button();
            this.lbSessionLog4Local = new System.Windows.Forms.Label();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.chkLogOutgSubject = new System.Windows.Forms.CheckBox();
            this.chkLogOutgTo = new System.Windows.Forms.CheckBox();
            this.chkLogOutgFrom = new System.Windows.Forms.CheckBox();
            this.chkLogIncOrigIP = new System.Windows.Forms.CheckBox();
            this.chkLogIncSubject = new System.Windows.Forms.CheckBox();
            this.chkLogIncTo = new System.Windows.Forms.CheckBox();
            this.chkLogIncFrom = new System.Windows.Forms.CheckBox();
            this.chkLogOutgDoIt = new System.Windows.Forms.CheckBox();
            this.chkLogIncDoIt = new System.Windows.Forms.CheckBox();
            this.chkLogConn = new System.Windows.Forms.CheckBox();
            this.radioLogMonthly = new System.Windows.Forms.RadioButton();
            this.radioLogDaily = new System.Windows.Forms.RadioButton();
            this.lbCreateLogFiles = new System.Windows.Forms.Label();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.lbCriticalEvents = new System.Windows.Forms.Label();
            this.chkEventlogConnErr = new System.Windows.Forms.CheckBox();
            this.chkEventlogConnOK = new System.Windows.Forms.CheckBox();
            this.chkEventlogStartConn = new System.Windows.Forms.CheckBox();
            this.timDisconnectFromServ = new System.Windows.Forms.Timer(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.numericPop3Tasks)).BeginInit();
            this.groupboxTemplates.SuspendLayout();
            this.groupboxTempFolder.SuspendLayout();
            this.tabServiceOptions.SuspendLayout();
            this.tabpageSchedule.SuspendLayout();
            this.groupboxCoordination.SuspendLayout();
            this.groupboxOutgoingSend.SuspendLayout();
            this.groupboxCollectIncoming.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericMaxRetries)).BeginInit();
            this.tabpageIncomingMail.SuspendLayout();
            this.tabpageLogging.SuspendLayout();
            this.groupBox3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericErrThresholdPop3Connect)).BeginInit();
            this.groupBox2.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // numericPop3Tasks
            // 
            this.numericPop3Tasks.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.numericPop3Tasks, "numericPop3Tasks");
            this.numericPop3Tasks.Maximum = new decimal(new int[] { 12, 0, 0, 0 });
            this.numericPop3Tasks.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
            this.numericPop3Tasks.Name = "numericPop3Tasks";
            this.numericPop3Tasks.Value = new decimal(new int[] { 1, 0, 0, 0 });
            this.numericPop3Tasks.ValueChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // groupboxTemplates
            // 
            resources.ApplyResources(this.groupboxTemplates, "groupboxTemplates");
            this.groupboxTemplates.Controls.Add(this.cmbResetStandardTemplates);
            this.groupboxTemplates.Controls.Add(this.lbActivateTempatesLanguage);
            this.groupboxTemplates.Controls.Add(this.txtSendLogMsgFromAddress);
            this.groupboxTemplates.Controls.Add(this.lbSenderAddressInside);
            this.groupboxTemplates.Controls.Add(this.txtSenderBounceMsgs);
            this.groupboxTemplates.Controls.Add(this.lbGoodIdeaPostmaster);
            this.groupboxTemplates.Controls.Add(this.lbSenderForSystemMessages);
            this.groupboxTemplates.Controls.Add(this.uctlEditTemplate);
            this.groupboxTemplates.Controls.Add(this.lbTemplates);
            this.groupboxTemplates.Controls.Add(this.cmbTemplateToEdit);
            this.groupboxTemplates.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxTemplates.Name = "groupboxTemplates";
            this.groupboxTemplates.TabStop = false;
            this.groupboxTemplates.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // cmbResetStandardTemplates
            // 
            resources.ApplyResources(this.cmbResetStandardTemplates, "cmbResetStandardTemplates");
            this.cmbResetStandardTemplates.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbResetStandardTemplates.FormattingEnabled = true;
            this.cmbResetStandardTemplates.Items.AddRange(new object[] {
            resources.GetString("cmbResetStandardTemplates.Items")});
            this.cmbResetStandardTemplates.Name = "cmbResetStandardTemplates";
            this.cmbResetStandardTemplates.SelectedIndexChanged += new System.EventHandler(this.cmbResetStandardTemplates_SelectedIndexChanged);
            // 
            // lbActivateTempatesLanguage
            // 
            resources.ApplyResources(this.lbActivateTempatesLanguage, "lbActivateTempatesLanguage");
            this.lbActivateTempatesLanguage.Name = "lbActivateTempatesLanguage";
            // 
            // txtSendLogMsgFromAddress
            // 
            resources.ApplyResources(this.txtSendLogMsgFromAddress, "txtSendLogMsgFromAddress");
            this.txtSendLogMsgFromAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtSendLogMsgFromAddress.Name = "txtSendLogMsgFromAddress";
            this.txtSendLogMsgFromAddress.TextChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // lbSenderAddressInside
            // 
            resources.ApplyResources(this.lbSenderAddressInside, "lbSenderAddressInside");
            this.lbSenderAddressInside.Name = "lbSenderAddressInside";
            // 
            // txtSenderBounceMsgs
            // 
            resources.ApplyResources(this.txtSenderBounceMsgs, "txtSenderBounceMsgs");
            this.txtSenderBounceMsgs.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtSenderBounceMsgs.Name = "txtSenderBounceMsgs";
            this.txtSenderBounceMsgs.TextChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // lbGoodIdeaPostmaster
            // 
            resources.ApplyResources(this.lbGoodIdeaPostmaster, "lbGoodIdeaPostmaster");
            this.lbGoodIdeaPostmaster.Name = "lbGoodIdeaPostmaster";
            // 
            // lbSenderForSystemMessages
            // 
            resources.ApplyResources(this.lbSenderForSystemMessages, "lbSenderForSystemMessages");
            this.lbSenderForSystemMessages.Name = "lbSenderForSystemMessages";
            // 
            // uctlEditTemplate
            // 
            resources.ApplyResources(this.uctlEditTemplate, "uctlEditTemplate");
            this.uctlEditTemplate.Name = "uctlEditTemplate";
            this.uctlEditTemplate.PfAlwaysUseTxtAssociation = false;
            this.uctlEditTemplate.PstrPathToFileToEdit = null;
            this.uctlEditTemplate.PstrToolTip = "To open this text in the editor of your choice, try to drag-and-drop this button to its window.";
            // 
            // lbTemplates
            // 
            resources.ApplyResources(this.lbTemplates, "lbTemplates");
            this.lbTemplates.Name = "lbTemplates";
            // 
            // cmbTemplateToEdit
            // 
            resources.ApplyResources(this.cmbTemplateToEdit, "cmbTemplateToEdit");
            this.cmbTemplateToEdit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbTemplateToEdit.FormattingEnabled = true;
            this.cmbTemplateToEdit.Name = "cmbTemplateToEdit";
            this.cmbTemplateToEdit.SelectedIndexChanged += new System.EventHandler(this.cmbTemplateToEdit_SelectedIndexChanged);
            // 
            // groupboxTempFolder
            // 
            resources.ApplyResources(this.groupboxTempFolder, "groupboxTempFolder");
            this.groupboxTempFolder.Controls.Add(this.cmdChooseTemp);
            this.groupboxTempFolder.Controls.Add(this.txtTempFolder);
            this.groupboxTempFolder.Controls.Add(this.lbTemporaryExtension);
            this.groupboxTempFolder.Controls.Add(this.radioThisFolder);
            this.groupboxTempFolder.Controls.Add(this.radioDefault);
            this.groupboxTempFolder.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxTempFolder.Name = "groupboxTempFolder";
            this.groupboxTempFolder.TabStop = false;
            this.groupboxTempFolder.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // cmdChooseTemp
            // 
            resources.ApplyResources(this.cmdChooseTemp, "cmdChooseTemp");
            this.cmdChooseTemp.Name = "cmdChooseTemp";
            this.cmdChooseTemp.UseVisualStyleBackColor = true;
            this.cmdChooseTemp.Click += new System.EventHandler(this.cmdChooseTemp_Click);
            // 
            // txtTempFolder
            // 
            resources.ApplyResources(this.txtTempFolder, "txtTempFolder");
            this.txtTempFolder.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
            this.txtTempFolder.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystemDirectories;
            this.txtTempFolder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtTempFolder.Name = "txtTempFolder";
            this.txtTempFolder.TextChanged += new System.EventHandler(this.txtTempFolder_TextChanged);
            // 
            // lbTemporaryExtension
            // 
            resources.ApplyResources(this.lbTemporaryExtension, "lbTemporaryExtension");
            this.lbTemporaryExtension.Name = "lbTemporaryExtension";
            // 
            // radioThisFolder
            // 
            resources.ApplyResources(this.radioThisFolder, "radioThisFolder");
            this.radioThisFolder.Name = "radioThisFolder";
            this.radioThisFolder.TabStop = true;
            this.radioThisFolder.UseVisualStyleBackColor = true;
            this.radioThisFolder.CheckedChanged += new System.EventHandler(this.radioThisFolder_CheckedChanged);
            // 
            // radioDefault
            // 
            resources.ApplyResources(this.radioDefault, "radioDefault");
            this.radioDefault.Name = "radioDefault";
            this.radioDefault.TabStop = true;
            this.radioDefault.UseVisualStyleBackColor = true;
            this.radioDefault.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // tabServiceOptions
            // 
            resources.ApplyResources(this.tabServiceOptions, "tabServiceOptions");
            this.tabServiceOptions.Controls.Add(this.tabpageSchedule);
            this.tabServiceOptions.Controls.Add(this.tabpageIncomingMail);
            this.tabServiceOptions.Controls.Add(this.tabpageLogging);
            this.tabServiceOptions.Name = "tabServiceOptions";
            this.tabServiceOptions.SelectedIndex = 0;
            this.tabServiceOptions.DrawItem += new System.Windows.Forms.DrawItemEventHandler(this.tabServiceOptions_DrawItem);
            this.tabServiceOptions.SelectedIndexChanged += new System.EventHandler(this.tabServiceOptions_SelectedIndexChanged);
            // 
            // tabpageSchedule
            // 
            this.tabpageSchedule.BackColor = System.Drawing.Color.White;
            this.tabpageSchedule.Controls.Add(this.lbSwitchTab1);
            this.tabpageSchedule.Controls.Add(this.groupboxCoordination);
            this.tabpageSchedule.Controls.Add(this.groupboxOutgoingSend);
            this.tabpageSchedule.Controls.Add(this.groupboxCollectIncoming);
            resources.ApplyResources(this.tabpageSchedule, "tabpageSchedule");
            this.tabpageSchedule.Name = "tabpageSchedule";
            // 
            // lbSwitchTab1
            // 
            this.lbSwitchTab1.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.lbSwitchTab1, "lbSwitchTab1");
            this.lbSwitchTab1.Name = "lbSwitchTab1";
            // 
            // groupboxCoordination
            // 
            resources.ApplyResources(this.groupboxCoordination, "groupboxCoordination");
            this.groupboxCoordination.Controls.Add(this.radioInOutQBoth);
            this.groupboxCoordination.Controls.Add(this.radioOutQIndependent);
            this.groupboxCoordination.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxCoordination.Name = "groupboxCoordination";
            this.groupboxCoordination.TabStop = false;
            this.groupboxCoordination.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // radioInOutQBoth
            // 
            resources.ApplyResources(this.radioInOutQBoth, "radioInOutQBoth");
            this.radioInOutQBoth.Name = "radioInOutQBoth";
            this.radioInOutQBoth.TabStop = true;
            this.radioInOutQBoth.UseVisualStyleBackColor = true;
            this.radioInOutQBoth.CheckedChanged += new System.EventHandler(this.radioSequence_CheckedChanged);
            // 
            // radioOutQIndependent
            // 
            resources.ApplyResources(this.radioOutQIndependent, "radioOutQIndependent");
            this.radioOutQIndependent.Name = "radioOutQIndependent";
            this.radioOutQIndependent.TabStop = true;
            this.radioOutQIndependent.UseVisualStyleBackColor = true;
            this.radioOutQIndependent.CheckedChanged += new System.EventHandler(this.radioSequence_CheckedChanged);
            // 
            // groupboxOutgoingSend
            // 
            resources.ApplyResources(this.groupboxOutgoingSend, "groupboxOutgoingSend");
            this.groupboxOutgoingSend.Controls.Add(this.lbOgNotEnabled);
            this.groupboxOutgoingSend.Controls.Add(this.timepickOgPriHigh);
            this.groupboxOutgoingSend.Controls.Add(this.timepickOgPriNormal);
            this.groupboxOutgoingSend.Controls.Add(this.timepickOgPriLow);
            this.groupboxOutgoingSend.Controls.Add(this.cmbOgPriHigh);
            this.groupboxOutgoingSend.Controls.Add(this.cmbOgPriNormal);
            this.groupboxOutgoingSend.Controls.Add(this.cmbOgPriLow);
            this.groupboxOutgoingSend.Controls.Add(this.lbOgPriHigh);
            this.groupboxOutgoingSend.Controls.Add(this.lbOgPriNormal);
            this.groupboxOutgoingSend.Controls.Add(this.lbOgPriLow);
            this.groupboxOutgoingSend.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxOutgoingSend.Name = "groupboxOutgoingSend";
            this.groupboxOutgoingSend.TabStop = false;
            this.groupboxOutgoingSend.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // lbOgNotEnabled
            // 
            resources.ApplyResources(this.lbOgNotEnabled, "lbOgNotEnabled");
            this.lbOgNotEnabled.Name = "lbOgNotEnabled";
            // 
            // timepickOgPriHigh
            // 
            resources.ApplyResources(this.timepickOgPriHigh, "timepickOgPriHigh");
            this.timepickOgPriHigh.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.timepickOgPriHigh.Name = "timepickOgPriHigh";
            this.timepickOgPriHigh.ShowUpDown = true;
            this.timepickOgPriHigh.ValueChanged += new System.EventHandler(this.timepickOgPriHigh_ValueChanged);
            // 
            // timepickOgPriNormal
            // 
            resources.ApplyResources(this.timepickOgPriNormal, "timepickOgPriNormal");
            this.timepickOgPriNormal.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.timepickOgPriNormal.Name = "timepickOgPriNormal";
            this.timepickOgPriNormal.ShowUpDown = true;
            this.timepickOgPriNormal.ValueChanged += new System.EventHandler(this.timepickOgPriNormal_ValueChanged);
            // 
            // timepickOgPriLow
            // 
            resources.ApplyResources(this.timepickOgPriLow, "timepickOgPriLow");
            this.timepickOgPriLow.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.timepickOgPriLow.Name = "timepickOgPriLow";
            this.timepickOgPriLow.ShowUpDown = true;
            this.timepickOgPriLow.ValueChanged += new System.EventHandler(this.timepickOgPriLow_ValueChanged);
            // 
            // cmbOgPriHigh
            // 
            this.cmbOgPriHigh.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            resources.ApplyResources(this.cmbOgPriHigh, "cmbOgPriHigh");
            this.cmbOgPriHigh.FormattingEnabled = true;
            this.cmbOgPriHigh.Name = "cmbOgPriHigh";
            this.cmbOgPriHigh.SelectedIndexChanged += new System.EventHandler(this.cmbOgPriHigh_SelectedIndexChanged);
            // 
            // cmbOgPriNormal
            // 
            this.cmbOgPriNormal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            resources.ApplyResources(this.cmbOgPriNormal, "cmbOgPriNormal");
            this.cmbOgPriNormal.FormattingEnabled = true;
            this.cmbOgPriNormal.Name = "cmbOgPriNormal";
            this.cmbOgPriNormal.SelectedIndexChanged += new System.EventHandler(this.cmbOgPriNormal_SelectedIndexChanged);
            // 
            // cmbOgPriLow
            // 
            this.cmbOgPriLow.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            resources.ApplyResources(this.cmbOgPriLow, "cmbOgPriLow");
            this.cmbOgPriLow.FormattingEnabled = true;
            this.cmbOgPriLow.Name = "cmbOgPriLow";
            this.cmbOgPriLow.SelectedIndexChanged += new System.EventHandler(this.cmbOgPriLow_SelectedIndexChanged);
            // 
            // lbOgPriHigh
            // 
            resources.ApplyResources(this.lbOgPriHigh, "lbOgPriHigh");
            this.lbOgPriHigh.Name = "lbOgPriHigh";
            // 
            // lbOgPriNormal
            // 
            resources.ApplyResources(this.lbOgPriNormal, "lbOgPriNormal");
            this.lbOgPriNormal.Name = "lbOgPriNormal";
            // 
            // lbOgPriLow
            // 
            resources.ApplyResources(this.lbOgPriLow, "lbOgPriLow");
            this.lbOgPriLow.Name = "lbOgPriLow";
            // 
            // groupboxCollectIncoming
            // 
            resources.ApplyResources(this.groupboxCollectIncoming, "groupboxCollectIncoming");
            this.groupboxCollectIncoming.Controls.Add(this.lb24hourFormat);
            this.groupboxCollectIncoming.Controls.Add(this.timepickRetryInterval);
            this.groupboxCollectIncoming.Controls.Add(this.lbRetryInterval);
            this.groupboxCollectIncoming.Controls.Add(this.lbRetryTimes);
            this.groupboxCollectIncoming.Controls.Add(this.numericMaxRetries);
            this.groupboxCollectIncoming.Controls.Add(this.chkRetryAfterError);
            this.groupboxCollectIncoming.Controls.Add(this.lbBetweenAnd);
            this.groupboxCollectIncoming.Controls.Add(this.timepickBetweenHi);
            this.groupboxCollectIncoming.Controls.Add(this.timepickBetweenLo);
            this.groupboxCollectIncoming.Controls.Add(this.timepickEvery);
            this.groupboxCollectIncoming.Controls.Add(this.lb00Interval);
            this.groupboxCollectIncoming.Controls.Add(this.chkEveryBetween);
            this.groupboxCollectIncoming.Controls.Add(this.cmdStartDownloadSession);
            this.groupboxCollectIncoming.Controls.Add(this.radioConnectManual);
            this.groupboxCollectIncoming.Controls.Add(this.radioConnectEvery);
            this.groupboxCollectIncoming.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxCollectIncoming.Name = "groupboxCollectIncoming";
            this.groupboxCollectIncoming.TabStop = false;
            this.groupboxCollectIncoming.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // lb24hourFormat
            // 
            resources.ApplyResources(this.lb24hourFormat, "lb24hourFormat");
            this.lb24hourFormat.Name = "lb24hourFormat";
            // 
            // timepickRetryInterval
            // 
            resources.ApplyResources(this.timepickRetryInterval, "timepickRetryInterval");
            this.timepickRetryInterval.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.timepickRetryInterval.Name = "timepickRetryInterval";
            this.timepickRetryInterval.ShowUpDown = true;
            this.timepickRetryInterval.ValueChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // lbRetryInterval
            // 
            resources.ApplyResources(this.lbRetryInterval, "lbRetryInterval");
            this.lbRetryInterval.Name = "lbRetryInterval";
            // 
            // lbRetryTimes
            // 
            resources.ApplyResources(this.lbRetryTimes, "lbRetryTimes");
            this.lbRetryTimes.Name = "lbRetryTimes";
            // 
            // numericMaxRetries
            // 
            resources.ApplyResources(this.numericMaxRetries, "numericMaxRetries");
            this.numericMaxRetries.Maximum = new decimal(new int[] { 3, 0, 0, 0 });
            this.numericMaxRetries.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
            this.numericMaxRetries.Name = "numericMaxRetries";
            this.numericMaxRetries.Value = new decimal(new int[] { 1, 0, 0, 0 });
            this.numericMaxRetries.ValueChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // chkRetryAfterError
            // 
            resources.ApplyResources(this.chkRetryAfterError, "chkRetryAfterError");
            this.chkRetryAfterError.Name = "chkRetryAfterError";
            this.chkRetryAfterError.UseVisualStyleBackColor = true;
            this.chkRetryAfterError.CheckedChanged += new System.EventHandler(this.chkRetryAfterError_CheckedChanged);
            this.chkRetryAfterError.EnabledChanged += new System.EventHandler(this.chkRetryAfterError_CheckedChanged);
            // 
            // lbBetweenAnd
            // 
            resources.ApplyResources(this.lbBetweenAnd, "lbBetweenAnd");
            this.lbBetweenAnd.Name = "lbBetweenAnd";
            // 
            // timepickBetweenHi
            // 
            resources.ApplyResources(this.timepickBetweenHi, "timepickBetweenHi");
            this.timepickBetweenHi.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.timepickBetweenHi.Name = "timepickBetweenHi";
            this.timepickBetweenHi.ShowUpDown = true;
            this.timepickBetweenHi.ValueChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // timepickBetweenLo
            // 
            resources.ApplyResources(this.timepickBetweenLo, "timepickBetweenLo");
            this.timepickBetweenLo.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.timepickBetweenLo.Name = "timepickBetweenLo";
            this.timepickBetweenLo.ShowUpDown = true;
            this.timepickBetweenLo.ValueChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // timepickEvery
            // 
            resources.ApplyResources(this.timepickEvery, "timepickEvery");
            this.timepickEvery.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.timepickEvery.Name = "timepickEvery";
            this.timepickEvery.ShowUpDown = true;
            this.timepickEvery.ValueChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // lb00Interval
            // 
            resources.ApplyResources(this.lb00Interval, "lb00Interval");
            this.lb00Interval.Name = "lb00Interval";
            // 
            // chkEveryBetween
            // 
            resources.ApplyResources(this.chkEveryBetween, "chkEveryBetween");
            this.chkEveryBetween.Name = "chkEveryBetween";
            this.chkEveryBetween.UseVisualStyleBackColor = true;
            this.chkEveryBetween.CheckedChanged += new System.EventHandler(this.chkEveryBetween_CheckedChanged);
            this.chkEveryBetween.EnabledChanged += new System.EventHandler(this.chkEveryBetween_CheckedChanged);
            // 
            // cmdStartDownloadSession
            // 
            resources.ApplyResources(this.cmdStartDownloadSession, "cmdStartDownloadSession");
            this.cmdStartDownloadSession.Name = "cmdStartDownloadSession";
            this.cmdStartDownloadSession.UseVisualStyleBackColor = true;
            this.cmdStartDownloadSession.Click += new System.EventHandler(this.cmdStartDownloadSession_Click);
            // 
            // radioConnectManual
            // 
            resources.ApplyResources(this.radioConnectManual, "radioConnectManual");
            this.radioConnectManual.Name = "radioConnectManual";
            this.radioConnectManual.TabStop = true;
            this.radioConnectManual.UseVisualStyleBackColor = true;
            this.radioConnectManual.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // radioConnectEvery
            // 
            resources.ApplyResources(this.radioConnectEvery, "radioConnectEvery");
            this.radioConnectEvery.Name = "radioConnectEvery";
            this.radioConnectEvery.TabStop = true;
            this.radioConnectEvery.UseVisualStyleBackColor = true;
            this.radioConnectEvery.CheckedChanged += new System.EventHandler(this.radioConnectEvery_CheckedChanged);
            // 
            // tabpageIncomingMail
            // 
            this.tabpageIncomingMail.BackColor = System.Drawing.Color.White;
            this.tabpageIncomingMail.Controls.Add(this.lbSwitchTab2);
            this.tabpageIncomingMail.Controls.Add(this.lbPop3Tasks);
            this.tabpageIncomingMail.Controls.Add(this.numericPop3Tasks);
            this.tabpageIncomingMail.Controls.Add(this.groupboxTempFolder);
            this.tabpageIncomingMail.Controls.Add(this.groupboxTemplates);
            resources.ApplyResources(this.tabpageIncomingMail, "tabpageIncomingMail");
            this.tabpageIncomingMail.Name = "tabpageIncomingMail";
            // 
            // lbSwitchTab2
            // 
            this.lbSwitchTab2.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.lbSwitchTab2, "lbSwitchTab2");
            this.lbSwitchTab2.Name = "lbSwitchTab2";
            // 
            // lbPop3Tasks
            // 
            resources.ApplyResources(this.lbPop3Tasks, "lbPop3Tasks");
            this.lbPop3Tasks.Name = "lbPop3Tasks";
            // 
            // tabpageLogging
            // 
            this.tabpageLogging.BackColor = System.Drawing.Color.White;
            this.tabpageLogging.Controls.Add(this.lbSwitchTab3);
            this.tabpageLogging.Controls.Add(this.groupBox3);
            this.tabpageLogging.Controls.Add(this.groupBox2);
            this.tabpageLogging.Controls.Add(this.groupBox1);
            resources.ApplyResources(this.tabpageLogging, "tabpageLogging");
            this.tabpageLogging.Name = "tabpageLogging";
            // 
            // lbSwitchTab3
            // 
            this.lbSwitchTab3.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.lbSwitchTab3, "lbSwitchTab3");
            this.lbSwitchTab3.Name = "lbSwitchTab3";
            // 
            // groupBox3
            // 
            resources.ApplyResources(this.groupBox3, "groupBox3");
            this.groupBox3.Controls.Add(this.chkSessionLogToDisk);
            this.groupBox3.Controls.Add(this.numericErrThresholdPop3Connect);
            this.groupBox3.Controls.Add(this.lbErrorCountThreshold);
            this.groupBox3.Controls.Add(this.chkSessionLogOnlyIfError);
            this.groupBox3.Controls.Add(this.txtSessionLog4Xtern);
            this.groupBox3.Controls.Add(this.lbSessionLog4Remote);
            this.groupBox3.Controls.Add(this.cmdListRecips4SessionLog);
            this.groupBox3.Controls.Add(this.lbSessionLog4Local);
            this.groupBox3.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.TabStop = false;
            this.groupBox3.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // chkSessionLogToDisk
            // 
            resources.ApplyResources(this.chkSessionLogToDisk, "chkSessionLogToDisk");
            this.chkSessionLogToDisk.Name = "chkSessionLogToDisk";
            this.chkSessionLogToDisk.UseVisualStyleBackColor = true;
            this.chkSessionLogToDisk.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // numericErrThresholdPop3Connect
            // 
            this.numericErrThresholdPop3Connect.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.numericErrThresholdPop3Connect, "numericErrThresholdPop3Connect");
            this.numericErrThresholdPop3Connect.Maximum = new decimal(new int[] { 10, 0, 0, 0 });
            this.numericErrThresholdPop3Connect.Name = "numericErrThresholdPop3Connect";
            this.numericErrThresholdPop3Connect.ValueChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // lbErrorCountThreshold
            // 
            resources.ApplyResources(this.lbErrorCountThreshold, "lbErrorCountThreshold");
            this.lbErrorCountThreshold.Name = "lbErrorCountThreshold";
            // 
            // chkSessionLogOnlyIfError
            // 
            resources.ApplyResources(this.chkSessionLogOnlyIfError, "chkSessionLogOnlyIfError");
            this.chkSessionLogOnlyIfError.Name = "chkSessionLogOnlyIfError";
            this.chkSessionLogOnlyIfError.UseVisualStyleBackColor = true;
            this.chkSessionLogOnlyIfError.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // txtSessionLog4Xtern
            // 
            resources.ApplyResources(this.txtSessionLog4Xtern, "txtSessionLog4Xtern");
            this.txtSessionLog4Xtern.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtSessionLog4Xtern.Name = "txtSessionLog4Xtern";
            this.txtSessionLog4Xtern.TextChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // lbSessionLog4Remote
            // 
            resources.ApplyResources(this.lbSessionLog4Remote, "lbSessionLog4Remote");
            this.lbSessionLog4Remote.Name = "lbSessionLog4Remote";
            // 
            // cmdListRecips4SessionLog
            // 
            resources.ApplyResources(this.cmdListRecips4SessionLog, "cmdListRecips4SessionLog");
            this.cmdListRecips4SessionLog.Name = "cmdListRecips4SessionLog";
            this.cmdListRecips4SessionLog.UseVisualStyleBackColor = true;
            this.cmdListRecips4SessionLog.Click += new System.EventHandler(this.cmdListRecips4SessionLog_Click);
            // 
            // lbSessionLog4Local
            // 
            resources.ApplyResources(this.lbSessionLog4Local, "lbSessionLog4Local");
            this.lbSessionLog4Local.Name = "lbSessionLog4Local";
            // 
            // groupBox2
            // 
            resources.ApplyResources(this.groupBox2, "groupBox2");
            this.groupBox2.Controls.Add(this.chkLogOutgSubject);
            this.groupBox2.Controls.Add(this.chkLogOutgTo);
            this.groupBox2.Controls.Add(this.chkLogOutgFrom);
            this.groupBox2.Controls.Add(this.chkLogIncOrigIP);
            this.groupBox2.Controls.Add(this.chkLogIncSubject);
            this.groupBox2.Controls.Add(this.chkLogIncTo);
            this.groupBox2.Controls.Add(this.chkLogIncFrom);
            this.groupBox2.Controls.Add(this.chkLogOutgDoIt);
            this.groupBox2.Controls.Add(this.chkLogIncDoIt);
            this.groupBox2.Controls.Add(this.chkLogConn);
            this.groupBox2.Controls.Add(this.radioLogMonthly);
            this.groupBox2.Controls.Add(this.radioLogDaily);
            this.groupBox2.Controls.Add(this.lbCreateLogFiles);
            this.groupBox2.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.TabStop = false;
            this.groupBox2.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // chkLogOutgSubject
            // 
            resources.ApplyResources(this.chkLogOutgSubject, "chkLogOutgSubject");
            this.chkLogOutgSubject.Name = "chkLogOutgSubject";
            this.chkLogOutgSubject.UseVisualStyleBackColor = true;
            this.chkLogOutgSubject.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // chkLogOutgTo
            // 
            resources.ApplyResources(this.chkLogOutgTo, "chkLogOutgTo");
            this.chkLogOutgTo.Name = "chkLogOutgTo";
            this.chkLogOutgTo.UseVisualStyleBackColor = true;
            this.chkLogOutgTo.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // chkLogOutgFrom
            // 
            resources.ApplyResources(this.chkLogOutgFrom, "chkLogOutgFrom");
            this.chkLogOutgFrom.Name = "chkLogOutgFrom";
            this.chkLogOutgFrom.UseVisualStyleBackColor = true;
            this.chkLogOutgFrom.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // chkLogIncOrigIP
            // 
            resources.ApplyResources(this.chkLogIncOrigIP, "chkLogIncOrigIP");
            this.chkLogIncOrigIP.Name = "chkLogIncOrigIP";
            this.chkLogIncOrigIP.UseVisualStyleBackColor = true;
            this.chkLogIncOrigIP.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // chkLogIncSubject
            // 
            resources.ApplyResources(this.chkLogIncSubject, "chkLogIncSubject");
            this.chkLogIncSubject.Name = "chkLogIncSubject";
            this.chkLogIncSubject.UseVisualStyleBackColor = true;
            this.chkLogIncSubject.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // chkLogIncTo
            // 
            resources.ApplyResources(this.chkLogIncTo, "chkLogIncTo");
            this.chkLogIncTo.Name = "chkLogIncTo";
            this.chkLogIncTo.UseVisualStyleBackColor = true;
            this.chkLogIncTo.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // chkLogIncFrom
            // 
            resources.ApplyResources(this.chkLogIncFrom, "chkLogIncFrom");
            this.chkLogIncFrom.Name = "chkLogIncFrom";
            this.chkLogIncFrom.UseVisualStyleBackColor = true;
            this.chkLogIncFrom.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // chkLogOutgDoIt
            // 
            resources.ApplyResources(this.chkLogOutgDoIt, "chkLogOutgDoIt");
            this.chkLogOutgDoIt.Name = "chkLogOutgDoIt";
            this.chkLogOutgDoIt.UseVisualStyleBackColor = true;
            this.chkLogOutgDoIt.CheckedChanged += new System.EventHandler(this.chkLogOutgDoIt_CheckedChanged);
            // 
            // chkLogIncDoIt
            // 
            resources.ApplyResources(this.chkLogIncDoIt, "chkLogIncDoIt");
            this.chkLogIncDoIt.Name = "chkLogIncDoIt";
            this.chkLogIncDoIt.UseVisualStyleBackColor = true;
            this.chkLogIncDoIt.CheckedChanged += new System.EventHandler(this.chkLogIncDoIt_CheckedChanged);
            // 
            // chkLogConn
            // 
            resources.ApplyResources(this.chkLogConn, "chkLogConn");
            this.chkLogConn.Name = "chkLogConn";
            this.chkLogConn.UseVisualStyleBackColor = true;
            this.chkLogConn.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // radioLogMonthly
            // 
            resources.ApplyResources(this.radioLogMonthly, "radioLogMonthly");
            this.radioLogMonthly.Name = "radioLogMonthly";
            this.radioLogMonthly.TabStop = true;
            this.radioLogMonthly.UseVisualStyleBackColor = true;
            this.radioLogMonthly.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // radioLogDaily
            // 
            resources.ApplyResources(this.radioLogDaily, "radioLogDaily");
            this.radioLogDaily.Name = "radioLogDaily";
            this.radioLogDaily.TabStop = true;
            this.radioLogDaily.UseVisualStyleBackColor = true;
            this.radioLogDaily.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // lbCreateLogFiles
            // 
            resources.ApplyResources(this.lbCreateLogFiles, "lbCreateLogFiles");
            this.lbCreateLogFiles.Name = "lbCreateLogFiles";
            // 
            // groupBox1
            // 
            resources.ApplyResources(this.groupBox1, "groupBox1");
            this.groupBox1.Controls.Add(this.lbCriticalEvents);
            this.groupBox1.Controls.Add(this.chkEventlogConnErr);
            this.groupBox1.Controls.Add(this.chkEventlogConnOK);
            this.groupBox1.Controls.Add(this.chkEventlogStartConn);
            this.groupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.TabStop = false;
            this.groupBox1.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // lbCriticalEvents
            // 
            resources.ApplyResources(this.lbCriticalEvents, "lbCriticalEvents");
            this.lbCriticalEvents.Name = "lbCriticalEvents";
            // 
            // chkEventlogConnErr
            // 
            resources.ApplyResources(this.chkEventlogConnErr, "chkEventlogConnErr");
            this.chkEventlogConnErr.Name = "chkEventlogConnErr";
            this.chkEventlogConnErr.UseVisualStyleBackColor = true;
            this.chkEventlogConnErr.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // chkEventlogConnOK
            // 
            resources.ApplyResources(this.chkEventlogConnOK, "chkEventlogConnOK");
            this.chkEventlogConnOK.Name = "chkEventlogConnOK";
            this.chkEventlogConnOK.UseVisualStyleBackColor = true;
            this.chkEventlogConnOK.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // chkEventlogStartConn
            // 
            resources.ApplyResources(this.chkEventlogStartConn, "chkEventlogStartConn");
            this.chkEventlogStartConn.Name = "chkEventlogStartConn";
            this.chkEventlogStartConn.UseVisualStyleBackColor = true;
            this.chkEventlogStartConn.CheckedChanged += new System.EventHandler(this.Setdirty_call);
            // 
            // timDisconnectFromServ
            // 
            this.timDisconnectFromServ.Tick += new System.EventHandler(this.timDisconnectFromServ_Tick);
            // 
            // uctlServiceOptions
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.tabServiceOptions);
            this.Name = "uctlServiceOptions";
            ((System.ComponentModel.ISupportInitialize)(this.numericPop3Tasks)).EndInit();
            this.groupboxTemplates.ResumeLayout(false);
            this.groupboxTemplates.PerformLayout();
            this.groupboxTempFolder.ResumeLayout(false);
            this.groupboxTempFolder.PerformLayout();
            this.tabServiceOptions.ResumeLayout(false);
            this.tabpageSchedule.ResumeLayout(false);
            this.groupboxCoordination.ResumeLayout(false);
            this.groupboxOutgoingSend.ResumeLayout(false);
            this.groupboxOutgoingSend.PerformLayout();
            this.groupboxCollectIncoming.ResumeLayout(false);
            this.groupboxCollectIncoming.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericMaxRetries)).EndInit();
            this.tabpageIncomingMail.ResumeLayout(false);
            this.tabpageIncomingMail.PerformLayout();
            this.tabpageLogging.ResumeLayout(false);
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericErrThresholdPop3Connect)).EndInit();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);
        }
        #endregion

        #region methods
        /// <summary>
        /// Copies the stored options into the controls. Setting values here fires the same handlers
        /// as user edits, so loading can mark the page dirty and raise SettingsChanged.
        /// </summary>
        public override void M_DisplayConfig()
        {
            COptions oOptions = moPmgConfig.POptions;

            if (oOptions.PSchedule.PfConnectEvery)
            {
                radioConnectEvery.Checked = true;
            }
            else
            {
                radioConnectManual.Checked = true;
            }
            // Stored intervals are TimeSpans, and adding one to MinDate gives a picker value whose
            // TimeOfDay reads back the same span: 00:15:00 shows as 00:15, and M_Commit stores
            // 00:15:00 again.
            timepickEvery.Value = timepickEvery.MinDate.Add(oOptions.PSchedule.PtimConnectEvery);
            chkEveryBetween.Checked = oOptions.PSchedule.P_fBetweenPeriod;
            // The window bounds are stored as DateTimes, so only their time of day is shown.
            timepickBetweenLo.Value = timepickBetweenLo.MinDate.Add(oOptions.PSchedule.P_timBetweenLow.TimeOfDay);
            timepickBetweenHi.Value = timepickBetweenHi.MinDate.Add(oOptions.PSchedule.P_timBetweenHigh.TimeOfDay);

            // Checking the stored sequence radio fires radioSequence_CheckedChanged, which refills
            // the three combos and resets the delays to its defaults. The calls below then refill
            // the combos with the stored choices, and the stored delays overwrite those defaults,
            // so this line must stay before them.
            marrSequence[(int)oOptions.PSchedule.P_enumSequence].Checked = true;

            // Each combo is filled from Never upward here, so every option of the current mode is
            // offered; the limits between neighbouring priorities are applied only when a
            // lower-priority combo changes.
            SchedOutgoingFillCombo(cmbOgPriHigh, timepickOgPriHigh,
                COptions.CSchedule.SendOutQ.Never, oOptions.PSchedule.P_enumSendHighPriOption, radioOutQIndependent.Checked);
            SchedOutgoingFillCombo(cmbOgPriNormal, timepickOgPriNormal,
                COptions.CSchedule.SendOutQ.Never, oOptions.PSchedule.P_enumSendNormalPriOption, radioOutQIndependent.Checked);
            SchedOutgoingFillCombo(cmbOgPriLow, timepickOgPriLow,
                COptions.CSchedule.SendOutQ.Never, oOptions.PSchedule.P_enumSendLowPriOption, radioOutQIndependent.Checked);

            // Set in low, normal, high order; each ValueChanged runs timeScrollCheckNeighbors, so
            // a stored normal delay longer than the low delay lifts an enabled low picker to
            // match.
            timepickOgPriLow.Value = timepickOgPriLow.MinDate.Add(oOptions.PSchedule.P_timDelayLowPri);
            timepickOgPriNormal.Value = timepickOgPriNormal.MinDate.Add(oOptions.PSchedule.P_timDelayNormalPri);
            timepickOgPriHigh.Value = timepickOgPriHigh.MinDate.Add(oOptions.PSchedule.P_timDelayHighPri);

            // A count of 0 means retries are off, but the spinner needs a value from 1 to 3, so
            // the count is clamped. A stored 0 shows an unchecked box with 1, and a stored 5 shows
            // 3, which is what a later commit stores.
            chkRetryAfterError.Checked = (oOptions.PSchedule.P_MaxRetries > 0);
            numericMaxRetries.Value = (oOptions.PSchedule.P_MaxRetries < numericMaxRetries.Minimum ? numericMaxRetries.Minimum
                    : (oOptions.PSchedule.P_MaxRetries > numericMaxRetries.Maximum ? numericMaxRetries.Maximum
                    : oOptions.PSchedule.P_MaxRetries));
            timepickRetryInterval.Value = timepickRetryInterval.MinDate.Add(oOptions.PSchedule.P_timRetryDelay);

            CLicensePmg oLicensePmg = moPmgConfig.PLicensePmg;

            // Without the multitask licence the task count is locked. A stored count above 1 is
            // reset to 1 in the configuration itself, after a warning and before any commit.
            lbPop3Tasks.Enabled = oLicensePmg.P_AllowMultitask;
            numericPop3Tasks.Enabled = oLicensePmg.P_AllowMultitask;
            if (!oLicensePmg.P_AllowMultitask && moPmgConfig.PPop3Accounts.PintNbPop3Tasks > 1)
            {
                MessageBox.Show(this.FindForm(),
                    string.Format(Properties.Resources.SRVOPT_TooManyConcurrentTasks, moPmgConfig.PPop3Accounts.PintNbPop3Tasks),
                    lbPop3Tasks.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                moPmgConfig.PPop3Accounts.PintNbPop3Tasks = 1;
            }
            // Clamped to the spinner's maximum of 12, so a stored 20 is displayed as 12.
            numericPop3Tasks.Value = Math.Min(moPmgConfig.PPop3Accounts.PintNbPop3Tasks, numericPop3Tasks.Maximum);

            FillTemplatesList();
            uctlConfig.CTemplateSwitchLanguage.AddItemsToCombobox(cmbResetStandardTemplates);
            // Resetting templates is unavailable when the configuration folder came from the
            // command line.
            cmbResetStandardTemplates.Enabled = !moPmgConfig.PConfig.PConfigFolderFromCommandLine;

            txtSendLogMsgFromAddress.Text = oOptions.PLogging.PstrSendLogMsgFromAddr;
            txtSenderBounceMsgs.Text = moPmgConfig.PPop3Accounts.PstrBounceMsgSender;
            txtTempFolder.Text = moPmgConfig.PPop3Accounts.PstrTempFolder;
            txtTempFolder.Enabled = !moPmgConfig.PConfig.PConfigFolderFromCommandLine;
            // Chooses the default or the custom folder radio from whether the stored path is
            // empty.
            TempFolderChoice(moPmgConfig.PPop3Accounts.PstrTempFolder);

            chkEventlogStartConn.Checked = oOptions.PLogging.PfEventlogStartConn;
            chkEventlogConnOK.Checked = oOptions.PLogging.PfEventlogEndConnOK;
            chkEventlogConnErr.Checked = oOptions.PLogging.PfEventlogEndConnErr;

            chkLogConn.Checked = oOptions.PLogging.PLogSession;
            // The loops run over the stored array lengths, so those arrays must not be longer than
            // marrLogInc (5 entries) or marrLogOutg (4 entries).
            for (int nLogIncCnt = 0; nLogIncCnt < oOptions.PLogging.PLogIncoming.Length; nLogIncCnt++)
            {
                marrLogInc[nLogIncCnt].Checked = oOptions.PLogging.PLogIncoming[nLogIncCnt];
            }
            for (int nLogOutgCnt = 0; nLogOutgCnt < oOptions.PLogging.PLogOutgoing.Length; nLogOutgCnt++)
            {
                marrLogOutg[nLogOutgCnt].Checked = oOptions.PLogging.PLogOutgoing[nLogOutgCnt];
            }
            // The stored period enum, cast to int, selects the radio to check.
            marrLogPeriod[(int)oOptions.PLogging.PLogPeriod].Checked = true;
            txtSessionLog4Xtern.Text = oOptions.PLogging.PSendLogMsgXtern;
            chkSessionLogOnlyIfError.Checked = oOptions.PLogging.PSendLogMsgOnlyIfError;
            // Clamped into 0 to 10 like the retry count; for example, a stored 12 shows as 10.
            numericErrThresholdPop3Connect.Value = (oOptions.PLogging.PintConnectErrorThreshold < numericErrThresholdPop3Connect.Minimum ? numericErrThresholdPop3Connect.Minimum
                    : (oOptions.PLogging.PintConnectErrorThreshold > numericErrThresholdPop3Connect.Maximum ? numericErrThresholdPop3Connect.Maximum
                    : oOptions.PLogging.PintConnectErrorThreshold));
            // The designer text acts as a format string, and its placeholder receives the Log
            // subfolder of the configuration folder.
            chkSessionLogToDisk.Text = string.Format(chkSessionLogToDisk.Text, Path.Combine(moPmgConfig.PConfig.PConfigFolder, "Log"));
            chkSessionLogToDisk.Checked = oOptions.PLogging.PSessionLogToDisk;

            SetHelptopicID(cmbTemplateToEdit, 737);
        }

        /// <summary>
        /// Called by the host to move keyboard focus to this page's tab control.
        /// </summary>
        public override void M_SetFocusToTab()
        {
            tabServiceOptions.Focus();
        }

        /// <summary>
        /// Rebuilds one priority combo and selects the entry whose value equals selectItemData; if
        /// no entry matches, nothing is selected. In independent mode only FreezeInQ and
        /// Immediately can be offered, and otherwise Never, FreezeInQ and Immediately.
        /// firstItemData drops the options that rank below it in the enum, which is how a
        /// lower-priority choice limits the next higher one.
        /// </summary>
        private void SchedOutgoingFillCombo(ComboBox combo, DateTimePicker timescroll,
            COptions.CSchedule.SendOutQ firstItemData, COptions.CSchedule.SendOutQ selectItemData, bool fOutQIndependent)
        {
            combo.Items.Clear();
            if (fOutQIndependent)
            {
                if (firstItemData <= COptions.CSchedule.SendOutQ.FreezeInQ)
                {
                    combo.Items.Add(new CSchedOutgoingItem(Properties.Resources.SRVOPT_OutQ_FreezeInQ, COptions.CSchedule.SendOutQ.FreezeInQ));
                }
                combo.Items.Add(new CSchedOutgoingItem(Properties.Resources.SRVOPT_OutQ_Immediately, COptions.CSchedule.SendOutQ.Immediately));
                timescroll.Enabled = false;
            }
            else
            {
                if (firstItemData <= COptions.CSchedule.SendOutQ.Never)
                {
                    combo.Items.Add(new CSchedOutgoingItem(Properties.Resources.SRVOPT_OutQ_WhenConnected, COptions.CSchedule.SendOutQ.Never));
                    timescroll.Enabled = false;
                }
                if (firstItemData <= COptions.CSchedule.SendOutQ.FreezeInQ)
                {
                    combo.Items.Add(new CSchedOutgoingItem(Properties.Resources.SRVOPT_OutQ_AfterCollecting, COptions.CSchedule.SendOutQ.FreezeInQ));
                    timescroll.Enabled = true;
                }
                combo.Items.Add(new CSchedOutgoingItem(Properties.Resources.SRVOPT_OutQ_Immediately, COptions.CSchedule.SendOutQ.Immediately));
            }
            // The picker starts out disabled; setting SelectedItem below fires the combo's
            // handler, which enables the picker only when FreezeInQ is chosen.
            timescroll.Enabled = false;
            foreach (CSchedOutgoingItem item in combo.Items)
            {
                if (item.PSendOutQ == selectItemData)
                {
                    combo.SelectedItem = item;
                    break;
                }
            }
            // Names the CSchedOutgoingItem property that the combo shows as text.
            combo.DisplayMember = CSchedOutgoingItem.DISPLAYMEMBER;
        }
        /// <summary>
        /// Label and value pair for the priority combos: PLabel is displayed, and PSendOutQ is the
        /// value M_Commit stores.
        /// </summary>
        private class CSchedOutgoingItem
        {
            public const string DISPLAYMEMBER = "PLabel";
            public CSchedOutgoingItem(string strLabel, COptions.CSchedule.SendOutQ optionSendOutQ)
            {
                PLabel = strLabel;
                PSendOutQ = optionSendOutQ;
            }
            public string PLabel { get; set; }
            public COptions.CSchedule.SendOutQ PSendOutQ { get; set; }
        }
        /// <summary>
        /// Rebuilds the template combo with six system templates. Each CTemplateListItem pairs a
        /// template type with its label, and the fourth label includes the rule set's name for the
        /// left-organisation list.
        /// </summary>
        private void FillTemplatesList()
        {
            cmbTemplateToEdit.Items.Clear();
            cmbTemplateToEdit.DisplayMember = "PDisplayName";
            cmbTemplateToEdit.Items.Add(new CTemplateListItem(moPmgConfig.PConfig, CTemplate.TemplateType.Inc_NotReceived_BecauseTooBig, Properties.Resources.TEMPLATE_INC_NotReceivedTooBig));
            cmbTemplateToEdit.Items.Add(new CTemplateListItem(moPmgConfig.PConfig, CTemplate.TemplateType.Inc_Bounce_NotReceived_BecauseTooBig, Properties.Resources.TEMPLATE_INC_BounceTooBig));
            cmbTemplateToEdit.Items.Add(new CTemplateListItem(moPmgConfig.PConfig, CTemplate.TemplateType.Inc_Bounce_NotReceived_BecauseUnknown, Properties.Resources.TEMPLATE_INC_BounceUnknownInDomain));
            cmbTemplateToEdit.Items.Add(new CTemplateListItem(moPmgConfig.PConfig, CTemplate.TemplateType.Inc_Bounce_NotReceived_BecauseLeft,
                string.Format(Properties.Resources.TEMPLATE_INC_BounceLeftCompany, moPmgConfig.PRules.P_LabelLeftOrgList)));
            cmbTemplateToEdit.Items.Add(new CTemplateListItem(moPmgConfig.PConfig, CTemplate.TemplateType.VirusBlockNoCleanAvail, Properties.Resources.TEMPLATE_INC_VCheck));
            cmbTemplateToEdit.Items.Add(new CTemplateListItem(moPmgConfig.PConfig, CTemplate.TemplateType.Inc_Bounce_NotReceived_Intercepted, Properties.Resources.TEMPLATE_INC_BounceIntercepted));
        }

        #endregion

        #region configuration
        /// <summary>
        /// Validates the controls and writes them back into the shared options. Returns false when
        /// nothing changed or validation failed, and in that case fStayInForm tells the caller
        /// whether the user chose to go back and correct a field. Returns true once every value has
        /// been stored.
        /// </summary>
        public override bool M_Commit(out bool fStayInForm)
        {
            COptions oOptions = moPmgConfig.POptions;
            fStayInForm = false;

            if (!mfDirty)
            {
                return false;
            }
            // Suppresses SettingsChanged during validation, because ValidateParms may rewrite
            // address text boxes whose TextChanged handlers call SetDirty.
            mfNoSettingsChangedCalls = true;
            if (ValidateParms(out fStayInForm) == false)
            {
                return false;
            }
            mfNoSettingsChangedCalls = false;

            oOptions.PSchedule.PfConnectEvery = radioConnectEvery.Checked;
            oOptions.PSchedule.PtimConnectEvery = timepickEvery.Value.TimeOfDay;
            oOptions.PSchedule.P_fBetweenPeriod = chkEveryBetween.Checked;
            // Window bounds are stored as DateTime.MinValue plus the time of day, which
            // M_DisplayConfig reads back through TimeOfDay.
            oOptions.PSchedule.P_timBetweenLow = DateTime.MinValue.Add(timepickBetweenLo.Value.TimeOfDay);
            oOptions.PSchedule.P_timBetweenHigh = DateTime.MinValue.Add(timepickBetweenHi.Value.TimeOfDay);
            // An unchecked retry box stores 0 instead of the spinner value; a spinner at 2 with
            // the box unchecked saves 0.
            oOptions.PSchedule.P_MaxRetries = (chkRetryAfterError.Checked ? decimal.ToInt32(numericMaxRetries.Value) : 0);
            oOptions.PSchedule.P_timRetryDelay = timepickRetryInterval.Value.TimeOfDay;

            // These casts need an item selected in each priority combo; SchedOutgoingFillCombo
            // leaves none when the requested value is not in its list.
            oOptions.PSchedule.P_enumSendLowPriOption = ((CSchedOutgoingItem)cmbOgPriLow.SelectedItem).PSendOutQ;
            oOptions.PSchedule.P_timDelayLowPri = timepickOgPriLow.Value.TimeOfDay;
            oOptions.PSchedule.P_enumSendNormalPriOption = ((CSchedOutgoingItem)cmbOgPriNormal.SelectedItem).PSendOutQ;
            oOptions.PSchedule.P_timDelayNormalPri = timepickOgPriNormal.Value.TimeOfDay;
            oOptions.PSchedule.P_enumSendHighPriOption = ((CSchedOutgoingItem)cmbOgPriHigh.SelectedItem).PSendOutQ;
            oOptions.PSchedule.P_timDelayHighPri = timepickOgPriHigh.Value.TimeOfDay;

            // The index of the first checked radio becomes the sequence enum value; the empty
            // slots 0 and 1 are skipped.
            for (int nCnt = 0; nCnt < marrSequence.Length; nCnt++)
            {
                if (marrSequence[nCnt] != null && marrSequence[nCnt].Checked)
                {
                    oOptions.PSchedule.P_enumSequence = (COptions.CSchedule.SessionSequence)nCnt;
                    break;
                }
            }

            moPmgConfig.PPop3Accounts.PintNbPop3Tasks = decimal.ToInt32(numericPop3Tasks.Value);
            oOptions.PLogging.PstrSendLogMsgFromAddr = txtSendLogMsgFromAddress.Text;
            moPmgConfig.PPop3Accounts.PstrBounceMsgSender = txtSenderBounceMsgs.Text;
            // An empty path stands for the default temp folder, the same rule TempFolderChoice
            // applies when displaying.
            moPmgConfig.PPop3Accounts.PstrTempFolder = (radioDefault.Checked ? string.Empty : txtTempFolder.Text);

            oOptions.PLogging.PfEventlogStartConn = chkEventlogStartConn.Checked;
            oOptions.PLogging.PfEventlogEndConnOK = chkEventlogConnOK.Checked;
            oOptions.PLogging.PfEventlogEndConnErr = chkEventlogConnErr.Checked;

            oOptions.PLogging.PLogSession = chkLogConn.Checked;
            // Written by index into the existing arrays, the reverse of the display loops.
            for (int nLogIncCnt = 0; nLogIncCnt < marrLogInc.Length; nLogIncCnt++)
            {
                oOptions.PLogging.PLogIncoming[nLogIncCnt] = marrLogInc[nLogIncCnt].Checked;
            }
            for (int nLogOutCnt = 0; nLogOutCnt < marrLogOutg.Length; nLogOutCnt++)
            {
                oOptions.PLogging.PLogOutgoing[nLogOutCnt] = marrLogOutg[nLogOutCnt].Checked;
            }
            // Same index-to-enum rule as the sequence loop.
            for (int nLogPeriodCnt = 0; nLogPeriodCnt < marrLogPeriod.Length; nLogPeriodCnt++)
            {
                if (marrLogPeriod[nLogPeriodCnt] != null && marrLogPeriod[nLogPeriodCnt].Checked)
                {
                    oOptions.PLogging.PLogPeriod = (COptions.CLogging.LogPeriod)nLogPeriodCnt;
                    break;
                }
            }
            oOptions.PLogging.PSendLogMsgXtern = txtSessionLog4Xtern.Text;
            oOptions.PLogging.PSendLogMsgOnlyIfError = chkSessionLogOnlyIfError.Checked;
            oOptions.PLogging.PintConnectErrorThreshold = decimal.ToInt32(numericErrThresholdPop3Connect.Value);
            oOptions.PLogging.PSessionLogToDisk = chkSessionLogToDisk.Checked;

            return true;
        }

        /// <summary>
        /// Runs its checks in a fixed order and stops at the first failure: collection window,
        /// short interval, bounce sender, notification sender, temp folder, then session-log
        /// recipients. Valid addresses are written back in the form ValidSmtpAddr returns through
        /// its ref argument. On failure, fStayInForm comes from DiagResultCancel.
        /// </summary>
        private bool ValidateParms(out bool fStayInForm)
        {
            fStayInForm = false;

            // pop3 criteria scheduling ?
            if (chkEveryBetween.Checked && timepickBetweenLo.Value >= timepickBetweenHi.Value)
            {
                // The window cannot span midnight: 22:00 to 06:00 gives low ≥ high and is
                // rejected, and so are equal bounds.
                fStayInForm = DiagResultCancel(Properties.Resources.SRVOPT_EveryBetweenNOK, tabpageSchedule.Text, timepickBetweenLo);
                return false;
            }
            // Intervals under ten minutes combined with the in/out sequence only trigger a
            // question. Yes fails validation and switches to the schedule tab; No continues. The
            // message shows only the Minutes part, so 00:05 appears as 5.
            var tsSmallestInterval = new TimeSpan(0, 10, 0);
            if (radioConnectEvery.Checked
                && (radioInOutQBoth.Checked)
                && (timepickEvery.Value.TimeOfDay < tsSmallestInterval))
            {
                System.Windows.Forms.DialogResult oDialogResult = MessageBox.Show(this.FindForm(),
                    string.Format(Properties.Resources.SRVOPT_InOutPleaseCheck, timepickEvery.Value.TimeOfDay.Minutes),
                    string.Format("Service options - {0}", tabpageSchedule.Text),
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
                if (oDialogResult == System.Windows.Forms.DialogResult.Yes)
                {
                    fStayInForm = true;
                    tabServiceOptions.SelectedTab = tabpageSchedule;
                    return false;
                }
            }

            // notification sender for messages to sender ?
            bool fSenderMandat = CheckConfigCanBounce(txtSenderBounceMsgs, moPmgConfig.PPop3Accounts, moPmgConfig.PRules);
            // The bounce sender must be a valid address whenever CheckConfigCanBounce reports it
            // as required, and otherwise only when something was typed.
            string strSender = txtSenderBounceMsgs.Text;
            if (fSenderMandat || !string.IsNullOrEmpty(strSender))
            {
                if (GenUtilC.CInetMail.ValidSmtpAddr(ref strSender))
                {
                    txtSenderBounceMsgs.Text = strSender;
                }
                else
                {
                    fStayInForm = DiagResultCancel(Properties.Resources.INC_NeedValidSmtpAddressForBounce, tabpageIncomingMail.Text, txtSenderBounceMsgs);
                    return false;
                }
            }

            // notification sender for messages being sent ...
            string strFromAddr = txtSendLogMsgFromAddress.Text;
            // An empty notification sender is accepted without any check.
            if (!string.IsNullOrEmpty(strFromAddr))
            {
                if (GenUtilC.CInetMail.ValidSmtpAddr(ref strFromAddr))
                {
                    txtSendLogMsgFromAddress.Text = strFromAddr;
                }
                else
                {
                    fStayInForm = DiagResultCancel(Properties.Resources.INC_NeedValidSmtpAddressForNotifications, tabpageIncomingMail.Text, txtSendLogMsgFromAddress);
                    return false;
                }
            }

            // temp folder ok ?
            if (!moPmgConfig.PConfig.PConfigFolderFromCommandLine && radioThisFolder.Checked)
            {
                // Checked only when a custom folder is chosen and the configuration folder did not
                // come from the command line; the path must be non-empty and must exist at the
                // moment of validation.
                if (string.IsNullOrEmpty(txtTempFolder.Text))
                {
                    fStayInForm = DiagResultCancel(Properties.Resources.INC_NeedTempFolder, tabpageIncomingMail.Text, txtTempFolder);
                    return false;
                }
                if (!Directory.Exists(txtTempFolder.Text))
                {
                    fStayInForm = DiagResultCancel(string.Format(Properties.Resources.INC_TempFolderDoesNotExist, txtTempFolder.Text),
                        tabpageIncomingMail.Text, txtTempFolder);
                    return false;
                }
            }

            // Further recipients for Session logs
            String strAddr = txtSessionLog4Xtern.Text;
            // Only a non-empty recipient field is checked.
            if (!string.IsNullOrEmpty(strAddr))
            {
                if (GenUtilC.CInetMail.ValidSmtpAddr(ref strAddr))
                {
                    txtSessionLog4Xtern.Text = strAddr;
                }
                else
                {
                    fStayInForm = DiagResultCancel(Properties.Resources.SRVOPT_SessionLogSmtpAddrNOK, tabpageLogging.Text, txtSessionLog4Xtern);
                    return false;
                }
            }

            return true;
        }
        /// <summary>
        /// Shows a warning with OK and Cancel. OK moves focus to the given control, if any, and
        /// returns true, meaning the user stays in the form to correct it. Cancel, or any other
        /// result, returns false.
        /// </summary>
        private bool DiagResultCancel(string strDialogText, string whichTab, Control ctrl)
        {
            System.Windows.Forms.DialogResult iReturn
                = MessageBox.Show(this.FindForm(), strDialogText,
                    string.Format("Service options - {0}", whichTab),
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1);
            switch (iReturn)
            {
                case System.Windows.Forms.DialogResult.OK:
                    if (ctrl != null)
                    {
                        ctrl.Focus();
                    }
                    return true;
                case System.Windows.Forms.DialogResult.Cancel:
                default:
                    break;
            }
            return false;
        }

        #endregion

        #region event handling
        /// <summary>
        /// Records the flag and notifies the owner only when the page is marked dirty, never when
        /// the flag is cleared. It also stays silent while mfNoSettingsChangedCalls is set or when
        /// nobody has subscribed.
        /// </summary>
        private void SetDirty(bool fDirty)
        {
            mfDirty = fDirty;
            if (fDirty && !mfNoSettingsChangedCalls && SettingsChanged != null)
            {
                SettingsChanged(null, new EventArgs());
            }
        }
        /// <summary>
        /// Shared handler for inputs whose changes need no further control updates.
        /// </summary>
        private void Setdirty_call(object sender, EventArgs e)
        {
            SetDirty(true);
        }

        /// <summary>
        /// Every group box on the page is painted by a shared helper, using this page's background
        /// colour.
        /// </summary>
        private void groupbox_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
            GroupBox grbox = (GroupBox)sender;
            GenUtilC.CUtil.DrawGroupBox(this.BackColor, grbox, e.Graphics, Color.Black, Color.Black);
        }

        /// <summary>
        /// Opens the folder picker at the typed path, if there is one. Accepting writes the choice
        /// into txtTempFolder, whose TextChanged handler selects radioThisFolder and marks the page
        /// dirty.
        /// </summary>
        private void cmdChooseTemp_Click(object sender, System.EventArgs e)
        {
            FolderBrowserDialog oFbDialog = new FolderBrowserDialog();
            oFbDialog.Description = Properties.Resources.INC_NeedTempFolder;
            oFbDialog.ShowNewFolderButton = true;
            if (!string.IsNullOrEmpty(txtTempFolder.Text))
            {
                oFbDialog.SelectedPath = txtTempFolder.Text;
            }
            oFbDialog.RootFolder = Environment.SpecialFolder.MyComputer;
            if (oFbDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                txtTempFolder.Text = oFbDialog.SelectedPath;
            }
        }

        /// <summary>
        /// The path box and the browse button are usable only while the custom folder radio is
        /// checked.
        /// </summary>
        private void radioThisFolder_CheckedChanged(object sender, System.EventArgs e)
        {
            txtTempFolder.Enabled = radioThisFolder.Checked;
            cmdChooseTemp.Enabled = radioThisFolder.Checked;
            SetDirty(true);
        }

        /// <summary>
        /// Points the drag button at the selected template's file; with no selection the button is
        /// disabled.
        /// </summary>
        private void cmbTemplateToEdit_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            object oObj = cmbTemplateToEdit.SelectedItem;
            if (oObj != null)
            {
                CTemplateListItem oTemplateItem = (CTemplateListItem)oObj;
                uctlEditTemplate.PstrPathToFileToEdit = oTemplateItem.PTemplate.PFileName();
                uctlEditTemplate.Enabled = true;
            }
            else
            {
                uctlEditTemplate.Enabled = false;
            }
        }

        /// <summary>
        /// Works as an action list: picking a language replaces the system templates with the
        /// standard ones. The page becomes dirty only if the replacement reports success and the
        /// stored template language actually changed.
        /// </summary>
        private void cmbResetStandardTemplates_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            object oObj = cmbResetStandardTemplates.SelectedItem;
            if (oObj != null)
            {
                CConfig.LangID enumTemplateLangID = moPmgConfig.POptions.PenumTemplateLangID;
                if (CTemplateSwitchLanguage.SysTemplatesReplaceWithStandard(moPmgConfig.PConfig,
                    moPmgConfig.POptions, moPmgConfig.POutgoing,
                    ((CTemplateSwitchLanguage)oObj).PLangID, FindForm())
                    && (enumTemplateLangID != moPmgConfig.POptions.PenumTemplateLangID))
                {
                    SetDirty(true);
                }
            }
            // Clearing the selection lets the same language be picked again; this re-runs the
            // handler with no selection, which then does nothing.
            cmbResetStandardTemplates.SelectedItem = null;
        }

        /// <summary>
        /// Runs for both radios on every switch, since one becomes unchecked and the other checked.
        /// Independent mode sets all three delays to 5 minutes and preselects Immediately; the
        /// other mode sets them to 30 minutes and preselects FreezeInQ. Earlier delays and choices
        /// are replaced.
        /// </summary>
        private void radioSequence_CheckedChanged(object sender, System.EventArgs e)
        {
            COptions.CSchedule.SendOutQ nExtra;
            if (radioOutQIndependent.Checked)
            {
                nExtra = COptions.CSchedule.SendOutQ.Immediately;

                DateTimePicker[] arrTime = new DateTimePicker[] { timepickOgPriHigh, timepickOgPriLow, timepickOgPriNormal };
                foreach (var time in arrTime)
                {
                    time.Value = time.MinDate.Add(new TimeSpan(0, 5, 0));
                }
            }
            else
            {
                nExtra = COptions.CSchedule.SendOutQ.FreezeInQ;

                DateTimePicker[] arrTime = new DateTimePicker[] { timepickOgPriHigh, timepickOgPriLow, timepickOgPriNormal };
                foreach (var time in arrTime)
                {
                    time.Value = time.MinDate.Add(new TimeSpan(0, 30, 0));
                }
            }
            // Refilled from Never upward, so the earlier limits between neighbouring priorities
            // are dropped.
            SchedOutgoingFillCombo(cmbOgPriHigh, timepickOgPriHigh,
                COptions.CSchedule.SendOutQ.Never, nExtra, radioOutQIndependent.Checked);
            SchedOutgoingFillCombo(cmbOgPriNormal, timepickOgPriNormal,
                COptions.CSchedule.SendOutQ.Never, nExtra, radioOutQIndependent.Checked);
            SchedOutgoingFillCombo(cmbOgPriLow, timepickOgPriLow,
                COptions.CSchedule.SendOutQ.Never, nExtra, radioOutQIndependent.Checked);

            Setdirty_call(sender, e);
        }

        /// <summary>
        /// Shared tail of the three priority handlers: the delay applies only to FreezeInQ, so the
        /// picker is enabled for that choice alone.
        /// </summary>
        private void cmbOg_SeletectedIndexChanged(ComboBox combo, DateTimePicker timePick, object sender, System.EventArgs e)
        {
            COptions.CSchedule.SendOutQ nChosenInQ = ((CSchedOutgoingItem)combo.SelectedItem).PSendOutQ;
            timePick.Enabled = (nChosenInQ == COptions.CSchedule.SendOutQ.FreezeInQ);
            Setdirty_call(sender, e);
        }

        /// <summary>
        /// Keeps normal priority from ranking below low priority: the normal combo is refilled
        /// starting at the low choice, and its selection is lifted to that choice if it ranked
        /// lower. The refill fires the normal combo's own handler, which does the same for the high
        /// combo, so one change can cascade upward.
        /// </summary>
        private void cmbOgPriLow_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // When a combo has no selection, the limit falls back to Never and the current choice
            // to Immediately.
            COptions.CSchedule.SendOutQ oLowest = CmbOgSelectedItem(cmbOgPriLow, COptions.CSchedule.SendOutQ.Never);
            COptions.CSchedule.SendOutQ oNormal = CmbOgSelectedItem(cmbOgPriNormal, COptions.CSchedule.SendOutQ.Immediately);
            COptions.CSchedule.SendOutQ oNewData = oNormal;
            if (oNormal < oLowest)
            {
                oNewData = oLowest;
            }
            SchedOutgoingFillCombo(cmbOgPriNormal, timepickOgPriNormal,
                oLowest, oNewData, radioOutQIndependent.Checked);
            cmbOg_SeletectedIndexChanged(cmbOgPriLow, timepickOgPriLow, sender, e);
        }

        /// <summary>
        /// Returns the selected option's value, or defVal when the combo has no selection.
        /// </summary>
        private COptions.CSchedule.SendOutQ CmbOgSelectedItem(ComboBox cmbOg, COptions.CSchedule.SendOutQ defVal)
        {
            return ((cmbOg.SelectedItem == null) ? defVal : ((CSchedOutgoingItem)cmbOg.SelectedItem).PSendOutQ);
        }

        /// <summary>
        /// Same rule one level up: the high combo is refilled starting from the normal choice.
        /// </summary>
        private void cmbOgPriNormal_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            COptions.CSchedule.SendOutQ oLowest = CmbOgSelectedItem(cmbOgPriNormal, COptions.CSchedule.SendOutQ.Never);
            COptions.CSchedule.SendOutQ oNormal = CmbOgSelectedItem(cmbOgPriHigh, COptions.CSchedule.SendOutQ.Immediately);
            COptions.CSchedule.SendOutQ oNewData = oNormal;
            if (oNormal < oLowest)
            {
                oNewData = oLowest;
            }
            SchedOutgoingFillCombo(cmbOgPriHigh, timepickOgPriHigh,
                oLowest, oNewData, radioOutQIndependent.Checked);
            cmbOg_SeletectedIndexChanged(cmbOgPriNormal, timepickOgPriNormal, sender, e);
        }

        private void cmbOgPriHigh_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            cmbOg_SeletectedIndexChanged(cmbOgPriHigh, timepickOgPriHigh, sender, e);
        }

        /// <summary>
        /// Keeps the delays ordered low ≥ normal ≥ high. A new value lifts a smaller enabled picker
        /// passed as above and lowers a larger enabled picker passed as below; disabled pickers are
        /// left as they are. For example, setting normal to 45 minutes with low at 30 and high at
        /// 60 moves both to 45. Each adjusted picker fires its own ValueChanged and repeats the
        /// check.
        /// </summary>
        private void timeScrollCheckNeighbors(DateTime myValue, DateTimePicker timepickAbove, DateTimePicker timePickBelow)
        {
            if (timepickAbove != null && timepickAbove.Enabled && timepickAbove.Value < myValue)
            {
                timepickAbove.Value = myValue;
            }
            if (timePickBelow != null && timePickBelow.Enabled && timePickBelow.Value > myValue)
            {
                timePickBelow.Value = myValue;
            }
            Setdirty_call(null, null);
        }

        private void timepickOgPriLow_ValueChanged(object sender, EventArgs e)
        {
            timeScrollCheckNeighbors(timepickOgPriLow.Value, null, timepickOgPriNormal);
        }

        private void timepickOgPriNormal_ValueChanged(object sender, EventArgs e)
        {
            timeScrollCheckNeighbors(timepickOgPriNormal.Value, timepickOgPriLow, timepickOgPriHigh);
        }

        private void timepickOgPriHigh_ValueChanged(object sender, EventArgs e)
        {
            timeScrollCheckNeighbors(timepickOgPriHigh.Value, timepickOgPriNormal, null);
        }

        /// <summary>
        /// Choosing manual connection disables the interval, the window checkbox and the retry
        /// checkbox; their EnabledChanged handlers then disable the controls that depend on them.
        /// </summary>
        private void radioConnectEvery_CheckedChanged(object sender, System.EventArgs e)
        {
            timepickEvery.Enabled = radioConnectEvery.Checked;
            chkEveryBetween.Enabled = radioConnectEvery.Checked;
            chkRetryAfterError.Enabled = radioConnectEvery.Checked;
            Setdirty_call(sender, e);
        }

        private void chkEveryBetween_CheckedChanged(object sender, System.EventArgs e)
        {
            // The window pickers need all three conditions: the checkbox is enabled, it is
            // checked, and periodic connection is chosen.
            timepickBetweenLo.Enabled = chkEveryBetween.Enabled && chkEveryBetween.Checked && radioConnectEvery.Checked;
            lbBetweenAnd.Enabled = chkEveryBetween.Enabled && chkEveryBetween.Checked && radioConnectEvery.Checked;
            timepickBetweenHi.Enabled = chkEveryBetween.Enabled && chkEveryBetween.Checked && radioConnectEvery.Checked;
            Setdirty_call(sender, e);
        }

        private void chkRetryAfterError_CheckedChanged(object sender, System.EventArgs e)
        {
            // The retry count and interval need the checkbox to be both checked and enabled.
            numericMaxRetries.Enabled = chkRetryAfterError.Checked && chkRetryAfterError.Enabled;
            lbRetryTimes.Enabled = chkRetryAfterError.Checked && chkRetryAfterError.Enabled;
            timepickRetryInterval.Enabled = chkRetryAfterError.Checked && chkRetryAfterError.Enabled;
            lbRetryInterval.Enabled = timepickRetryInterval.Enabled;
            Setdirty_call(sender, e);
        }

        /// <summary>
        /// The detail boxes are disabled but keep their checked state, which M_Commit still saves.
        /// </summary>
        private void chkLogIncDoIt_CheckedChanged(object sender, System.EventArgs e)
        {
            chkLogIncFrom.Enabled = chkLogIncDoIt.Checked;
            chkLogIncTo.Enabled = chkLogIncDoIt.Checked;
            chkLogIncSubject.Enabled = chkLogIncDoIt.Checked;
            chkLogIncOrigIP.Enabled = chkLogIncDoIt.Checked;
            Setdirty_call(sender, e);
        }

        /// <summary>
        /// Same rule for the outgoing detail boxes.
        /// </summary>
        private void chkLogOutgDoIt_CheckedChanged(object sender, System.EventArgs e)
        {
            chkLogOutgFrom.Enabled = chkLogOutgDoIt.Checked;
            chkLogOutgTo.Enabled = chkLogOutgDoIt.Checked;
            chkLogOutgSubject.Enabled = chkLogOutgDoIt.Checked;
            Setdirty_call(sender, e);
        }

        /// <summary>
        /// The tabs are owner-drawn by a shared helper.
        /// </summary>
        private void tabServiceOptions_DrawItem(object sender, DrawItemEventArgs e)
        {
            GenUtilC.CUtil.TabControl_DrawItem(tabServiceOptions, e);
        }

        /// <summary>
        /// Lists the recipients of session logs one per line, or the none label when the list is
        /// null or empty.
        /// </summary>
        private void cmdListRecips4SessionLog_Click(object sender, EventArgs e)
        {
            List<string> oRecips = moPmgConfig.PRecipients.MGetRecips4SessionLog();
            string strRecipsList = string.Format(Properties.Resources.SRVOPT_Recipients4SessionLogs,
                                    (oRecips == null || oRecips.Count == 0 ? Properties.Resources.LABEL_NONE
                                            : string.Join(Environment.NewLine, oRecips.ToArray())));
            MessageBox.Show(this.FindForm(), strRecipsList, this.FindForm().Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <summary>
        /// The result of ConnectToService is not used here; it already reports failures itself.
        /// </summary>
        private void cmdStartDownloadSession_Click(object sender, EventArgs e)
        {
            ConnectToService();
        }
        /// <summary>
        /// Client for the ConnectNow request; it is replaced on each connect and set to null once
        /// DisconnectFromService has closed it.
        /// </summary>
        private PmgServiceSocketClient sockClient;
        /// <summary>
        /// Opens a new connection to the service after closing any previous client. The target is
        /// the loopback address unless the configuration folder came from the command line; in that
        /// case the host from CRemCtlParms is resolved. The port comes from the same parameters.
        /// The handler is subscribed before Connect so that sockClient_ConnectionEvent can send the
        /// request once the connection is up. Errors are shown in a message box and return false.
        /// </summary>
        private bool ConnectToService()
        {
            try
            {
                using (var hourglass = new GenUtilC.CHourGlass(true))
                {
                    var oRemCtlParms = new CRemCtlParms(string.Empty, false, false);
                    DisconnectFromService();
                    var ip = (moPmgConfig.PConfig.PConfigFolderFromCommandLine ?
                        CRemCtlParms.GetIpAddressForHost(oRemCtlParms.PHost, Properties.Resources.SRVOPT_DnsResolutionError, Properties.Resources.SRVOPT_DnsNoIpv4)
                        : System.Net.IPAddress.Loopback);

                    sockClient = new PmgServiceSocketClient();
                    sockClient.ConnectionEvent += this.sockClient_ConnectionEvent;
                    sockClient.Connect(new System.Net.IPEndPoint(ip, oRemCtlParms.PPort));
                    return true;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, string.Format(Properties.Resources.SRVOPT_Service_CouldNotBeEstablished, ex.Message),
                    "Start a Download session...", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return false;
        }
        /// <summary>
        /// Closes and then disposes the client, swallowing exceptions; it can be called when no
        /// client exists.
        /// </summary>
        private void DisconnectFromService()
        {
            if (sockClient != null)
            {
                try
                {
                    sockClient.Close();
                    sockClient.Dispose();

                    sockClient = null;
                }
                catch (Exception)
                {

                }
            }
        }
        /// <summary>
        /// Runs when the connection is established and may be called off the UI thread, which is
        /// why the timer is started through Invoke. It sends ConnectNow, reports that the request
        /// was sent, then arms the disconnect timer. Exceptions are swallowed, so a failed send
        /// produces no message.
        /// </summary>
        private void sockClient_ConnectionEvent(SocketServerLib.SocketHandler.AbstractTcpSocketClientHandler handler)
        {
            try
            {
                SendConnectNowMessage();
                MessageBox.Show(this, Properties.Resources.SRVOPT_StartSessionSent, Properties.Resources.SRVOPT_StartSession,
                    MessageBoxButtons.OK, MessageBoxIcon.Information);
                if (this.InvokeRequired)
                {
                    this.Invoke(new MethodInvoker(timDisconnectFromServ.Start));
                }
                else
                {
                    timDisconnectFromServ.Start();
                }
            }
            catch (Exception)
            {

            }
        }
        /// <summary>
        /// Needs a live sockClient; it is called only from the connection event.
        /// </summary>
        private void SendConnectNowMessage()
        {
            var msg = new PmgServiceMessage(PmgServiceMessage.MsgType.ConnectNow);
            sockClient.Send(msg);
        }
        private void timDisconnectFromServ_Tick(object sender, EventArgs e)
        {
            // Disables itself first, so that each start of the timer leads to a single disconnect.
            timDisconnectFromServ.Enabled = false;
            DisconnectFromService();
        }

        /// <summary>
        /// Each tab selects its own help topic; any other tab leaves the topic unchanged.
        /// </summary>
        private void tabServiceOptions_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (tabServiceOptions.SelectedTab == tabpageSchedule)
            {
                SetHelptopicID(tabServiceOptions, 370);
            }
            else if (tabServiceOptions.SelectedTab == tabpageIncomingMail)
            {
                SetHelptopicID(tabServiceOptions, 804);
            }
            else if (tabServiceOptions.SelectedTab == tabpageLogging)
            {
                SetHelptopicID(tabServiceOptions, 330);
            }
        }

        /// <summary>
        /// A null or empty path checks the default folder radio; anything else checks the custom
        /// one.
        /// </summary>
        private void TempFolderChoice(string strFolder)
        {
            if (string.IsNullOrEmpty(strFolder))
            {
                radioDefault.Checked = true;
            }
            else
            {
                radioThisFolder.Checked = true;
            }
        }

        /// <summary>
        /// Typing a path switches to the custom folder radio, and clearing it switches back:
        /// deleting the last character selects radioDefault.
        /// </summary>
        private void txtTempFolder_TextChanged(object sender, EventArgs e)
        {
            TempFolderChoice(txtTempFolder.Text);
            SetDirty(true);
        }

        #endregion event handling

    }
}
