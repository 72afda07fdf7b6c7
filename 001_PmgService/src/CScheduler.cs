/*
 * Decides when the service should open a mail session and keeps the status-bar countdown text up
 * to date. MInitCountdown and MDecrementAndCheck run a tick counter whose reload value depends on
 * how many connections are in progress. MCheckToConnect checks the stored next-connection time
 * against the clock, recomputes that time through NextConnection from the periodic schedule, the
 * outgoing SMTP queue and the error-retry state, and logs when a session is due. MUpdateRetryCount
 * sets the retry count, which MCheckToConnect turns into an earlier retry time. The planned time,
 * its cause and the retry time are kept in fields between calls, and MInit clears them.
 */
using System;

using AsyncClientServerLib.Message;

using ConfigProg;
using Pmg.Service.Tasks;
using Pmg.Service.Properties;
using TalneFen;

namespace Pmg.Service
{
    public class CScheduler
    {
        /// <summary>
        /// Reason stored with the next connection time; MCheckToConnect chooses the log message
        /// from it. Unchanged is only the initial value.
        /// </summary>
        public enum ConnectCause
        {
            Schedule = 0,
            QCritical,
            ErrRetry,
            Unchanged
        }


        private CServiceHost moServiceHost;

        private CPmgConfig moPmgConfig;
        private CServiceData moServiceData;
        private COutgoingTemp moOutgoingTemp;


        /// <summary>
        /// Number of connections in progress. MInitCountdown changes it under _lockCountdown and
        /// keeps it between 0 and 100; a non-zero value selects the with-connection timer bias.
        /// </summary>
        private int mintEncours = 0;
        private object _lockCountdown = new object();
        /// <summary>
        /// Ticks left before MDecrementAndCheck reports that the countdown has run out; it is
        /// reloaded from one of the two timer bias options.
        /// </summary>
        private int mintCountDown;

        public CScheduler(CServiceHost oServiceHost, CPmgConfig oPmgConfig)
        {
            this.moServiceHost = oServiceHost;

            this.moPmgConfig = oPmgConfig;
            this.moServiceData = oPmgConfig.PServiceData;
            this.moOutgoingTemp = this.moServiceData.POutgoingTemp;

            this.MInit();
        }

        /// <summary>
        /// Time of the next planned connection, or null when none is planned. MCheckToConnect
        /// clears it once a session is logged; otherwise it replaces it with what NextConnection
        /// computes.
        /// </summary>
        private DateTime? mtimConnect = null;
        /// <summary>
        /// Set to the current time each time MCheckToConnect logs a session start.
        /// </summary>
        private DateTime? mtimLastConnection = null;
        /// <summary>
        /// Earliest error-retry time. It is set from the retry delay while PRetryCount is positive,
        /// and cleared when the count is zero or a session is logged.
        /// </summary>
        private DateTime? mtimReconnectAfterError = null;
        private ConnectCause menuConnectCause = ConnectCause.Unchanged;
        public bool PStopped { get; set; }
        /// <summary>
        /// Retries left after a failed session, set by MUpdateRetryCount. MCheckToConnect forces it
        /// to 0 when the options allow no retries.
        /// </summary>
        private int PRetryCount { get; set; }

        /// <summary>
        /// Resets the in-progress connection count without taking _lockCountdown, and reports
        /// whether the count was already zero.
        /// </summary>
        public bool MClearEC()
        {
            bool retval = this.mintEncours == 0;
            this.mintEncours = 0;
            return retval;
        }

