/*
 * Checks a card ID against a downloadable hotlist by configuring and running a fresh blacklist
 * plugin on each call, using the URLs and cache age set on this object. Check returns normally
 * when the card passes and throws PIVCheckAPIException when the plugin rejects it.
 */
using Evsator.Application.Framework;
using Evsator.PivCheck.Blacklists.Plugins;

namespace Evsator.PIVCheckAPI
{
	class CclManager : ICclManager
	{
		private string uri = "https://twicprogram.tsa.dhs.gov/TWICWebApp/DownloadHotList.do";
		private string md5uri = "https://twicprogram.tsa.dhs.gov/TWICWebApp/DownloadHotListMD5.do";
		private int cacheAge;

		public string URI
		{
			get { return uri; }
			set { uri = value; }
		}

		public string MD5URI
		{
			get { return md5uri; }
			set { md5uri = value; }
		}

		public int CacheAge
		{
			get { return cacheAge; }
			set { cacheAge = value; }
		}

		public void Check(string fascn)
		{
			try
			{
				TWICCCLPlugin.TwicCclConfigData data = new TWICCCLPlugin.TwicCclConfigData();
				data.autoDownload = true;
				// CacheAge reaches the plugin as its download interval in hours, and it is 0 until
				// set.
				data.downloadHours = cacheAge;
				data.url = uri;
				data.md5 = md5uri;
				IConfigurationSerializer xmlWorker = new DictionaryConfigurationSerializer();
				xmlWorker.Set("Evsator.TWICCCLPlugin.ConfigData", data);
				TWICCCLPlugin plugin = new TWICCCLPlugin();
				plugin.Initialize(xmlWorker, null);
				CardholderCredentials credentials = new CardholderCredentials();
				credentials.CardId = fascn;
				plugin.Verify(credentials, false, new AuditSession());
			} catch (BlacklistVerificationException exception) {
				throw new PIVCheckAPIException(exception.Message);
			}
		}
	}
}
