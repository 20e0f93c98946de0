using System;
using System.Collections.Generic;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.IO;
using System.Windows.Forms;
using log4net;

using Evsator.Application.Framework;

namespace Evsator.PivCheck.Blacklists.Plugins
{
	/// <summary>
	/// The TWIC CCL plugin is responsible for verifying a user's TWIC card
	/// against the Canceled Card List.
	/// </summary>
	public class TWICCCLPlugin : IBlacklistPlugin, IDisposable
	{
		private static readonly ILog log = LogManager.GetLogger(typeof(TWICCCLPlugin));
		private IConfigurationSerializer serializer;
		
		/// <summary>
		/// Supposedly this URL will always point to the latest CCL file
		/// </summary>
        public const string DEFAULT_URL = "https://universalenroll.dhs.gov/ccl/CCL.CSV";

		/// <summary>
		/// Supposedly this URL will always point to the latest CCL MD5 hash
		/// </summary>
        public const string DEFAULT_MD5 = "https://universalenroll.dhs.gov/ccl/CCL.CSV.MD5";

		/// <summary>
		/// Key in the config data whose value is an instance of TwicCclConfigData
		/// </summary>
		public const string CONFIG_KEY = "Evsator.TWICCCLPlugin.ConfigData";
		private TwicCclConfigData cclConfig;

		/// <summary>
		/// At this number of consecutive failures, occasional subsequent failures
		/// are no longer logged.
		/// </summary>
		const int suppressThreshhold = 3;

		/// <summary>
		/// The consecutive number of times that a CCL download has failed
		/// This is only used when not running interactively.
		/// </summary>
        private int failureCount;

		/// <summary>
		/// Gets the blacklist control (see interface for docs)
		/// </summary>
		public BlacklistControlBase BlacklistControl
		{
			get
			{
				return new TwicCclBlacklistControl();
			}
		}
		
		/// <summary>
		/// Gets the name of the plugin (see interface for docs)
		/// </summary>
		public string Name
		{
			get
			{
				return "TWIC CCL Plugin";
			}
		}
		
		/// <summary>
		/// Gets the key names of the configuration data that this plugin needs.
		/// Currently this is just one key, whose value is an instance of
		/// TwicCclConfigData.
		/// </summary>
		public System.Collections.Generic.ICollection<string> ConfigurationKeyNames
		{
			get
			{
				return new System.Collections.Generic.List<string>(
					new string[] { CONFIG_KEY });
			}
		}
		
		/// <summary>
		/// Gets the location of the TWIC cache directory
		/// </summary>
        private static string CacheDir
        {
            get
            {
                string dir = Path.Combine(Directories.DataDir, "cache");
                
                if (!Directory.Exists(dir))
                    Directory.CreateDirectory(dir);

                return dir;
            }
        }
		
		/// <summary>
		/// Gets the location of the cached CCL, in the 
		/// Application Framework's data directory + a 
		/// subdirectory called "cache"
		/// </summary>
		private static string CacheFile
        {
            get
            {
                return Path.Combine(CacheDir, "ccl.txt");
            }
        }
		
		/// <summary>
		/// Gets the location of the cached CCL MD5 hash, in the 
		/// Application Framework's data directory + a 
		/// subdirectory called "cache"
		/// </summary>
		private static string CacheMd5File
        {
            get
            {
                return Path.Combine(CacheDir, "ccl.md5");
            }
        }
		
		/// <summary>
		/// Gets the location of the SQLite database, in the 
		/// Application Framework's data directory + a 
		/// subdirectory called "cache"
		/// </summary>
		public static string DbFile
        {
            get
            {
                return Path.Combine(CacheDir, "ccl.db");
            }
        }

		/// <summary>
		/// Gets the time of the last update to the TWIC CCL
		/// </summary>
		public static DateTime LastUpdate
		{
			get
			{
				DbStorage source = new DbStorage();
				return source.LastUpdate;
			}
		}

		#region IBlacklistPlugin Members

