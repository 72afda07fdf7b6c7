using System.Net.Sockets;

using GenUtilC.GenRex;
using TalneFen;

namespace LannoLix
{
	/// <summary>
	/// Message Received Event generation
	/// </summary>
	public delegate void DataReceivedHandler(object sender, string strData);
}
