/*
 * Holds the outgoing SMTP queue as a list of COblavikSmtpMsg that is loaded from and saved to XML.
 * The constructor calls M_FromXML, which reads moOutgoing.P_OutQFileXML and strips a list of
 * control characters before parsing. It then builds one message per child element and takes freeze
 * times from a CMsgsToDeleteFreeze where that object has an entry for the key. Adding, removing,
 * counting, copying and serializing take the msyncOutQueue lock, and MToXml also locks each
 * message while reading it. MGetSortedArray copies the list under the lock and sorts the copy with
 * the nested COblavikMsgSorter; MMoveToErrSubDir combines a copy to the error folder with removal
 * from the queue.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;

namespace TalneFen
{
    //--------------------------------------------------------------------------
    public class COblavikSmtpMsgs
    {
        public const string PROPNAME_DateQueued = "P_DateQueued";
        public const string PROPNAME_MailFrom = "P_MailFromClean";
        public const string PROPNAME_RcptTo = "P_RcptToToString";
        public const string PROPNAME_Subject = "P_MessageSubject";
        public const string PROPNAME_Size = "P_SizeToString";
        /// <summary>
        /// Joins the notification mode and the optional size limit in the SendNotification
        /// attribute: mode 2 with limit 500000 gives "2,500000", and mode 2 with no limit gives
        /// "2".
        /// </summary>
        const char SEP = ',';
        const string XML_Root = "Outgoing_Messages_Root";
        const string XML_Message = "Message";
        const string XML_Attr_Key = "Key";
        const string XML_Attr_Size = "Size";
        const string XML_Attr_Done = "Done";
        const string XML_Attr_InProgress = "InProgress";
        const string XML_Attr_Queued = "Queued";
        const string XML_Attr_Priority = "Priority";
        const string XML_Attr_Archive = "Archive";
        const string XML_Attr_LastNotify = "LastNotify";
        const string XML_Attr_SendNotification = "SendNotification";
        const string XML_From = "From";
        const string XML_RcptTo = "RcptTo";
        const string XML_RcptToResult = "RcptToResult";
        const string XML_Subject = "Subject";
        const string XML_ErrorInfo = "ErrorInfo";
        const string XML_LastError = "LastError";
        const string XML_DeletedByAdmin = "DeletedByAdmin";
        const string XML_FreezeUntil = "FreezeUntil";
        const string VAL_Y = "Y";
        const string VAL_N = "N";

        /// <summary>
        /// M_FromXML creates it as a new list before checking for the file, so it is non-null after
        /// construction even when the queue file is missing.
        /// </summary>
        List<COblavikSmtpMsg> mList;
        COutgoing moOutgoing;
        /// <summary>
        /// Guards mList during add, remove, enumeration and copying; FindItem reads the list
        /// without taking it.
        /// </summary>
        object msyncOutQueue = new Object();

        //----------------------------------------------------------------------
        public COblavikSmtpMsgs(COutgoing oOutgoing,
                            CMsgsToDeleteFreeze oMsgsToDeleteFreeze,
                            out string strErrMsg)
        {
            moOutgoing = oOutgoing;
            strErrMsg = string.Empty;
            // Load errors come back through strErrMsg. A message that fails to parse is skipped
            // and described there.
            M_FromXML(oMsgsToDeleteFreeze, out strErrMsg);
        }

        //----------------------------------------------------------------------
        public List<COblavikSmtpMsg> P_List
        {
            get
            {
                return mList;
            }
        }

        //----------------------------------------------------------------------
        public COblavikSmtpMsg FindItem(string strKey)
        {
            // Matches on P_FileKey with InvariantCultureIgnoreCase and returns the first match, or
            // null.
            if (mList != null)
                return mList.Find(oItem => 
                    string.Equals(oItem.P_FileKey, 
                                  strKey, 
                                  System.StringComparison.InvariantCultureIgnoreCase));
            return null;
        }

        //----------------------------------------------------------------------
        public COblavikSmtpMsg FindItem(COblavikSmtpMsg oOblavikMsg)
        {
            return FindItem(oOblavikMsg.P_FileKey);
        }

        //----------------------------------------------------------------------
        public void MAdd(COblavikSmtpMsg oMsgToQ)        // addOblavikMessage
        {
            // The key check runs before the lock is taken. A message whose key is already queued
            // is ignored without notice, which keeps keys unique among messages added through
            // MAdd.
            if (FindItem(oMsgToQ.P_FileKey) == null)
            {
                lock(msyncOutQueue)
                {
                    if (mList == null)
                        mList = new List<COblavikSmtpMsg>();
                    mList.Add(oMsgToQ);
                }
            }
        }

        //-------------------------------------------------------------------------
        public bool MRemove(COblavikSmtpMsg oOblavikMsg,
                            bool fDeleteMsgFile)  // delete message from queue
        {
            // The return value reflects only the file deletion: true when no deletion is requested
            // or the message is null, otherwise the result of MDeleteFromQueue. A non-null message
            // is taken out of the list even when that deletion fails.
            bool fRetCode;
            if (fDeleteMsgFile)
                if (oOblavikMsg == null)
                    fRetCode = true;
                else
                    fRetCode = oOblavikMsg.MDeleteFromQueue();
            else
                fRetCode = true;
            if (oOblavikMsg != null)
                lock(msyncOutQueue)
                {
                    mList.Remove(oOblavikMsg);
                }
            return fRetCode;
        }

        //--------------------------------------------------------------------------
        public void MGetOutQueueLength(out int intQLen,
                                       out int intFrozen)
        {
            // Counts messages that are neither done nor deleted by an administrator, and counts
            // the frozen ones among them again in intFrozen. Example: one done, one deleted by
            // admin, one frozen pending and one plain pending give intQLen 2 and intFrozen 1.
            intQLen = 0;
            intFrozen = 0;
            if (mList == null) return;
            try
            {
                lock(msyncOutQueue)
                {
                    foreach (COblavikSmtpMsg oMsg in mList)
                    {
                        if (!oMsg.P_Done &&
                            string.IsNullOrEmpty(oMsg.P_DeletedByAdmin))
                        {
                            intQLen++;
                            if (oMsg.P_IsFrozen)
                                intFrozen++;
                        }
                    }
                }
            }
            catch (Exception)
            {
                intQLen = 9;
                intFrozen = 9;
            }
        }

        //-------------------------------------------------------------------------
        public COblavikSmtpMsg[] MMakeArrayFromList()
        {
            COblavikSmtpMsg[] oMsgs;
            lock(msyncOutQueue)
            {
                // Returns a snapshot, so callers can iterate without holding the lock while the
                // queue changes.
                oMsgs = mList.ToArray();
            }
            return oMsgs;
        }

        //--------------------------------------------------------------------------
        public bool MMoveToErrSubDir(string strFileKey,
                                     bool fMoveFile,
                                     out string strMsg)
        {
            // Starts true so that skipping the copy (fMoveFile false) does not count as failure.
            // When the key is not found, the method says so in strMsg and still returns true.
            bool fRetCode = true;
            COblavikSmtpMsg oMsg = FindItem(strFileKey);
            if (oMsg != null)
            {
                strMsg = string.Empty;
                if (fMoveFile)
                    fRetCode = oMsg.MCopyToErrSubDir(out strMsg);
                // The file is copied to the error subdirectory first, and the queue file is
                // deleted only when fMoveFile is set and the copy succeeded. If the copy fails,
                // the entry is still removed from the list, but fRetCode stays false.
                if (MRemove(oMsg, fMoveFile && fRetCode))
                    strMsg += string.Format("The message ({0}) has been deleted from the queue.", strFileKey);
                else
                {
                    // Reached only when MDeleteFromQueue returned false. By this point MRemove has
                    // already taken the entry out of the list.
                    strMsg += string.Format("Error deleting message ({0}) from the queue.", strFileKey);
                    fRetCode = false;
                }
            }
            else
                strMsg = string.Format("Message with index {0} no longer in queue.", strFileKey);
            return fRetCode;
        }

        //---------------------------------------------------------------------------
        public long PFileSize
        {
            get
            {
                // Gives the size in bytes of the saved queue file, or 0 when the file does not
                // exist.
                if (File.Exists(moOutgoing.P_OutQFileXML))
                    return new FileInfo(moOutgoing.P_OutQFileXML).Length;
                else
                    return 0;
            }
        }

        //---------------------------------------------------------------------------
        public COblavikSmtpMsg[] MGetSortedArray(COutgoing.SortOutgoingOption enuSortOrder)
        {
            // Returns null rather than an empty array when the queue is null or empty, so callers
            // must check for it.
            if (P_List != null && P_List.Count > 0)
            {
                COblavikSmtpMsg[] oMsgs;
                lock (msyncOutQueue)
                {
                    // The array is sized and filled inside the same lock, so its length matches
                    // the contents copied.
                    oMsgs = new COblavikSmtpMsg[P_List.Count];
                    P_List.CopyTo(oMsgs);
                }
                // The copy is sorted outside the lock. ByFileKey keeps the list's insertion order,
                // which comes from file order and MAdd calls, not from the keys. Array.Sort is not
                // stable, so messages that compare equal may change places.
                if (enuSortOrder != COutgoing.SortOutgoingOption.ByFileKey)
                {
                    COblavikMsgSorter oSorter = new COblavikMsgSorter(enuSortOrder);
                    Array.Sort(oMsgs, oSorter.Compare);
                }
                return oMsgs;
            }
            return null;
        }

        //-------------------------------------------------------------------------
        public bool MToXml(string strXmlFileName,
                           ref List<string> lstErr,
                           ref int totalMsgCount)
        {
            // The document is built under the queue lock and written to disk only after the lock
            // is released, so file I/O does not hold up other queue users.
            XmlDocument xmlDoc = new XmlDocument();
            XmlNode oXmlRootNod = xmlDoc.CreateElement(XML_Root);
            xmlDoc.AppendChild(oXmlRootNod);
            totalMsgCount = 0;

            lock(msyncOutQueue)
            {
                // Enumerates mList directly; M_FromXML always creates it, so it is not null here.
                foreach (COblavikSmtpMsg oMsg in mList)
                {
                    try
                    {
                        // Locks the message itself, so its fields are read as one set against
                        // other code that locks the same message.
                        lock(oMsg)
                        {
                            XmlNode xmlNod = xmlDoc.CreateElement(XML_Message);
                            AddAttribute(xmlDoc, xmlNod, XML_Attr_Key, oMsg.P_FileKey);
                            AddAttribute(xmlDoc, xmlNod, XML_Attr_Size, oMsg.P_Size.ToString());
                            AddAttribute(xmlDoc, xmlNod, XML_Attr_Done, CConfig.BoolToStringYN(oMsg.P_Done));
                            AddAttribute(xmlDoc, xmlNod, XML_Attr_InProgress, CConfig.BoolToStringYN(oMsg.P_BeingSent));
                            AddAttribute(xmlDoc, xmlNod, XML_Attr_Queued, CConfig.InternationalDateWrite(oMsg.P_DateQueued, true));
                            AddAttribute(xmlDoc, xmlNod, XML_Attr_LastNotify, CConfig.InternationalDateWrite(oMsg.P_DateLastNotify, true));
                            AddAttribute(xmlDoc, xmlNod, XML_Attr_Archive, CConfig.BoolToStringYN(oMsg.P_SendToArchive));
                            AddAttribute(xmlDoc, xmlNod, XML_Attr_Priority, oMsg.P_PriorityHeaderValue);
                            AddAttribute(xmlDoc, xmlNod, XML_Attr_SendNotification, 
                                ((int)oMsg.P_SendNotification).ToString() +
                                ( oMsg.P_SendNotificationSizeLimit.HasValue ? SEP + oMsg.P_SendNotificationSizeLimit.Value.ToString() : string.Empty ) );
                            xmlNod.InnerText = string.Empty;
                            // The element is attached before its children are added. If adding a
                            // child throws, the partial Message stays in the document, the error
                            // goes to lstErr and totalMsgCount is not incremented. The count can
                            // therefore be lower than the number of Message elements.
                            XmlNode messageNode = oXmlRootNod.AppendChild(xmlNod);

                            AddNode(xmlDoc, messageNode, XML_From, oMsg.P_MailFrom);
                            foreach (string strRcpt in oMsg.P_RcptTo)
                                AddNode(xmlDoc, messageNode, XML_RcptTo, strRcpt);
                            // RcptToResult elements are written only when the result list exists.
                            if (oMsg.P_RcptToResult != null)
                                foreach (string strRcptResult in oMsg.P_RcptToResult)
                                    AddNode(xmlDoc, messageNode, XML_RcptToResult, strRcptResult);
                            AddNode(xmlDoc, messageNode, XML_Subject, oMsg.P_MessageSubject);
                            // Optional texts are left out when null or empty, and on reload the
                            // matching properties are then not set.
                            AddNodeWithInfo(xmlDoc, messageNode, XML_LastError, oMsg.P_LastTransientError);
                            AddNodeWithInfo(xmlDoc, messageNode, XML_ErrorInfo, oMsg.P_ErrorInfo);
                            AddNodeWithInfo(xmlDoc, messageNode, XML_DeletedByAdmin, oMsg.P_DeletedByAdmin);
                            // P_FreezeUntil is nullable, and no element is written when it has no
                            // value. On reload, M_FromXML sets a freeze time only for messages
                            // that have this element.
                            if (oMsg.P_FreezeUntil != null)
                                AddNode(xmlDoc, messageNode, XML_FreezeUntil, CConfig.InternationalDateWrite((DateTime)(oMsg.P_FreezeUntil), true));

                            totalMsgCount++;
                        }
                    }
                    catch (Exception ex)
                    {
                        lstErr.Add(string.Format("Add message Key={0} to list: {1}", oMsg.P_FileKey, ex.Message));
                    }
                }
            }
            try
            {
                // Overwrites the file as UTF-8. True is returned only after Save completes; any
                // open or write failure is added to lstErr and returns false.
                using (StreamWriter sw = new StreamWriter(strXmlFileName, false, Encoding.UTF8))
                {
                    xmlDoc.Save(sw);
                    return true;    // success
                }
            }
            catch (Exception ex)
            {
                lstErr.Add(string.Format("Error writing Outqueue status to XML file ({0}): {1}", Path.GetFileName(strXmlFileName), ex.Message));
                return false;
            }
        }

        //-------------------------------------------------------------------------
        void AddAttribute(XmlDocument xmlDoc,
                          XmlNode xmlNod,
                          string attribName,
                          string attribValue)
        {
            var xmlAttr = xmlDoc.CreateAttribute(attribName);
            xmlAttr.Value = attribValue;
            xmlNod.Attributes.Append(xmlAttr);
        }

        //-------------------------------------------------------------------------
        void AddNode(XmlDocument xmlDoc,
                          XmlNode xmlNod,
                          string nodeName,
                          string innerVal)
        {
            XmlNode newNode = xmlDoc.CreateElement(nodeName);
            newNode.InnerText = innerVal;
            xmlNod.AppendChild(newNode);
        }

        //-------------------------------------------------------------------------
        void AddNodeWithInfo(XmlDocument xmlDoc,
                          XmlNode xmlNod,
                          string nodeName,
                          string innerVal)
        {
            // Skips null and empty values, so missing information leaves no empty element behind.
            if (!string.IsNullOrEmpty(innerVal))
                AddNode(xmlDoc, xmlNod, nodeName, innerVal);
        }

        //-------------------------------------------------------------------------
        void M_FromXML(CMsgsToDeleteFreeze oMsgsToDeleteFreeze, 
                       out string strErrMsg)
        {
            strErrMsg = string.Empty;
            // A fresh list replaces any previous one. A missing file means an empty queue and is
            // not treated as an error.
            mList = new List<COblavikSmtpMsg>();
            if (!File.Exists(moOutgoing.P_OutQFileXML))
            {
                // empty Outq
                return;
            }
            try
            {
                // The file is read with the system default encoding and cleaned as text before it
                // is parsed.
                using (StreamReader sr = new StreamReader(moOutgoing.P_OutQFileXML, Encoding.Default))
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    string xml = sr.ReadToEnd();
                    xml = xml.Replace("unknown-8bit", Encoding.Default.BodyName);   // Replace illegal encoding name
                    // Each Replace removes one control character from the raw text, because
                    // XmlDocument rejects most characters below 0x20. Tab and line feed are not in
                    // the list and survive, while carriage return is removed.
                    xml = xml.Replace("\x0001", string.Empty);
                    xml = xml.Replace("\x0002", string.Empty);
                    xml = xml.Replace("\x0003", string.Empty);
                    xml = xml.Replace("\x0004", string.Empty);
                    xml = xml.Replace("\x0005", string.Empty);
                    xml = xml.Replace("\x0006", string.Empty);
                    xml = xml.Replace("\x0007", string.Empty);
                    xml = xml.Replace("\x0008", string.Empty);
                    xml = xml.Replace("\x000C", string.Empty);
                    xml = xml.Replace("\x000B", string.Empty);
                    xml = xml.Replace("\x000D", string.Empty);
                    xml = xml.Replace("\x000E", string.Empty);
                    xml = xml.Replace("\x000F", string.Empty);
                    xml = xml.Replace("\x0010", string.Empty);
                    xml = xml.Replace("\x0011", string.Empty);
                    xml = xml.Replace("\x0012", string.Empty);
                    xml = xml.Replace("\x0013", string.Empty);
                    xml = xml.Replace("\x0014", string.Empty);
                    xml = xml.Replace("\x0015", string.Empty);
                    xml = xml.Replace("\x0016", string.Empty);
                    xml = xml.Replace("\x0017", string.Empty);
                    xml = xml.Replace("\x0018", string.Empty);
                    xml = xml.Replace("\x0019", string.Empty);
                    xml = xml.Replace("\x001A", string.Empty);
                    xml = xml.Replace("\x001B", string.Empty);
                    xml = xml.Replace("\x001C", string.Empty);
                    xml = xml.Replace("\x001D", string.Empty);
                    xml = xml.Replace("\x001E", string.Empty);
                    xml = xml.Replace("\x001F", string.Empty);
                    TextReader tr = new StringReader(xml);
                    xmlDoc.Load(tr);

                    // Each child element becomes one message, and section and strXml are reset for
                    // each element so the error text refers to it.
                    foreach (XmlNode xmlNode in xmlDoc.DocumentElement.ChildNodes)
                    {
                        string section = "Messages root";
                        string strXml = xmlNode.OuterXml;
                        try
                        {
                            COblavikSmtpMsg oMsg = new COblavikSmtpMsg(moOutgoing);
                            // Attributes are read before child elements, so P_FileKey is already
                            // set when the FreezeUntil element looks up the freeze list. Unknown
                            // attributes are ignored.
                            foreach (XmlAttribute xmlAttrib in xmlNode.Attributes)
                            {
                                switch (xmlAttrib.Name)
                                {
                                    case XML_Attr_Key:
                                        oMsg.P_FileKey = xmlAttrib.Value;
                                        break;
                                    case XML_Attr_Size:
                                        // 0 is passed as the fallback to CConfig.StringToInt.
                                        oMsg.P_Size = CConfig.StringToInt(xmlAttrib.Value, 0);
                                        break;
                                    case XML_Attr_Done:
                                        oMsg.P_Done = CConfig.StringToBool(xmlAttrib.Value);
                                        break;
                                    case XML_Attr_InProgress:
                                        oMsg.P_BeingSent = CConfig.StringToBool(xmlAttrib.Value);
                                        break;
                                    case XML_Attr_Queued:
                                        // Attributes are applied in document order. LastNotify
                                        // falls back to P_DateQueued, so it only gets the parsed
                                        // queue date when Queued comes before it. Otherwise it
                                        // gets whatever the new COblavikSmtpMsg holds.
                                        oMsg.P_DateQueued = CConfig.InternationalDateRead(xmlAttrib.Value, true, DateTime.Now.AddDays(-1));
                                        break;
                                    case XML_Attr_LastNotify:
                                        oMsg.P_DateLastNotify = CConfig.InternationalDateRead(xmlAttrib.Value, true, oMsg.P_DateQueued);
                                        break;
                                    case XML_Attr_Archive:
                                        oMsg.P_SendToArchive = CConfig.StringToBool(xmlAttrib.Value);
                                        break;
                                    case XML_Attr_Priority:
                                        oMsg.P_PriorityHeaderValue = xmlAttrib.Value;
                                        break;
                                    case XML_Attr_SendNotification:
                                        oMsg.P_SendNotificationSet(xmlAttrib.Value);
                                        break;
                                }
                            }

                            // Child elements may repeat. Every RcptTo and RcptToResult adds an
                            // entry, while a repeated single-valued element overwrites the earlier
                            // value.
                            foreach (XmlNode childNode in xmlNode.ChildNodes)
                            {
                                section = "Message node";
                                strXml = childNode.OuterXml;
                                switch (childNode.Name)
                                {
                                    case XML_From:
                                        oMsg.P_MailFrom = childNode.InnerText;
                                        break;
                                    case XML_RcptTo:
                                        oMsg.M_RcptToAdd(childNode.InnerText);
                                        break;
                                    case XML_RcptToResult:
                                        oMsg.P_RcptToResultAdd(childNode.InnerText);
                                        break;
                                    case XML_Subject:
                                        oMsg.P_MessageSubject = childNode.InnerText;
                                        break;
                                    case XML_LastError:
                                        oMsg.P_LastTransientError = childNode.InnerText;
                                        break;
                                    case XML_ErrorInfo:
                                        oMsg.P_ErrorInfo = childNode.InnerText;
                                        break;
                                    case XML_DeletedByAdmin:
                                        oMsg.P_DeletedByAdmin = childNode.InnerText;
                                        break;
                                    case XML_FreezeUntil:
                                        // A matching entry in the freeze list takes precedence
                                        // over the stored date. Otherwise the stored text is
                                        // parsed, with the start of yesterday as the fallback. The
                                        // list is consulted only when the message has a
                                        // FreezeUntil element.
                                        CMsgToFreeze oMsgToFreeze = oMsgsToDeleteFreeze.FindItem(new CMsgToFreeze(oMsg.P_FileKey));
                                        oMsg.P_FreezeUntil = (oMsgToFreeze == null ?
                                            CConfig.InternationalDateRead(childNode.InnerText, true, DateTime.Today.AddDays(-1))
                                            : oMsgToFreeze.P_FreezeUntil);
                                        break;
                                }
                            }
                            // The message is added only after all its parsing succeeded, so one
                            // that throws midway is left out of the queue. This bypasses MAdd, so
                            // duplicate keys in the file are all kept.
                            mList.Add(oMsg);
                        }
                        catch (Exception ex)
                        {
                            // Uses the same error format as the adjustments file: message,
                            // section, and up to 80 characters of the failing XML with CR LF shown
                            // as <crlf>. The section tells whether the failure came among the
                            // attributes or the child nodes.
                            strErrMsg += string.Format("{0}: {1}, parsing XML: {2}...\r\n",
                                        ex.Message, section,
                                        (strXml.Length >= 81 ? strXml.Remove(80) : strXml).Replace("\x0D\x0A", "<crlf>")); // Short CR,LF in one line              
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures to open, read or Load the file end up here, before any message is
                // added, so mList stays empty.
                strErrMsg += string.Format("Outgoing queue XML file ({0}) access error: {1}", 
                            Path.GetFileName(moOutgoing.P_OutQFileXML), ex.Message);
            }
        }

        //--------------------------------------------------------------------------
        class COblavikMsgSorter: IComparer<COblavikSmtpMsg>
        {
            COutgoing.SortOutgoingOption menuSortOrder;
            public COblavikMsgSorter(COutgoing.SortOutgoingOption enuSortOrder)
            {
                menuSortOrder = enuSortOrder;
            }
            /// <summary>
            /// Orders messages for MGetSortedArray. BySize puts smaller sizes first, and
            /// ByPriorityThenSize compares priority and then size. ByPriorityKeepOrder compares
            /// priority and then queue date, so equal priorities stay oldest first. Any other
            /// option returns 0 for every pair.
            /// </summary>
            public int Compare(COblavikSmtpMsg oMsgX, COblavikSmtpMsg oMsgY)
            {
                switch (menuSortOrder)
                {
                    case COutgoing.SortOutgoingOption.BySize:
                        return CompareInt(oMsgX.P_Size, oMsgY.P_Size);
                    case COutgoing.SortOutgoingOption.ByPriorityThenSize:
                        int intComp = ComparePriority(oMsgX.P_MsgPriority, oMsgY.P_MsgPriority);
                        if (intComp == 0)
                            return CompareInt(oMsgX.P_Size, oMsgY.P_Size);
                        else
                            return intComp;
                    case COutgoing.SortOutgoingOption.ByPriorityKeepOrder:
                        intComp = ComparePriority(oMsgX.P_MsgPriority, oMsgY.P_MsgPriority);
                        if (intComp == 0)
                            intComp = DateTime.Compare(oMsgX.P_DateQueued, oMsgY.P_DateQueued);
                        return intComp;
                }
                return 0;
            }
            int CompareInt(long intX, long intY)
            {
                // A three-way comparison without subtraction; once equality is ruled out, <= only
                // sees strictly smaller values. Example: sizes 100 and 2000 give -1, so the
                // 100-byte message sorts first.
                if (intX == intY)
                    return 0;
                else if (intX <= intY)
                    return -1;
                else
                    return 1;
            }
            int ComparePriority(COblavikSmtpMsg.MsgPriority prioX, COblavikSmtpMsg.MsgPriority prioY)
            {
                // Compares the enum's underlying values, so the member with the lower value sorts
                // first.
                if (prioX == prioY)
                    return 0;
                else if (prioX <= prioY)
                    return -1;
                else
                    return 1;
            }

        }   // end of class
    }   // end of COblavikSmtpMsgs class
}