		/// <summary>
		/// Performs a credential verification against the TWIC CCL (see interface for
		/// detailed documentation)
		/// </summary>
        public void Verify(ICardholderCredentials credential,
                           bool interactive,
                           IAuditSession session)
        {
            if ((credential.CardId.Length != 32) || ((credential.CardId.Length == 32) && (credential.CardId.Substring(0, 4) != "7099")))
            {
                log.DebugFormat("Card {0} is not a TWIC, nothing to check against the TWIC CCL.", credential.CardId);
            }
            else if ((credential.ExpirationDate.Year > 2000) && (credential.ExpirationDate.Date <= DateTime.Today))
            {
                throw new BlacklistVerificationException("Card is expired");
            }
            else
            {
                ServicePointManager.ServerCertificateValidationCallback = ((sender, certificate, chain, sslPolicyErrors) =>
                {
                    if (sslPolicyErrors != System.Net.Security.SslPolicyErrors.None)
                    {
                        log.WarnFormat("Invalid certificate: " + sslPolicyErrors, new object[0]);
                        return false;
                    }
                    return true;
                });
                Update(null, interactive);
                try
                {
                    PerformVerify(credential);
                    session.TwicCclResult = TwicCclResults.Verified;
                }
                catch (BlacklistVerificationException)
                {
                    session.TwicCclResult = TwicCclResults.Failed;
                    throw;
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Error while checking CCL: {0}", ex.Message);
                    session.TwicCclResult = TwicCclResults.Error;
                    if (interactive)
                    {
                        throw;
                    }
                }
            }
        }

		/// <summary>
		/// Update the locally stored Canceled Card List to the latest version 
		/// (see interface for detailed documentation)
		/// </summary>
		public void Update(BlacklistProgress progress)
		{
			this.Update(progress, false);
		}

		///<summary>
		/// Update the locally stored Canceled Card List to the latest version 
		/// (see interface for detailed documentation)
		/// </summary>
		/// <param name="progress">This lets us track progress.</param>
		/// <param name="interactive">If you're running interactively and the update 
		/// fails, it throws. If you're not running interactively and the update fails,
		/// it fails silently.</param>
		private void Update(BlacklistProgress progress, bool interactive)
		{
			lock (typeof(TWICCCLPlugin))
			{
				log.DebugFormat("Performing TWIC CCL update...");
				DateTime lastTime = LastUpdate;

				try
				{
					if (cclConfig.autoDownload)
					{
						if (lastTime < DateTime.Now.AddHours(cclConfig.downloadHours * -1))
						{
							CacheCcl(cclConfig.url, cclConfig.md5,
								 delegate(string msg, long current, long total)
									{
										if (progress != null)
											progress(msg, (int)current, (int)total);
									});
							log.Debug("TWIC CCL update complete.");
							failureCount = 0;
						}
					}
				}
                catch (Exception)
				{
					if (lastTime < DateTime.Now.AddHours(cclConfig.warnHours * -1))
					{
						string fmt = "Warning: Unable to retrieve live TWIC CCL and " +
							"the last update was more than " + cclConfig.warnHours + " hours ago.";
							
						if (interactive || ++failureCount <= suppressThreshhold ||
								(failureCount % 100) == 0)
							log.Warn(fmt);

						if (interactive)
							MessageBox.Show(fmt, "CCL",
								MessageBoxButtons.OK,
								MessageBoxIcon.Asterisk);
					}

					if (cclConfig.warnHours == 0)
						throw;
				}
			}
		}
		
		/// <summary>
		/// Initializes the TWIC CCL plugin (see interface for detailed documentation)
		/// </summary>
        public void Initialize(IConfigurationSerializer configSerializer,
                               ILicenseController licenseController)
        {
            this.serializer = configSerializer;
            this.cclConfig = serializer.Get<TwicCclConfigData>(CONFIG_KEY) ?? new TwicCclConfigData();
        }
		
		/// <summary>
		/// Disposes the TWIC CCL plugin (see interface for detailed documentation)
		/// </summary>
		public void Dispose()
		{
		}

		#endregion


		#region Private members

	    private static byte[] ComputeMd5(Stream data)
	    {
	        byte[] computedHash = new MD5CryptoServiceProvider().ComputeHash(data);

	        StringBuilder hash = new StringBuilder();
	        foreach (byte x in computedHash)
	            hash.Append(x.ToString("X2"));

	        return new UTF8Encoding().GetBytes(hash.ToString());
	    }

