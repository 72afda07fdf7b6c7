/*
 * Appends tab-separated lines to one of three log kinds: connection, inbound message or outbound
 * message. The kind is chosen once by the constructor, together with a daily or monthly period.
 * Each public write method first checks that the instance was built for its kind and formats one
 * line. Then, under a lock, it derives the current file name, writes the header line if that file
 * does not exist yet, and appends the line. Because the file name is recomputed on every write, a
 * new day or month starts a new file with its own header, and write failures are rethrown with the
 * log directory in the message.
 */
using System;
using System.IO;
using GenUtilC;
using TalneFen;


/*
 * Log file format
 * We use tabs as separators since they are not used in usual content of columns
 * (such TSV format is well supported by Excel), column header line is always
 * set as the 1st line in the log file.
 * CRLF is used as a line separator as usual.
 */

namespace Pmg.Service
{
    public class CLogFile
    {
        /// <summary>
        /// Every line written below must keep the same column count as the matching header from
        /// WriteFirstLine, so each column is separated by this tab.
        /// </summary>
        private const char SEP = '\t';

        private string mstrLogDirPath;
        private COptions.CLogging moLogging;
        /// <summary>
        /// Serialises the exists-check, header write and append, so two threads using this instance
        /// cannot both create the same file or interleave their lines.
        /// </summary>
        private object syncLock = new object();

        public CLogFile(CConfig oConfig, COptions.CLogging oLogging, COptions.CLogging.LogType enuType, COptions.CLogging.LogPeriod enuPeriod)
        {
            moLogging = oLogging;
            PType = enuType;
            PPeriod = enuPeriod;
            // The log directory must exist before any write. When the check fails, the out string
            // becomes the exception message, so construction fails instead of the later writes.
            if (!oConfig.MCheckCreateLogDir(out mstrLogDirPath))
            {
                throw new Exception(mstrLogDirPath);
            }
        }

        public COptions.CLogging.LogPeriod PPeriod { get; private set; }
        public COptions.CLogging.LogType PType { get; private set; }

        public void MLogConnect(DateTime datBegin, double dblMinutes,
            int intNbMsgRecv, long lngSzMsgRecv, int intNbMsgSent, long lngSzMsgSent)
        {
            // Each instance serves only the log kind it was built for; calling another kind's
            // method throws.
            if (PType != COptions.CLogging.LogType.CnxLog )
            {
                throw new Exception("Invalid use !");
            }
            // Minutes are rounded by Convert.ToInt64, which rounds halves to even: 2.5 gives 2 and
            // 3.5 gives 4. The counts and sizes are written exactly as passed, in the header's
            // column order.
            string strData = DateToStr(datBegin)
                + SEP + Convert.ToInt64(dblMinutes).ToString()
                + SEP + intNbMsgRecv.ToString()
                + SEP + lngSzMsgRecv.ToString()
                + SEP + intNbMsgSent.ToString()
                + SEP + lngSzMsgSent.ToString();
            string strFileName;
            try
            {
                lock (syncLock)
                {
                    strFileName = GetFilenameAndPrep();
                    File.AppendAllLines(strFileName, new string[]{strData});
                }
            }
            catch(Exception oEx)
            {
                throw new Exception(string.Format("Write connection log in {0}: {1}", mstrLogDirPath, oEx.Message));
            }
        }

        public void MLogInbound(string strPop3AccountKey, string strFrom, string strToOrig, string strCcOrig,
            string strFwdTo, string strSubject, int intSize, string strOrigIP)
        {
            // moLogging holds the flags that decide which columns are filled, so it is required
            // here; a hidden column is left empty but keeps its separator.
            if (PType != COptions.CLogging.LogType.InboundLog || moLogging == null )
            {
                throw new Exception("Invalid use !");
            }

            // Conforming the chars used to the log system
            strFrom = CUtil.ReplaceNonPrinting(strFrom, string.Empty);
            strToOrig = CUtil.ReplaceNonPrinting(strToOrig, string.Empty);
            strCcOrig = CUtil.ReplaceNonPrinting(strCcOrig, string.Empty);
            strSubject = CUtil.ReplaceNonPrinting(strSubject, " "); // not removed but replaced by space

            // Make the line
            string strData = DateToStr (DateTime.Now)
                + SEP + strPop3AccountKey
                + SEP + (moLogging.PLogIncoming[(int)COptions.CLogging.LogInboundCol.From] ? strFrom : string.Empty)
                + SEP + (moLogging.PLogIncoming[(int)COptions.CLogging.LogInboundCol.Orig] ?
                    strToOrig + SEP + strCcOrig + SEP + strFwdTo + SEP : SEP.ToString() + SEP + SEP )
                + SEP + (moLogging.PLogIncoming[(int)COptions.CLogging.LogInboundCol.Subject] ? strSubject : string.Empty)
                + SEP + intSize.ToString()
                + SEP + (moLogging.PLogIncoming[(int)COptions.CLogging.LogInboundCol.OrigIP] ? strOrigIP : string.Empty)
                ;

            // Record in file
            string strFileName;
            // The line built above has ten columns, matching the header. Both branches of the Orig
            // choice emit four separators, whether or not they add the three address fields, and
            // the last of those fills the empty column the header leaves after Forwarded To.
            // Disabling any column therefore never shifts the later ones.
            try
            {
                lock (syncLock)
                {
                    strFileName = GetFilenameAndPrep();
                    File.AppendAllLines(strFileName, new string [] { strData });
                }
            }
            catch (Exception oEx)
            {
                throw new Exception(string.Format("Write incoming log in {0}: {1}", mstrLogDirPath, oEx.Message));
            }
        }

