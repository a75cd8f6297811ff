namespace Draviria.MotorProgrammingInfo
{
	/// <summary>
	/// One relation between parameters of the motor programming information.
	/// </summary>
	public class RelationalProperty
	{
	}
}