        /// <summary>
        /// True adds one connection in progress, false removes one, and null leaves the count as it
        /// is. In every case the count is clamped to 0..100 and the countdown is reloaded. For
        /// example, going from 1 to 0 reloads it with PTimerbiasWithoutConnection.
        /// </summary>
        public void MInitCountdown(bool? fIncrement)
        {
            bool lockTaken = false;
            try
            {
                // Passing lockTaken to Monitor.Enter lets the finally block release the lock only
                // if it was actually acquired.
                System.Threading.Monitor.Enter(this._lockCountdown, ref lockTaken);

                if (fIncrement.HasValue)
                {
                    if (fIncrement.Value)
                    {
                        this.mintEncours++;
                    }
                    else
                    {
                        this.mintEncours--;
                    }
                }

                if (this.mintEncours > 100)
                {
                    this.mintEncours = 100;
                }
                if (this.mintEncours < 0)
                {
                    this.mintEncours = 0;
                }

                if (this.mintEncours > 0)
                {
                    this.mintCountDown = this.moPmgConfig.POptions.PTimerbiasWithConnection;
                }
                else
                {
                    this.mintCountDown = this.moPmgConfig.POptions.PTimerbiasWithoutConnection;
                }
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this._lockCountdown);
            }
        }

        /// <summary>
        /// Counts one tick and returns false once the countdown reaches zero. If a POP3 download
        /// object is given and asks for a disconnect, the countdown instead restarts from
        /// PTimerbiasWithoutConnection and true is returned. While counting, the remaining value is
        /// shown in the status bar, for example "Connection: 7".
        /// </summary>
        public bool MDecrementAndCheck(CPop3Downloads oPop3Downloads)
        {

            bool lockTaken = false;
            try
            {
                System.Threading.Monitor.Enter(this._lockCountdown, ref lockTaken);

                this.mintCountDown--;
            }
            finally
            {
                if (lockTaken) System.Threading.Monitor.Exit(this._lockCountdown);
            }


            if (this.mintCountDown <= 0)
            {
                if (oPop3Downloads != null && oPop3Downloads.MMustdoPop3Disconnect())
                {
                    this.mintCountDown = this.moPmgConfig.POptions.PTimerbiasWithoutConnection;
                }
                else
                {
                    return false;
                }
            }

            if (this.moServiceData != null)
            {
                this.moServiceData.PStatusbarCountdown = string.Format("Connection: {0}", this.mintCountDown);
            }

            return true;
        }


