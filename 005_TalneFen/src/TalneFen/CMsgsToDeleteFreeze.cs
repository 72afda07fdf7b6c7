/*
 * Tracks administrator requests against outgoing-queue messages: which file keys to delete and
 * which to freeze until a given time. The requests are kept in the XML file at
 * moOutgoing.PDelFromOutQXML. Constructing CMsgsToDeleteFreeze reads that file through
 * M_UpdateList into two lists matched case-insensitively by file key. AddToList replaces any entry
 * with the same key, M_ToXML writes both lists back, and MKillXmlFile removes the file. Each list
 * stays null until its first entry is added, so callers of PMsgsToDelete, PMsgsToFreeze and
 * FindItem must allow for null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Xml;

namespace TalneFen
{
    //-------------------
    public class CMsgToDelete
    {
        public string P_FileKey { get; set; }
        public string P_Admin { get; set; }
    }   // end CMsgToDelete

    //-------------------
    public class CMsgToFreeze
    {
        public string P_FileKey { get; set; }
        /// <summary>
        /// DateTime.MinValue stands for "no freeze time"; M_ToXML then writes an empty Until
        /// attribute instead of a formatted date.
        /// </summary>
        public DateTime P_FreezeUntil { get; set; }

        public CMsgToFreeze()
        {
        }

        /// <summary>
        /// Serves as a search probe: FindItem compares only P_FileKey, so P_FreezeUntil can stay
        /// DateTime.MinValue here.
        /// </summary>
        public CMsgToFreeze(string strFileKey)
        {
            P_FileKey = strFileKey;
        }

        public CMsgToFreeze(string strFileKey, DateTime datetimeFreeze)
        {
            P_FileKey = strFileKey;
            P_FreezeUntil = datetimeFreeze;
        }
    }   // end CMsgToFreeze
    
    //--------------------
    public class CMsgsToDeleteFreeze
    {
        const string XML_OutqAdjust_Root = "Outq_Adjustments_Root";
        const string XML_Delete = "Delete";
        const string XML_Freeze = "Freeze";
        const string XML_Attr_Admin = "Admin";
        const string XML_Attr_Until = "Until";

        /// <summary>
        /// Null until the file yields a Delete element or AddToList is called; every reload through
        /// FromXML resets it to null first.
        /// </summary>
        List<CMsgToDelete> mlistMsgsToDelete;
        List<CMsgToFreeze> mlistMsgsToFreeze;
        /// <summary>
        /// Supplies the path PDelFromOutQXML, which is used by reading, writing and deleting alike.
        /// </summary>
        COutgoing moOutgoing;

        //------------------------
        public CMsgsToDeleteFreeze(COutgoing oOutgoing)
        {
            moOutgoing = oOutgoing;
            // Loads at once, so the lists reflect the file as it is at construction.
            M_UpdateList();
        }

        //----------------------------------------------------------------------
        public List<CMsgToDelete> PMsgsToDelete
        {
            get
            {
                return mlistMsgsToDelete;
            }
        }

        //----------------------------------------------------------------------
        public List<CMsgToFreeze> PMsgsToFreeze
        {
            get
            {
                return mlistMsgsToFreeze;
            }
        }

        //----------------------------------------------------------------------
        public void M_UpdateList()
        {
            // Rereads the file and discards the current lists. The error text from FromXML is
            // dropped here, so failures leave the lists partly filled or null with no report to
            // the caller.
            string strErrMsg;
            FromXML(out strErrMsg);
        }

        //-------------------------------------------------------------------------
        void FromXML(out string strErrMsg)
        {
            strErrMsg = string.Empty;
            // Both lists are cleared first, so a missing or unreadable file leaves them null
            // rather than holding stale entries from an earlier load.
            mlistMsgsToDelete = null;
            mlistMsgsToFreeze = null;

            if (!File.Exists(moOutgoing.PDelFromOutQXML))
                return;
            try
            {
                using (StreamReader sr = new StreamReader(moOutgoing.PDelFromOutQXML, Encoding.Default))
                {
                    // Names the element kind being parsed, for the error text. Because it is
                    // declared outside the loop, it keeps the last kind seen.
                    string section = "Doc root";
                    XmlDocument xmlDoc = new XmlDocument();
                    // The file is read as text with the system default encoding and parsed from a
                    // string, so the encoding name in the declaration can be changed before
                    // XmlDocument sees it.
                    string xml = sr.ReadToEnd();
                    xml = xml.Replace("unknown-8bit", Encoding.Default.BodyName);   // Replace illegal encoding name
                    TextReader tr = new StringReader(xml);
                    xmlDoc.Load(tr);
                    string strXml = xmlDoc.DocumentElement.OuterXml;
                    // Only elements named Delete or Freeze are used; other child nodes fall
                    // through the switch. A failure in one element is caught inside the loop, so
                    // later elements still load.
                    foreach (XmlNode xmlNode in xmlDoc.DocumentElement.ChildNodes)
                    {                        
                        try
                        {
                            strXml = xmlNode.OuterXml;
                            switch (xmlNode.Name)
                            {
                                case XML_Delete:
                                    {
                                        section = "To Delete";
                                        CMsgToDelete oMsgToDelete = new CMsgToDelete();
                                        // Only the Admin attribute is read and any others are
                                        // ignored; without it, P_Admin stays null.
                                        foreach (XmlAttribute xmlAttrib in xmlNode.Attributes)
                                        {
                                            switch (xmlAttrib.Name)
                                            {
                                                case XML_Attr_Admin:
                                                    oMsgToDelete.P_Admin = xmlAttrib.Value;
                                                    break;
                                            }
                                        }
                                        // The element text is the file key. A later element with
                                        // the same key replaces this one through AddToList.
                                        oMsgToDelete.P_FileKey = xmlNode.InnerText;
                                        AddToList(oMsgToDelete);
                                        break;
                                    }
                                case XML_Freeze:
                                    {
                                        section = "To Freeze";
                                        CMsgToFreeze oMsgToFreeze = new CMsgToFreeze(xmlNode.InnerText);
                                        foreach (XmlAttribute xmlAttrib in xmlNode.Attributes)
                                        {
                                            switch (xmlAttrib.Name)
                                            {
                                                case XML_Attr_Until:
                                                    // Without an Until attribute, P_FreezeUntil stays
                                                    // DateTime.MinValue. With one, DateTime.MinValue is
                                                    // passed as the fallback value to
                                                    // CConfig.InternationalDateRead.
                                                    oMsgToFreeze.P_FreezeUntil = CConfig.InternationalDateRead(xmlAttrib.Value, true, DateTime.MinValue);
                                                    break;
                                            }
                                        }
                                        AddToList(oMsgToFreeze);
                                        break;
                                    }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Each error line holds the message, the section, then the element's
                            // XML cut to its first 80 characters when longer, with CR LF pairs
                            // shown as <crlf>. For example, a 200-character element contributes 80
                            // characters plus "...". Lines accumulate, so every bad element is
                            // reported.
                            strErrMsg += string.Format("{0}: {1}, parsing XML: {2}...\r\n",
                                ex.Message, section,
                                (strXml.Length >= 81 ? strXml.Remove(80) : strXml).Replace("\x0D\x0A", "<crlf>")); // Short CR,LF in one line              
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures to open, read or Load the file land here; they happen before any
                // element is processed, so both lists stay null.
                strErrMsg += string.Format("Outgoing queue XML file ({0}) access error: {1}",
                            Path.GetFileName(moOutgoing.PDelFromOutQXML), ex.Message);
            }
        }

        //-------------------------------------------------------------------------
        public CMsgToDelete FindItem(CMsgToDelete oMsgToDelete)
        {
            // Compares P_FileKey alone with InvariantCultureIgnoreCase, so "ABC" finds "abc".
            // Returns the first match, or null when the list is null or nothing matches.
            if (mlistMsgsToDelete != null)
                return mlistMsgsToDelete.Find(oItem =>
                    string.Equals(oItem.P_FileKey,
                                  oMsgToDelete.P_FileKey,
                                  System.StringComparison.InvariantCultureIgnoreCase));
            return null;
        }

        //-------------------------------------------------------------------------
        public CMsgToFreeze FindItem(CMsgToFreeze oMsgToFreeze)
        {
            if (mlistMsgsToFreeze != null)
                return mlistMsgsToFreeze.Find(oItem =>
                    string.Equals(oItem.P_FileKey,
                                  oMsgToFreeze.P_FileKey,
                                  System.StringComparison.InvariantCultureIgnoreCase));
            return null;
        }

        //----------------------------------------------------------------------
        void RemoveItem(CMsgToDelete oMsgToDelete)
        {
            // Looks up by key rather than by reference, so a different object with the same key
            // removes the stored entry.
            CMsgToDelete oThis = FindItem(oMsgToDelete);
            if (oThis != null)
                mlistMsgsToDelete.Remove(oThis);
        }

        //----------------------------------------------------------------------
        void RemoveItem(CMsgToFreeze oMsgToFreeze)
        {
            CMsgToFreeze oThis = FindItem(oMsgToFreeze);
            if (oThis != null)
                mlistMsgsToFreeze.Remove(oThis);
        }

        //----------------------------------------------------------------------
        public void AddToList(CMsgToDelete oItem)
        {
            // The first add creates the list. Later adds remove any entry with the same key before
            // appending, so keys added this way stay unique and the newest object moves to the
            // end: [A, B] plus "a" gives [B, a].
            if (mlistMsgsToDelete == null)
                mlistMsgsToDelete = new List<CMsgToDelete>();
            else
                RemoveItem(oItem);
            mlistMsgsToDelete.Add(oItem);
        }

        //----------------------------------------------------------------------
        public void AddToList(CMsgToFreeze oItem)
        {
            // Applies the same replace-then-append rule to freeze entries, so a later Freeze for a
            // key overrides the earlier date.
            if (mlistMsgsToFreeze == null)
                mlistMsgsToFreeze = new List<CMsgToFreeze>();
            else
                RemoveItem(oItem);
            mlistMsgsToFreeze.Add(oItem);
        }

        //---------------------------
        public void M_ToXML( out string strErrMsg)
        {
            // The whole document is built in memory before the file is overwritten. A null list
            // adds no elements, so with both lists null the file holds only an empty
            // Outq_Adjustments_Root.
            strErrMsg = string.Empty;
            XmlDocument xmlDoc = new XmlDocument();
            XmlNode oXmlRootNod = xmlDoc.CreateElement(XML_OutqAdjust_Root);
            xmlDoc.AppendChild(oXmlRootNod);
            if (mlistMsgsToDelete != null)
                foreach (CMsgToDelete oMsgToDelete in mlistMsgsToDelete)
                {
                    XmlNode xmlNod = xmlDoc.CreateElement(XML_Delete);
                    XmlAttribute xmlAttrib = xmlDoc.CreateAttribute(XML_Attr_Admin);
                    xmlAttrib.Value = oMsgToDelete.P_Admin;
                    xmlNod.Attributes.Append(xmlAttrib);
                    xmlNod.InnerText = oMsgToDelete.P_FileKey;
                    oXmlRootNod.AppendChild(xmlNod);
                }
            if (mlistMsgsToFreeze != null)
                foreach (CMsgToFreeze oMsgToFreeze in mlistMsgsToFreeze)
                {
                    XmlNode xmlNod = xmlDoc.CreateElement(XML_Freeze);
                    XmlAttribute xmlAttrib = xmlDoc.CreateAttribute(XML_Attr_Until);
                    xmlAttrib.Value = oMsgToFreeze.P_FreezeUntil == DateTime.MinValue ?
                                        string.Empty : CConfig.InternationalDateWrite(oMsgToFreeze.P_FreezeUntil, true);
                    xmlNod.Attributes.Append(xmlAttrib);
                    xmlNod.InnerText = oMsgToFreeze.P_FileKey;
                    oXmlRootNod.AppendChild(xmlNod);
                }
            try
            {
                // Opening with append set to false replaces the file, and the content is written
                // as UTF-8.
                using (StreamWriter sw = new StreamWriter(moOutgoing.PDelFromOutQXML, false, Encoding.UTF8))
                {
                    xmlDoc.Save(sw);
                }
            }
            catch (Exception ex)
            {
                strErrMsg += string.Format("Error writing QutQ MsgIDs to clear/freeze to XML file ({0}): {1}",
                        Path.GetFileName(moOutgoing.PDelFromOutQXML), ex.Message);
            }
        }

        //-------------------------------------------------------------------------
        public bool MKillXmlFile(out string strErr)
        {
            // Returns true when the file is absent or was deleted; on an exception it puts the
            // message in strErr and returns false. The in-memory lists are left as they are.
            try
            {
                if (File.Exists(moOutgoing.PDelFromOutQXML))
                    File.Delete(moOutgoing.PDelFromOutQXML);
                strErr = string.Empty;
                return true;
            }
            catch (Exception ex)
            {
                strErr = ex.Message;
                return false;
            }
        }
    }   // end CMsgsToDeleteFreeze
}
