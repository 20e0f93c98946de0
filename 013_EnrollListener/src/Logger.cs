using log4net;

namespace EnrollListener
{
	/// <summary>The client connection log of the listener (log4net logger "EnrollListener.Client").</summary>
	internal static class Logger
	{
		public static readonly ILog ClientLogger = LogManager.GetLogger(typeof(Logger).Assembly, "EnrollListener.Client");
	}
}