        /// <summary>
        /// Result of the previous due check. A scheduled session is logged only when the due state
        /// goes from false to true, so one due time gives one log entry.
        /// </summary>
        private bool mfLastConnectNow = true;
        /// <summary>
        /// Returns true and logs a session start in two cases: a manual start was requested on the
        /// host, or the planned time has passed since the last check. It then clears the plan.
        /// Otherwise it stores the newly computed next time, lets a pending error retry pull it
        /// earlier and refreshes the status text. fIsErrorRetry is set only when the due time came
        /// from a retry, and fManualTrigger only for a host request.
        /// </summary>
        public bool MCheckToConnect(out bool fIsErrorRetry, out bool fManualTrigger)
        {
            fIsErrorRetry = false;
            fManualTrigger = false;

            // Working copies that NextConnection updates. They are written back to the fields only
            // when no session is logged.
            DateTime? retTimConnect = this.mtimConnect;
            ConnectCause retConnectCause = this.menuConnectCause;

            bool fNowConnect = false;
            bool fMustLog = false;
            string strLogMsg = string.Empty;


            if (this.moServiceHost.PStartSessionRequested)
            {
                // The request flag is consumed here, so one request starts one session.
                this.moServiceHost.PStartSessionRequested = false;
                fNowConnect = true;
                strLogMsg = string.Format(Pmg.Service.Properties.Resources.SCHED_ImmediateSession, this.moServiceHost.PStartSessionEndPoint);
                fManualTrigger = true;
                fMustLog = true;
            }
            else
            {
                if (!this.mtimConnect.HasValue)
                {
                    fNowConnect = false;
                }
                else
                {
                    // A planned time counts as due only once the clock is strictly past it.
                    DateTime timNow = DateTime.Now;
                    DateTime? timConnect = this.mtimConnect;
                    fNowConnect = timConnect.HasValue ? timNow > timConnect.GetValueOrDefault() : false;

                    // MSG LOGGED ONLY ON FIRST CONNECTION
                    if (!this.mfLastConnectNow)
                    {
                        if (fNowConnect)
                        {
                            switch (this.menuConnectCause)
                            {
                                case ConnectCause.Schedule:
                                    // With the scheduler stopped, a due scheduled time is logged
                                    // with the cannot-start message, yet the method still returns
                                    // true.
                                    strLogMsg = this.PStopped ? Resources.SCHED_CannotStart : Resources.SCHED_ScheduledSession;
                                    break;
                                case ConnectCause.QCritical:
                                    strLogMsg = Resources.SCHED_CriticalOutQ;
                                    break;
                                case ConnectCause.ErrRetry:
                                    strLogMsg = Resources.SCHED_ErrorRetry;
                                    fIsErrorRetry = true;
                                    break;
                            }
                            fMustLog = true;
                        }
                    }
                }
            }

            int intQLength = 0;
            int intFrozen = 0;
            // With no SMTP queue both counts stay 0, which NextConnection treats as an empty
            // queue.
            if (this.moOutgoingTemp.PQueuedSmtpMsgs != null)
            {
                this.moOutgoingTemp.PQueuedSmtpMsgs.MGetOutQueueLength(out intQLength, out intFrozen);
            }


            // Computed even when a session is due, because it also refreshes PQStat, which is
            // appended just below. Its time and cause are discarded if the session is logged. The
            // out queue may move the time only when the host's POutDeQIndependant is false.
            this.NextConnection(ref retTimConnect, ref retConnectCause, intQLength, intFrozen, !this.moServiceHost.POutDeQIndependant);


            if (fNowConnect)
            {
                strLogMsg += this.moOutgoingTemp.PQStat;
            }

            this.mfLastConnectNow = fNowConnect;
            if (fMustLog)
            {
                // The log line gets the version and the license fingerprint. When the support
                // contract ID is longer than 10 characters, it also gets that ID with its prefix
                // removed, plus an expiration label formatted with the Since or Valid resource
                // depending on P_IsExpired.
                string strVersionString = GenUtilC.CUtil.ConstructAppVersionNumber();

                // SUPPORT
                GenUtilB.CProductSupport oSupp = new GenUtilB.CProductSupport("BELBEDOR MailGate");
                oSupp.M_AboutSupport();
                string strSupportContr = oSupp.P_ShowContractSupportID;
                string strAboutSupp;
                if (!string.IsNullOrEmpty(strSupportContr) && strSupportContr.Length > 10)
                {
                    string strExpLabel = oSupp.P_ExpirationLabel;
                    if (!string.IsNullOrEmpty(strExpLabel))
                    {
                        if (oSupp.P_IsExpired)
                        {
                            strExpLabel = string.Format(Pmg.Service.Properties.Resources.SCHED_SuppContr_Since, strExpLabel);
                        }
                        else
                        {
                            strExpLabel = string.Format(Pmg.Service.Properties.Resources.SCHED_SuppContr_Valid, strExpLabel);
                        }
                        strExpLabel = " " + strExpLabel;
                    }

                    strAboutSupp = Pmg.Service.Properties.Resources.SCHED_SuppContr + " " + strSupportContr.Replace("PMG-", string.Empty) + strExpLabel;
                }
                else
                {
                    strAboutSupp = string.Empty;
                }

                strLogMsg = strLogMsg + string.Format(" ({0})|{1}", strVersionString, this.moPmgConfig.PLicensePmg.P_LicenseFingerPrintV2) + strAboutSupp;

                this.moServiceHost.MAddToLog(this, PmgServiceMessage.MsgType.Info, 0, strLogMsg, false, PmgServiceMessage.MessageStyle.Normal);

                // Clearing the plan and the retry time makes NextConnection start again from the
                // periodic schedule on the next check.
                this.mtimReconnectAfterError = null;
                this.mtimConnect = null;

                this.mtimLastConnection = DateTime.Now;
            }
            else
            {
                this.mtimConnect = retTimConnect;
                this.menuConnectCause = retConnectCause;


                // With retries disabled in the options, any count left by MUpdateRetryCount is
                // dropped.
                if (this.moPmgConfig.POptions.PSchedule.P_MaxRetries == 0)
                {
                    this.PRetryCount = 0;
                }

                if (this.PRetryCount == 0)
                {
                    this.mtimReconnectAfterError = null;
                }
                else if (this.PRetryCount > 0 && !this.mtimReconnectAfterError.HasValue)
                {   // programme retry
                    // The retry time is set once and kept until a session is logged. For example,
                    // a positive count seen at 10:00 with a 5-minute delay gives 10:05.
                    this.mtimReconnectAfterError = DateTime.Now + this.moPmgConfig.POptions.PSchedule.P_timRetryDelay;
                }

                // The retry replaces the planned time only if it comes first or nothing is
                // planned. For example, a 10:05 retry against a 10:30 schedule gives 10:05 with
                // cause ErrRetry.
                if (this.mtimReconnectAfterError.HasValue)
                {
                    if (this.mtimConnect.HasValue)
                    {
                        DateTime? timRetry = this.mtimReconnectAfterError;
                        DateTime? timConnect = this.mtimConnect;
                        if (timRetry.HasValue & timConnect.HasValue ? timRetry.GetValueOrDefault() < timConnect.GetValueOrDefault() : false)
                        {
                            this.mtimConnect = this.mtimReconnectAfterError;
                            this.menuConnectCause = ConnectCause.ErrRetry;
                        }
                    }
                    else
                    {
                        this.mtimConnect = this.mtimReconnectAfterError;
                        this.menuConnectCause = ConnectCause.ErrRetry;
                    }
                }

                

                // The status text is "Next: " plus the short time, followed by the queue
                // statistics when outgoing mail is handled, with "Queues:" in front when no time
                // is planned. A stopped scheduler overrides it.
                string strCountdown = this.mtimConnect.HasValue ? "Next: " + this.mtimConnect.Value.ToShortTimeString() : string.Empty;
                if (this.moPmgConfig.POutgoing.P_TakeCareOf)
                {
                    strCountdown = strCountdown + (string.IsNullOrEmpty(strCountdown) ? "Queues:" : string.Empty) + this.moOutgoingTemp.PQStat;
                }
                this.moServiceData.PStatusbarCountdown = this.PStopped ? "Scheduler stopped" : strCountdown;
            }

            return fMustLog;
        }


