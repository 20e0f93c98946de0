/*
 * Locates, reads and writes the server's public key file, and tests a server connection by
 * downloading that key. The file name comes from the configured server URL, so the key belongs to
 * whichever URL is configured at the moment of the read or write. CheckServerConnection points the
 * configuration at the address under test, fetches the key through the framework, restores the
 * settings and reports the outcome in a message box.
 */
using System;
using System.Linq;
using System.IO;
using System.Windows.Forms;

namespace Evsator.Application.Framework
{
    public class KeyManager : IKeyManager
    {
		/// <summary>
		/// Pathname to the server's key.
		/// </summary>
		public string KeyPath 
		{
			// Colons are removed from the URL to form the name, so "host:443" becomes
			// "host443-server.pub" inside the keys folder.
			get { return Path.Combine(AppFramework.KeysFolder, _framework.Configuration.ServerUrl.Replace(":","") + "-server.pub"); }
		}

		/// <summary>
		/// True, if PubKey key is present.
		/// </summary>
		public bool HasServerKey 
		{
			get { return File.Exists(KeyPath); }
		}

        readonly private IApplicationFramework _framework;

        public KeyManager(IApplicationFramework framework)
        {
            _framework = framework;
        }

		/// <summary>
		/// The key of the server.  Reads or writes the key to a file.
		/// </summary>
		public byte[] PubKey 
		{
			get
			{
				byte[] key;
				// File.OpenRead throws when the file is missing rather than returning null.
				// HasServerKey is the test for that case.
				using(FileStream fs = File.OpenRead(KeyPath) ) 
				{
					// The buffer is sized from the file length and filled by a single Read call.
					key = new byte[new FileInfo(KeyPath).Length];
					fs.Read(key, 0, key.Length);
				}
				return key;
			}
			set
			{
                // File.Create creates or truncates, so a new key replaces any existing file.
                using(FileStream fs = File.Create(KeyPath) )
                    fs.Write(value, 0, value.Length);
			}
		}

        /// <summary>
        /// Setting PubKey while ServerUrl holds the tested ip stores the downloaded key under a
        /// file named after that ip, not the previously configured server.
        /// </summary>
        public void CheckServerConnection(string ip, string port)
		{
			bool adjustColor = false;
			string message = "";
			string title = "Connection Failure";

            // save current values
			string currentServerUrl = _framework.Configuration.ServerUrl;
			int currentServerPort = _framework.Configuration.ServerPort;

			try
			{
				int tryPort;
				// Any parse failure, including overflow or a null string, sets a data-error
				// message and returns. The finally block still restores the settings and shows
				// that message.
				try 
				{
					tryPort = int.Parse(port);
				} 
				catch 
				{
					title = "Data Error";
					message = "The text in the 'Server port' field cannot be converted to an integer";
					return;
				}

				_framework.Configuration.ServerUrl = ip;
				_framework.Configuration.ServerPort = tryPort;

				// try to get the public key from the server
				_framework.KeyManager.PubKey = _framework.RemoteCommunications.GetServerKey( _framework.LicenseController.SystemID );
		
                // success happens when the above function doesn't throw
				message = "The attempted connection to the server was successful and the server's key was downloaded.";
				title = "Test Results";
				adjustColor = true;
			}
			catch(Exception e)
			{
				message = e.Message;

				// The check ignores case. On a match it appends a hint naming this system's ID.
				if (message.ToLower().IndexOf("not authorized") > -1)
				{
					message += ".  Please use Configuration -> Manage Clients in PACS Service Administration to add System ID " + _framework.LicenseController.SystemID + ".";
				}

				message = "Server " + ip + ": " + message;
			}
			finally
			{
				// restore previous state
				_framework.Configuration.ServerUrl = currentServerUrl;
				_framework.Configuration.ServerPort = currentServerPort;
                // adjustColor is true only on success, which shows no icon. Every failure path,
                // including the port error, shows a warning icon.
                MessageBox.Show(MessageNormalizer.Format(message), title, MessageBoxButtons.OK, adjustColor ? MessageBoxIcon.None : MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
			}
		}

    }
}
