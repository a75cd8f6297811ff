using System.Runtime.InteropServices;

namespace Soltezo.Inverter
{
	/// <summary>
	/// The device DTM that owns an INVInfoClass and hands itself to it.
	/// </summary>
	[ComVisible(false)]
	public class FdtInterfaceImpl
	{
	}
}
