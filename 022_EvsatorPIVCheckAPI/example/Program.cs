using System;
using Evsator.PIVCheckAPI;

// Usage: mono PIVCheckAPIExample.exe LICENSE-KEY
class Program
{
	static int Main(string[] args)
	{
		Console.WriteLine("SystemID: " + PIVCheckAPICore.SystemID);
		Console.WriteLine("Version:  " + PIVCheckAPICore.Version);
		try
		{
			using (var core = new PIVCheckAPICore(args.Length > 0 ? args[0] : null))
			{
				foreach (string reader in core.SmartCardManager.Readers)
					Console.WriteLine("Reader:   " + reader);
			}
			return 0;
		}
		catch (LicenseException e)
		{
			Console.WriteLine("The licence was refused: " + e.Message);
			return 1;
		}
	}
}