        /// <summary>
        /// Starts with no plan and no retry. mfLastConnectNow is set true, but with mtimConnect now
        /// null the next check cannot be due unless a manual start is requested. The queue-critical
        /// times are also cleared.
        /// </summary>
        public void MInit()
        {
            this.mfLastConnectNow = true;
            this.mtimConnect = null;
            this.mtimReconnectAfterError = null;

            this.MResetOutQCountDown();
        }

        /// <summary>
        /// Clears the three times at which the out queue became critical, so SetMsgQCritical stamps
        /// them afresh and each priority's delay counts from then.
        /// </summary>
        public void MResetOutQCountDown()
        {
            this.moOutgoingTemp.PMsgQCriticalLowPri = null;
            this.moOutgoingTemp.PMsgQCriticalNormalPri = null;
            this.moOutgoingTemp.PMsgQCriticalHighPri = null;
        }


        /// <summary>
        /// Computes the next connection time and its cause into timNext and enuConnectCause. A
        /// still-future timNext is kept. A past or null one is replaced by the next periodic slot
        /// with cause Schedule, which may itself be null. When outgoing mail is handled, it also
        /// refreshes PQStat. If the queue holds messages and fModifyForOutQ is set, the queue
        /// deadline replaces the time when it comes earlier, with cause QCritical.
        /// </summary>
        private void NextConnection(ref DateTime? timNext, ref ConnectCause enuConnectCause, int intQLength, int intFrozen, bool fModifyForOutQ)
        {
            COptions.CSchedule oSchedPOpt = this.moPmgConfig.POptions.PSchedule;


            // Pop3 downloads
            DateTime? timApplicationProposedNext = null;

            // Slots start at midnight, or at the low bound of the allowed period, and advance by
            // the interval, raised to at least 30 seconds. The first slot after now that does not
            // pass the end (the period's high bound, or next midnight) is used. For example, every
            // 15 minutes with no period and now at 10:07 gives 10:15. Past the high bound, no slot
            // is proposed.
            if (oSchedPOpt.PfConnectEvery)
            {
                if (oSchedPOpt.P_fBetweenPeriod && DateTime.Now > DateTime.Today.Add(oSchedPOpt.P_timBetweenHigh.TimeOfDay))
                {
                    timApplicationProposedNext = null;
                }
                else
                {
                    // Intervals under 30 seconds start counting from now, so the first slot found
                    // is about 30 seconds ahead.
                    DateTime timApplicationProposedNextTmp = (oSchedPOpt.PtimConnectEvery < new TimeSpan(0, 0, 30))
                                                                ? DateTime.Now
                                                                : ((oSchedPOpt.P_fBetweenPeriod) ? DateTime.Today.Add(oSchedPOpt.P_timBetweenLow.TimeOfDay) : DateTime.Today);
                    TimeSpan timSpanMini = new TimeSpan(0, 0, 30);
                    TimeSpan timeSpan = (oSchedPOpt.PtimConnectEvery < timSpanMini) ? timSpanMini : oSchedPOpt.PtimConnectEvery;

                    while (
                        timApplicationProposedNextTmp <= ((oSchedPOpt.P_fBetweenPeriod) ? DateTime.Today.Add(oSchedPOpt.P_timBetweenHigh.TimeOfDay) : DateTime.Today.AddDays(1)))
                    {
                        if (DateTime.Now < timApplicationProposedNextTmp)
                        {
                            timApplicationProposedNext = timApplicationProposedNextTmp;
                            break;
                        }

                        timApplicationProposedNextTmp = timApplicationProposedNextTmp.Add(timeSpan);
                    }
                }
            }

            // A plan whose time has passed is dropped, so the periodic slot below takes its place.
            if (timNext.HasValue)
            {
                DateTime timNow = DateTime.Now;
                if (timNow > timNext.GetValueOrDefault())
                {
                    timNext = null;
                }
            }

            if (timNext == null)
            {
                timNext = timApplicationProposedNext;
                enuConnectCause = ConnectCause.Schedule;
            }

            // OUTGOING SMTP SERVER QUEUE
            if (this.moPmgConfig.POutgoing.P_TakeCareOf)
            {
                int intQLengthNotFrozen = intQLength;
                // For example, 5 queued with 2 frozen gives " (OutQ:3/Fr:2)". Emptiness is judged
                // on the total including frozen messages, so a queue holding only frozen messages
                // still goes on to the queue deadline.
                this.moOutgoingTemp.PQStat = string.Format(" (OutQ:{0}{1})", intQLengthNotFrozen - intFrozen, (intFrozen > 0 ? "/" + string.Format("Fr:{0}", intFrozen) : string.Empty));
                bool fEmpty = intQLengthNotFrozen == 0;
                if (!fEmpty)
                {
                    if (fModifyForOutQ)
                    {
                        DateTime? timCnxOutQ = this.NextConnectionForOutQ(this.moOutgoingTemp);
                        if (timCnxOutQ.HasValue)
                        {
                            if (timNext.HasValue)
                            {
                                DateTime? timCnxOutQTmp = timCnxOutQ;
                                DateTime? timNextTmp = timNext;
                                if (timCnxOutQTmp.HasValue & timNextTmp.HasValue ? timCnxOutQTmp.GetValueOrDefault() < timNextTmp.GetValueOrDefault() : false)
                                {
                                    timNext = timCnxOutQ;
                                    enuConnectCause = ConnectCause.QCritical;
                                }
                            }
                            else
                            {
                                timNext = timCnxOutQ;
                                enuConnectCause = ConnectCause.QCritical;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the out-queue connection deadline for the highest priority received: high, then
        /// normal, then low. After a transient error the delay is that priority's not-sent
        /// notification value taken as whole hours; otherwise it is the schedule's delay for that
        /// priority. The critical-since time is read from oOutgoingTemp and written back, so it
        /// lasts between calls until MResetOutQCountDown.
        /// </summary>
        private DateTime? NextConnectionForOutQ(COutgoingTemp oOutgoingTemp)
        {
            DateTime? timResult;

            // Schedule of 1st Out connection after an error on OutDeQ
            if (oOutgoingTemp.PTransientErrorOccurred)
            {
                if (oOutgoingTemp.PPriorityHighReceived)
                {
                    DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalHighPri;
                    this.SetMsgQCritical(this.moPmgConfig.POptions.PSchedule.P_enumSendHighPriOption, new TimeSpan(this.moPmgConfig.POutgoing.P_intNotifyNotSentHigh, 0, 0), ref timMsgQCritical, out timResult);
                    oOutgoingTemp.PMsgQCriticalHighPri = timMsgQCritical;
                }
                else if (this.moServiceData.POutgoingTemp.PPriorityNormalReceived)
                {
                    DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalNormalPri;
                    this.SetMsgQCritical(this.moPmgConfig.POptions.PSchedule.P_enumSendNormalPriOption, new TimeSpan(this.moPmgConfig.POutgoing.P_intNotifyNotSentNormal, 0, 0), ref timMsgQCritical, out timResult);
                    oOutgoingTemp.PMsgQCriticalNormalPri = timMsgQCritical;
                }
                else
                {
                    DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalLowPri;
                    this.SetMsgQCritical(this.moPmgConfig.POptions.PSchedule.P_enumSendLowPriOption, new TimeSpan(this.moPmgConfig.POutgoing.P_intNotifyNotSentLow, 0, 0), ref timMsgQCritical, out timResult);
                    oOutgoingTemp.PMsgQCriticalLowPri = timMsgQCritical;
                }
            }

            // Normal Schedule
            else if (oOutgoingTemp.PPriorityHighReceived)
            {
                DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalHighPri;
                this.SetMsgQCritical(this.moPmgConfig.POptions.PSchedule.P_enumSendHighPriOption, this.moPmgConfig.POptions.PSchedule.P_timDelayHighPri, ref timMsgQCritical, out timResult);
                oOutgoingTemp.PMsgQCriticalHighPri = timMsgQCritical;
            }
            else if (oOutgoingTemp.PPriorityNormalReceived)
            {
                DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalNormalPri;
                this.SetMsgQCritical(this.moPmgConfig.POptions.PSchedule.P_enumSendNormalPriOption, this.moPmgConfig.POptions.PSchedule.P_timDelayNormalPri, ref timMsgQCritical, out timResult);
                oOutgoingTemp.PMsgQCriticalNormalPri = timMsgQCritical;
            }
            else
            {
                DateTime? timMsgQCritical = oOutgoingTemp.PMsgQCriticalLowPri;
                this.SetMsgQCritical(this.moPmgConfig.POptions.PSchedule.P_enumSendLowPriOption, this.moPmgConfig.POptions.PSchedule.P_timDelayLowPri, ref timMsgQCritical, out timResult);
                oOutgoingTemp.PMsgQCriticalLowPri = timMsgQCritical;
            }

            return timResult;
        }

        /// <summary>
        /// Stamps timMsgQCritical with now if it is unset, and returns that stamp plus the delay
        /// chosen by the option: the given delay for WithinDelay, 10 seconds for Immediate, and
        /// null for Never. For example, critical since 10:00 with a 2-hour WithinDelay gives 12:00.
        /// The stamp is set even for Never.
        /// </summary>
        private void SetMsgQCritical(COptions.CSchedule.SendOutQ enuSendOption, TimeSpan timDelay, ref DateTime? timMsgQCritical, out DateTime? timConnectAt)
        {
            timConnectAt = null;

            TimeSpan? timDelayProvisoire = null;
            switch (enuSendOption)
            {
                case COptions.CSchedule.SendOutQ.WithinDelay:
                    timDelayProvisoire = timDelay;
                    break;
                case COptions.CSchedule.SendOutQ.Immediate:
                    timDelayProvisoire = new TimeSpan(0, 0, 10);
                    break;
                case COptions.CSchedule.SendOutQ.Never:
                    break;
            }

            if (!timMsgQCritical.HasValue)
            {   // once message queue is critical, it stays critical until the connection is performed, 
                // hence if the link stays of during a longer time for example, the message will not wait 
                // longer than the predefined delay to be sent when link is open again
                timMsgQCritical = DateTime.Now;
            }

            if (timDelayProvisoire.HasValue)
            {
                DateTime timDelayTotalTmp = timMsgQCritical.Value.Add(timDelayProvisoire.Value);
                if (timConnectAt.HasValue)
                {
                    DateTime timDelayTotalTmp2 = timDelayTotalTmp;
                    DateTime? timConnectAt2 = timConnectAt;
                    if (timConnectAt2.HasValue ? timDelayTotalTmp2 < timConnectAt2.GetValueOrDefault() : false)
                    {
                        timConnectAt = timDelayTotalTmp;
                    }
                }
                else
                {
                    timConnectAt = timDelayTotalTmp;
                }
            }
        }

        /// <summary>
        /// Updates the retry count after a session and builds the log message. On an error the
        /// count is loaded from P_MaxRetries when it is zero or less, and lowered by one otherwise;
        /// with 3 retries, successive errors give 3, 2, 1, 0 and then 3 again. A success or
        /// fForceNoError resets the count and leaves the message empty. An event log entry with ID
        /// 2010 is written when the matching logging option is on.
        /// </summary>
        public void MUpdateRetryCount(bool fShouldReconnect, bool fForceNoError, string strMsgCounts, out string strMsgForLog)
        {
            COptions.CSchedule oScheduleOptions = this.moPmgConfig.POptions.PSchedule;
            if (fShouldReconnect && !fForceNoError)
            {
                if (this.PRetryCount <= 0)
                {
                    this.PRetryCount = oScheduleOptions.P_MaxRetries;
                }
                else
                {
                    this.PRetryCount--;
                }

                // Zero after an error means the retries are used up, or were never allowed when
                // P_MaxRetries is 0.
                if (this.PRetryCount > 0)
                {
                    strMsgForLog = string.Format("Error occurred. Connection will be retried {0} more time(s)", this.PRetryCount);
                }
                else
                {
                    if (oScheduleOptions.P_MaxRetries == 0)
                    {
                        strMsgForLog = "Error occurred.";
                    }
                    else
                    {
                        strMsgForLog = "Error occurred. Error retries completed.";
                    }
                }

                if (this.moPmgConfig.POptions.PLogging.PfEventlogEndConnErr)
                {
                    string strEvent = "Error occurred in POP3 download session. " + strMsgCounts;
                    CServiceHost.WriteToEventLog(System.Diagnostics.EventLogEntryType.Warning, 2010, strEvent);
                }
            }
            else
            {
                this.PRetryCount = 0;
                strMsgForLog = string.Empty;
                if (this.moPmgConfig.POptions.PLogging.PfEventlogEndConnOK)
                {
                    
                    string strEvent = "POP3 download session terminated without errors. " + strMsgCounts;
                    CServiceHost.WriteToEventLog(System.Diagnostics.EventLogEntryType.Information, 2010, strEvent);
                }
            }
        }


    }
}
