/*
 * Tracks, per POP3 server and login, the message IDs already seen, each with its first-seen date
 * and too-big flag, plus a connection error counter and last connection time. Lookups, additions,
 * clearing and XML export of the ID dictionary take the same private lock. The error counter and
 * flags are not locked. MsgIDsToXml writes the stored IDs as one account element into a caller's
 * document.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace Pmg.Service.Tasks
	{
	public class CPop3AccountTemp
		{
		private object msyncIncMsgIDsAccess= new object();
		public CPop3AccountTemp(string strPop3Server, string strPop3Username)
			{
			PPop3Server= strPop3Server;
			PPop3Login= strPop3Username;
			PIncMsgIDs= new Dictionary<string,CIncMsgID>();
			PLastConnection= DateTime.MinValue;
			}

		public string PPop3Server { get; private set; }
		public string PPop3Login { get; private set; }
		public Dictionary<string, CIncMsgID> PIncMsgIDs { get; private set; }
		public bool PErrInPevisousSession { get; set; }
		public int PConnectErrorCounter { get; private set; }
		public DateTime PLastConnection { get; set; }

		public bool MMsgIDinOldSection(string strMsgID, out DateTime? datFirstSeen, out bool fWasTooBig)
			{
			// Lookups clean the ID first, while MAddMsgIdToCollection stores strKey as given, so
			// callers must add cleaned keys for lookups to match.
			strMsgID= CIncMsgID.CleanMsgID(strMsgID);
			lock(msyncIncMsgIDsAccess)
			{
			if(PIncMsgIDs!= null && PIncMsgIDs.ContainsKey(strMsgID))
				{
				CIncMsgID oMsgID= PIncMsgIDs[strMsgID];
				datFirstSeen= oMsgID.PFirstSeen;
				fWasTooBig= oMsgID.PTooBig;
				// When the date is before this millenium or just marked for immediate delete,
				// then set it to the default marker. We don't want the old or deleting stuff to expire.
				if(datFirstSeen.Value.Year< 2000 || datFirstSeen== CIncMsgID.DATE_DeleteImm)
					{ datFirstSeen= CIncMsgID.DATE_FirstSeen_Default; }
				return true;
				}
			}
			// When the ID is not stored, callers get null and false.
			datFirstSeen= null;
			fWasTooBig= false;
			return false;
			}

		public void MClearMsgIDs()
			{
			lock(msyncIncMsgIDsAccess)
				{
				PIncMsgIDs.Clear();
				}
			}

		public bool PHasMsgIDs { get { return (PIncMsgIDs != null && PIncMsgIDs.Count> 0); } }
		public bool MAddMsgIdToCollection(string strKey, CIncMsgID oMsgID)
			{
			lock(msyncIncMsgIDsAccess)
				{
				// A duplicate key keeps the stored entry, and false tells the caller nothing was
				// added.
				if(PIncMsgIDs.ContainsKey(strKey))
					{ return false; }

				PIncMsgIDs.Add(strKey, oMsgID);
				return true;
				}
			}

		public void M_ConnectErrCounterReset()
			{
			PConnectErrorCounter= 0;
			}
		public bool M_ConnectErrCounterIncrement(int intOptionsLoggingErrThreshold, bool fPop3AccountNoWarn)
			{
			// With warnings off the counter resets and the call never signals.
			if(fPop3AccountNoWarn) { PConnectErrorCounter= 0; return false; }

			// The counter stops at the threshold, so it cannot grow without bound. With threshold
			// 3, successive calls return false, false, true, true. With threshold 0 it never
			// counts and never signals.
			if(PConnectErrorCounter< intOptionsLoggingErrThreshold)
				{ PConnectErrorCounter++; }
			return (intOptionsLoggingErrThreshold> 0 && PConnectErrorCounter>= intOptionsLoggingErrThreshold);
			}

		public void MsgIDsToXml(ref XmlDocument xmlMsgIDs, ref XmlNode rootNode, ref int totalMsgIDsCount)
			{
			// An empty account adds no element and leaves the running total unchanged.
			if(PIncMsgIDs!= null && PIncMsgIDs.Count> 0)
				{
				lock(msyncIncMsgIDsAccess)
					{
					totalMsgIDsCount+= PIncMsgIDs.Count;

					XmlNode pop3AccountNode= xmlMsgIDs.CreateElement("POP3Account");
					XmlAttribute pop3AccountNodeAttrib= xmlMsgIDs.CreateAttribute("Server");
					pop3AccountNodeAttrib.Value= this.PPop3Server;  pop3AccountNode.Attributes.Append(pop3AccountNodeAttrib);
					pop3AccountNodeAttrib= xmlMsgIDs.CreateAttribute("Username");
					pop3AccountNodeAttrib.Value= this.PPop3Login;  pop3AccountNode.Attributes.Append(pop3AccountNodeAttrib);
					pop3AccountNode.InnerText= string.Empty;
					XmlNode returnedAccountNode= rootNode.AppendChild(pop3AccountNode);

					foreach(KeyValuePair<string, CIncMsgID> entry in PIncMsgIDs)
						{
						XmlNode newMsgID= xmlMsgIDs.CreateElement("MessageID");
						XmlAttribute newMsgIdAttrib= xmlMsgIDs.CreateAttribute("FirstSeen");
						newMsgIdAttrib.Value= TalneFen.CConfig.InternationalDateWrite(entry.Value.PFirstSeen, true);
						newMsgID.Attributes.Append(newMsgIdAttrib);
						// The TooBig attribute appears only on too-big entries and holds the
						// message size.
						if(entry.Value.PTooBig)
							{
							newMsgIdAttrib= xmlMsgIDs.CreateAttribute("TooBig");
							newMsgIdAttrib.Value= entry.Value.PMsgSize.ToString();
							newMsgID.Attributes.Append(newMsgIdAttrib);
							}
						newMsgID.InnerText= entry.Value.PID;
						returnedAccountNode.AppendChild(newMsgID);
						}
					}
				}
			}
		}
	}
