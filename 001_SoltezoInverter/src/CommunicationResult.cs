/*
 * Holds the outcome of one exchange as a mutable record. Each public property reads and writes its
 * own private field with no checks, so whatever a caller stores, null included, comes back
 * unchanged.
 */
using System.Runtime.InteropServices;

namespace Soltezo.Inverter
{
	/// <summary>
	/// ComVisible(false) keeps this type hidden from COM callers even when the assembly itself is
	/// exposed to COM.
	/// </summary>
	[ComVisible(false)]
	public class CommunicationResult
	{
		private string mInvokeId;

		private string mTag;

		private bool mSuccess;

		private string mCommand;

		private string mReceiveData;

		private string mCommunicationError;

		private int mErrorCode;

		private string mDescriptor;

		private string mCommandType;

		private string mParameterID;

		public string InvokeId
		{
			get
			{
				return mInvokeId;
			}
			set
			{
				mInvokeId = value;
			}
		}

		public string Tag
		{
			get
			{
				return mTag;
			}
			set
			{
				mTag = value;
			}
		}

		/// <summary>
		/// Success and ErrorCode are stored separately, and nothing here keeps them consistent with
		/// each other.
		/// </summary>
		public bool Success
		{
			get
			{
				return mSuccess;
			}
			set
			{
				mSuccess = value;
			}
		}

		public string Command
		{
			get
			{
				return mCommand;
			}
			set
			{
				mCommand = value;
			}
		}

		public string ReceiveData
		{
			get
			{
				return mReceiveData;
			}
			set
			{
				mReceiveData = value;
			}
		}

		public string CommunicationError
		{
			get
			{
				return mCommunicationError;
			}
			set
			{
				mCommunicationError = value;
			}
		}

		public int ErrorCode
		{
			get
			{
				return mErrorCode;
			}
			set
			{
				mErrorCode = value;
			}
		}

		public string Descriptor
		{
			get
			{
				return mDescriptor;
			}
			set
			{
				mDescriptor = value;
			}
		}

		public string CommandType
		{
			get
			{
				return mCommandType;
			}
			set
			{
				mCommandType = value;
			}
		}

		public string ParameterID
		{
			get
			{
				return mParameterID;
			}
			set
			{
				mParameterID = value;
			}
		}

		/// <summary>
		/// Until a caller assigns them, every string property stays null, Success false and
		/// ErrorCode zero.
		/// </summary>
		public CommunicationResult()
		{
		}
	}
}
