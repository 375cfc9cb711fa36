/*
 * Declares an empty class that holds no state and has only a parameterless constructor.
 */
namespace MsgConnect
{
	public class MCSocketConnectionEntry
	{
		public MCSocketConnectionEntry()
		{
		}
	}
}
