using System;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using TorriBex.Biometric.DigitalPersona;
using TorriBex.SmartCard.Applet;
using TorriBex.SmartCard.Container;
using TorriBex.SmartCard.Parser.FASCN;
using TorriBex.SmartCard.Reader;

// Usage: FINGERPRINT_SCANNER=finger.pgm PCSC_STANDIN_DIR=folder mono TorriBexDevicesExample.exe
class Program
{
	static void Main()
	{
		var scanner = new UareUFingerprintScanner();
		try
		{
			scanner.Open();
			byte[] raw;
			scanner.Capture(out raw, null, null);
			Console.WriteLine("Fingerprint: {0}x{1} pixels at {2} dpi, {3} bytes",
				scanner.ScannerInfo.RawImageWidth, scanner.ScannerInfo.RawImageHeight, scanner.ScannerInfo.RawImageResolution, raw.Length);
		}
		finally
		{
			scanner.Close();
		}

		using (IReader reader = ReaderFactory.CreateReader(ReaderFactory.GetAvailableReaders().First()))
		{
			reader.Open();
			Console.WriteLine("Reader:      " + reader.Name);
			Console.WriteLine("ATR:         " + BitConverter.ToString(reader.PowerOnCard()));
			var applet = new PivApplet();
			if (!applet.Validate(reader))
			{
				Console.WriteLine("No PIV application on the card");
				return;
			}
			foreach (IContainer container in new IContainer[] { applet.CHUID, applet.CertPIVAuth })
			{
				container.Selected = true;
				container.Validate(reader);
			}
			applet.Read(reader);
			var fascn = FascnParser.Parse(applet.CHUID.FASCN);
			Console.WriteLine("FASC-N:      agency {0}, system {1}, credential {2}, person {3}",
				fascn.AgencyIdentifier, fascn.SystemCode, fascn.CredentialNumber, fascn.PersonIdentifier);
			Console.WriteLine("GUID:        " + BitConverter.ToString(applet.CHUID.GUID));
			Console.WriteLine("Expiration:  {0:yyyy-MM-dd}", applet.CHUID.Expiration);
			Console.WriteLine("PIV Auth:    " + new X509Certificate2(applet.CertPIVAuth.Certificate).Subject);
		}
	}
}
