using System.Net.Sockets;

using GenUtilC.GenRex;
using talnefen;

namespace LannoLix
{
	/// <summary>
	/// Message Received Event generation
	/// </summary>
	public delegate void DataReceivedHandler(object sender, string strData);
}