		private static bool CompareMd5(byte[] readMd5, byte[] calcMd5)
		{
			bool good = false;

			if (readMd5.Length == calcMd5.Length)
			{
				int ndx = 0;

				while (ndx < readMd5.Length && (readMd5[ndx] == calcMd5[ndx]))
					ndx++;

				if (ndx == readMd5.Length)
					good = true;
			}

			return good;
		}

		private static bool CompareHash(string cacheUrl, string cacheMd5)
		{
			bool good = false;

			try
			{
				// read hash out of md5 file
				byte[] readMd5;
				using (StreamReader reader = new StreamReader(GetResponseStream(cacheMd5)))
				{
					readMd5 = new UTF8Encoding().GetBytes((reader.ReadLine() ?? "").Trim().ToUpper());
				}

				// compute hash out of stream
				byte[] calcMd5;
				using (Stream responseStream = GetResponseStream(cacheUrl))
				{
					calcMd5 = ComputeMd5(responseStream);
				}

				if (CompareMd5(readMd5, calcMd5))
				{
					log.DebugFormat("Downloaded hash ({0}) matches computed hash ({1})",
						Encoding.ASCII.GetString(readMd5, 0, readMd5.Length),
						Encoding.ASCII.GetString(calcMd5, 0, calcMd5.Length));
					good = true;
				}
				else
				{
					log.ErrorFormat("Downloaded hash ({0}) does not match computed hash ({1})",
						Encoding.ASCII.GetString(readMd5, 0, readMd5.Length),
						Encoding.ASCII.GetString(calcMd5, 0, calcMd5.Length));
				}
			}
			catch (WebException e)
			{
				log.DebugFormat("Could not download MD5 hash at {0}: {1}",
					cacheMd5, e.Message);
			}

			return good;
		}

        public static void CacheCcl(string cacheUrl, string cacheMd5)
        {
            CacheCcl(cacheUrl, cacheMd5, null);
        }

		public delegate void CacheStatusDelegate(string msg, long current, long total);

		public static void CacheCcl(string cacheUrl, string cacheMd5, CacheStatusDelegate callback)
		{
			log.DebugFormat("Downloading CCL from {0}", cacheUrl);

			// download into the file cache
			long length;
			using (Stream responseStream = GetResponseStream(cacheUrl, out length))
			{
				using (FileStream writeStream = new FileStream(CacheFile, FileMode.Create, FileAccess.Write))
				{
					const int bytes = 4096;
					byte[] readBytes = new byte[bytes];

					int n;
					while ((n = responseStream.Read(readBytes, 0, readBytes.Length)) > 0)
					{
						writeStream.Write(readBytes, 0, n);

						if (callback != null && length > 0)
							callback("Downloading CCL...", writeStream.Position, length);
					}
				}
			}

			log.Info("CCL successfully downloaded and cached.");

			string calculatedMd5;
			if (!string.IsNullOrEmpty(cacheMd5))
			{
				// The md5 is there, read it and store it
				using (StreamReader reader = new StreamReader(GetResponseStream(cacheMd5)))
				{
					calculatedMd5 = reader.ReadLine();
				}
			}
			else
			{
				// The md5 should not be downloaded, so let's calculate one
				using (FileStream fileStream = new FileStream(CacheFile, FileMode.Open))
				{
					byte[] hash = ComputeMd5(fileStream);
					calculatedMd5 = Encoding.ASCII.GetString(hash, 0, hash.Length);
				}
			}

			// Write the md5 to that file
			using (StreamWriter writer = new StreamWriter(new FileStream(
				CacheMd5File, FileMode.Create, FileAccess.Write)))
			{
				writer.WriteLine(calculatedMd5);
			}

			if (!CompareHash("file://" + CacheFile, "file://" + CacheMd5File))
				throw new Exception("Not a valid TWIC CCL (MD5).");


			log.InfoFormat("MD5 successfully {0} and cached.",
				string.IsNullOrEmpty(cacheMd5) ? "computed" : "downloaded");

			if (callback != null)
				callback("CCL is valid, building database...", 1, 1);

			log.Debug("Building CCL database...");
			new DbStorage().BuildDbFromFile(CacheFile, callback);
			log.Debug("CCL database has been built.");
			using (new FileInfo(DbFile).OpenWrite())
			{
			}
			File.Delete(CacheFile);
			File.Delete(CacheMd5File);
		}

