using System.Diagnostics;
using System.Runtime.InteropServices;

namespace Soltezo.Inverter
{
	/// <summary>
	/// Resources shared by the whole device DTM: the trace source its classes write to.
	/// </summary>
	[ComVisible(false)]
	internal static class SharedResource
	{
		internal static TraceSource trace = new TraceSource("Soltezo.Inverter");
	}
}
