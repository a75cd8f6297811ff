/*
 * Carries one request's data in public fields, and Clone copies every field into a fresh object,
 * so reassigning a copy's fields leaves the original's fields untouched.
 */
using System;
using System.Runtime.InteropServices;

namespace Soltezo.Inverter
{
	[ComVisible(false)]
	public class TransactionRequestInfo
	{
		public string invokeId;

		public string command;

		public string dataId;

		public string data;

		public string data2;

		public string data3;

		public string data4;

		public string data5;

		public DtmCommunication.callbackFunction callBack;

		/// <summary>
		/// Stays at DateTime.MinValue unless a caller assigns it.
		/// </summary>
		public DateTime timeStamp;

		public string commandType;

		public string parameterID;

		/// <summary>
		/// The copy is shallow: the strings and the callBack delegate are shared references, which
		/// is harmless because both are immutable, while timeStamp is copied by value.
		/// </summary>
		internal TransactionRequestInfo Clone()
		{
			TransactionRequestInfo transactionRequestInfo = new TransactionRequestInfo();
			transactionRequestInfo.invokeId = invokeId;
			transactionRequestInfo.command = command;
			transactionRequestInfo.dataId = dataId;
			transactionRequestInfo.data = data;
			transactionRequestInfo.data2 = data2;
			transactionRequestInfo.data3 = data3;
			transactionRequestInfo.data4 = data4;
			transactionRequestInfo.data5 = data5;
			transactionRequestInfo.callBack = callBack;
			transactionRequestInfo.timeStamp = timeStamp;
			transactionRequestInfo.commandType = commandType;
			transactionRequestInfo.parameterID = parameterID;
			return transactionRequestInfo;
		}
	}
}