		private static void PerformVerify(ICardholderCredentials credential)
		{
			FascnParser parser = new FascnParser();
			byte[] input = parser.ConvertToBytes(credential.CardId);

			StringBuilder byteString = new StringBuilder(50);
			for (int i = 0; i < input.Length; i++)
			{
				byteString.Append(String.Format("{0:X2}", input[i]));
			}

			string readableFascn = credential.CardId;
			string rawFascnHex = byteString.ToString();

			log.DebugFormat("Human readable FASC-N: {0}, hex: {1}",
				readableFascn, rawFascnHex);

			DbStorage dbrw = new DbStorage();
			// check if card is canceled
			if(dbrw.FindFascn(rawFascnHex))
			{
				log.WarnFormat("Card ({0},{1}) is on the CCL.",
					readableFascn, rawFascnHex);
				throw new BlacklistVerificationException("FASC-N is on the CCL.");
			}
		}

		private static Stream GetResponseStream(String requestUrl)
		{
			long unused;
			return GetResponseStream(requestUrl, out unused);
		}

		private static Stream GetResponseStream(String requestUrl, out long length)
		{
			Uri requestUri = new Uri(requestUrl);
			if (requestUri.IsFile)
			{
				FileInfo realFile = new FileInfo(requestUri.LocalPath);
				length = realFile.Length;
				return new FileStream(requestUri.LocalPath, FileMode.Open, FileAccess.Read);
			}

			// first establish a session, so that they send us the session cookie we need to complete the download
			string cookie;
			using (WebResponse response = WebRequest.Create(requestUrl).GetResponse())
			{
				cookie = response.Headers["Set-Cookie"];
				if (!String.IsNullOrEmpty(cookie))
				{
					int semicolon = cookie.LastIndexOf(';');
					if (semicolon >= 0)
						cookie = cookie.Substring(0, semicolon);
				}
			}

			// download using the session cookie, like the browser does
			WebRequest request = WebRequest.Create(requestUrl);
			if (!String.IsNullOrEmpty(cookie))
			{
				request.Headers["Cookie"] = cookie;
			}

			WebResponse downloadResponse = request.GetResponse();
			length = downloadResponse.ContentLength;
			return downloadResponse.GetResponseStream();
		}

		#endregion

		/// <summary>
		/// Configuration data associated with the TWIC CCL. This will be keyed in the serializer
		/// with the CONFIG_KEY constant.
		/// </summary>
		public class TwicCclConfigData
		{
			/// <summary>
			/// The URL to download the latest CCL file. If autoDownload is disabled, then this
			/// is only used when the user uses the UI to manually update the CCL.
			/// </summary>
			public string url = TWICCCLPlugin.DEFAULT_URL;

			/// <summary>
			/// The URL to download the latest MD5 hash that corresponds to the CCL file.
			/// DHS has been known to leave this stale, so use a null MD5 URL unless you know
			/// you can trust it.
			/// <para/>
			/// If the MD5 URL is null, then we will always compute the MD5 hash.
			/// <para/>
			/// If autoDownload is disabled, then this is only used when the user uses the UI to 
			/// manually update the CCL.
			/// </summary>
			public string md5 = TWICCCLPlugin.DEFAULT_MD5;

			/// <summary>
			/// If an update fails and the last update is more than this many hours old, warn
			/// through either a MessageBox or log4net.
			/// </summary>
			public int warnHours = 24;

			/// <summary>
			/// This defines a gap between live CCL downloads, to avoid downloading too often.
			/// </summary>
			public int downloadHours = 1;

			/// <summary>
			/// If enabled, the CCL will be downloaded as needed without user interaction.
			/// </summary>
			public bool autoDownload = false;
		}
	}
}
