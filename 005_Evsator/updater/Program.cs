using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using Evsator.Application.Framework;

[assembly: AssemblyTitle("Blacklist Updater")]
[assembly: AssemblyVersion("5.6.1")]

namespace Evsator.Applications.Verification.BlacklistUpdater
{
	/// <summary>
	/// The PACS Service's part in the blacklist updates (RunBlacklistUpdater, BlacklistUpdaterInterval):
	/// the configured blacklist plug-ins, loaded as 005 loads them, are updated at start and then every
	/// interval, the settings read anew each time.
	/// </summary>
	internal static class Program
	{
		private static void Main()
		{
			IApplicationFramework framework = AppFramework.Init();
			while (framework.Configuration.RunBlacklistUpdater)
			{
				Console.WriteLine("Updating " + string.Join(", ", framework.Configuration.ConfiguredBlacklistPlugins.Select(p => p.Name)));
				framework.BlacklistController.Update((message, current, total) => Console.WriteLine("{0} ({1}/{2})", message, current, total));
				Console.WriteLine("Next update in {0} hours", framework.Configuration.BlacklistUpdaterInterval);
				Thread.Sleep(TimeSpan.FromHours(framework.Configuration.BlacklistUpdaterInterval));
				framework.ResetConfiguration();
			}
			Console.WriteLine("The blacklist updater is off");
		}
	}
}
