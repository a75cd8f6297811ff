using System.Runtime.InteropServices;

namespace Soltezo.Inverter
{
	/// <summary>
	/// The device DTM's communication with the drive.
	/// </summary>
	[ComVisible(false)]
	public class DtmCommunication
	{
		/// <summary>
		/// Called with the outcome of a queued request (TransactionRequestInfo.callBack).
		/// </summary>
		public delegate void callbackFunction(CommunicationResult result);
	}
}