        public void MLogOutbound(string strFrom, string strTo, string strSubject, long intSize)
        {
            if (PType != COptions.CLogging.LogType.OutLog || moLogging == null)
            {
                throw new Exception("Invalid use !");
            }

            // Conforming the chars used to the log system
            strSubject = CUtil.ReplaceNonPrinting(strSubject, " "); // not removed but replaced by space

            // Make the line
            string strData = DateToStr (DateTime.Now)
                + SEP + (moLogging.PLogOutgoing[(int)COptions.CLogging.LogOutgoingCol.From] ? strFrom : string.Empty)
                + SEP + (moLogging.PLogOutgoing[(int)COptions.CLogging.LogOutgoingCol.To] ? strTo : string.Empty)
                + SEP + (moLogging.PLogOutgoing[(int)COptions.CLogging.LogOutgoingCol.Subject] ? strSubject : string.Empty)
                + SEP + intSize.ToString()
                ;

            // Record in file
            string strFileName;
            // Five columns: date, From, To, Subject and size. Disabled columns stay empty but keep
            // their separator.
            try
            {
                lock (syncLock)
                {
                    strFileName = GetFilenameAndPrep();
                    File.AppendAllLines(strFileName, new string [] { strData });
                }
            }
            catch (Exception oEx)
            {
                throw new Exception(string.Format("Write outgoing log in {0}: {1}", mstrLogDirPath, oEx.Message));
            }
        }

        private string GetFilenameAndPrep()
        {
            // The header is written only when the file is missing, so a file deleted between
            // writes is recreated with its header on the next write.
            var strFilePath = Path.Combine(mstrLogDirPath, Filename());
            if (!File.Exists(strFilePath))
            {
                WriteFirstLine(strFilePath);
            }

            return strFilePath;
        }

        private string Filename()
        {
            string strFilename = string.Empty;
            // The name is the kind prefix, then the current date in the period's format, then
            // .txt, for example IncomingYYYY-MM-DD.txt when daily or ConnectYYYY-MM.txt when
            // monthly. An unset kind or period throws, and the write methods rethrow it as their
            // own error.
            switch (PType)
            {
                case COptions.CLogging.LogType.InboundLog: strFilename = "Incoming"; break;
                case COptions.CLogging.LogType.OutLog: strFilename = "Outgoing"; break;
                case COptions.CLogging.LogType.CnxLog: strFilename = "Connect"; break;
                default: throw new Exception("CLogfile: PType not set");
            }
            switch(PPeriod)
            {
                case COptions.CLogging.LogPeriod.Daily: strFilename += DateTime.Now.ToString("yyyy-MM-dd");break;
                case COptions.CLogging.LogPeriod.Monthly: strFilename += DateTime.Now.ToString("yyyy-MM");break;
                default: throw new Exception("CLogfile: PPeriod not set");
            }
            return strFilename+".txt";
        }

        private void WriteFirstLine(string strFileName)
        {
            string strTitles = string.Empty;
            switch (this.PType)
            {
                case COptions.CLogging.LogType.InboundLog:
                    strTitles = "date - time" + SEP + "POP3 server/account" + SEP + "From"
                        + SEP + "To (orig.)" + SEP + "Cc (orig.)" + SEP + "Forwarded To" + SEP + SEP
                        + "Subject" + SEP + "Size (bytes)" + SEP + "Orig. IP Addr."
                        ;
                    break;
                case COptions.CLogging.LogType.OutLog:
                    strTitles = "date - time" + SEP + "From" + SEP + "To"
                        + SEP + "Subject" + SEP + "Size (bytes)"
                        ;
                    break;
                case COptions.CLogging.LogType.CnxLog:
                    strTitles = "date - time" + SEP + "duration (min.)" + SEP + "Incoming (count)"
                        + SEP + "Incoming (kB)" + SEP + "Outgoing (count)" + SEP + "Outgoing (kB)"
                        ;
                    break;
            }
            // WriteAllLines creates the file holding only this header line; it is reached only
            // when the file does not exist.
            File.WriteAllLines(strFileName, new string[] { strTitles });
        }

        private string DateToStr(DateTime dat)
        {
            // Uses the current culture's short date and long time patterns, so the text of the
            // first column depends on the machine's regional settings.
            return dat.ToShortDateString() + " " + dat.ToLongTimeString();
        }
    }
}
