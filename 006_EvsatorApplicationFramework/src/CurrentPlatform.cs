
/*
 * Holds one process-wide IPlatform in a static, settable property that starts as null.
 */
namespace Evsator.Application.Framework
{
	public static class CurrentPlatform
	{
		private static IPlatform _platform;

		public static IPlatform Platform { get { return _platform; } set { _platform = value; } }
	}
}
