/*
 * Holds the SDK license key for this system and decodes how many clients and pips it licenses. On
 * construction the key is read from a legacy text file if one exists, which is moved into
 * application settings and deleted, or else from settings under a key tied to the licensing
 * SystemID. LoadKey checks the key against that SystemID and fills both counts. Setting LicenseKey
 * reloads them at once, but only Save writes the key back.
 */
using System;
using System.IO;
using System.Runtime.Remoting;
using System.Security.Cryptography;
using log4net;

namespace Evsator.Application.Framework
{
  internal class SdkLicenseController : ISdkLicenseController
  {
    private readonly IApplicationFramework _framework;
    private ushort _licensedPips;
    private ushort _licensedClients;
    private string _licenseKey = "";

    private static readonly ILog log = LogManager.GetLogger(typeof(SdkLicenseController));
    
    #region Constructor

    public SdkLicenseController(IApplicationFramework framework)
    {
      _framework = framework;
      ReadKey();
    }

    #endregion

    #region Properties

    public string LicenseKey {
      get {
        // An empty key triggers another read, so a key stored after construction is picked up on
        // the next access.
        if (_licenseKey == "") ReadKey();
        return _licenseKey;
      }
      set {
        _licenseKey = value;
        LoadKey(value);
      }
    }

    public ushort LicensedPips 
      { get { return _licensedPips; } }

    public ushort LicensedClients 
      { get { return _licensedClients; } }

    #endregion

    #region Methods

    public void Save()
    {
      Settings.Default[SettingsKey] = _licenseKey;
    }

    private void ReadKey()
    {
      try
      {
        // Convert from old license file if present

        if (File.Exists(LicenseFileName))
        {
          using (var reader = File.OpenText(LicenseFileName))
            _licenseKey = reader.ReadLine();

          // The key is saved before the file is deleted, so if the save throws, the file stays for
          // the next read.
          Save();
          File.Delete(LicenseFileName);
        }
        else _licenseKey = Settings.Default.GetString(SettingsKey);

        if (!string.IsNullOrEmpty(_licenseKey))
          LoadKey(_licenseKey);
      }
      catch (Exception ex)
      {
        log.ErrorFormat("Error while reading SDK license key: {0}", ex.Message);
      }
    }

    private string SettingsKey => "sdklicense." + _framework.LicenseController.SystemID;

    private void LoadKey(string licenseKey)
    {
      _licensedClients = 0;
      
      // A valid key decodes to exactly 8 bytes, one Triple DES block; any other length leaves the
      // client count at 0.
      var rawLicenseKey = Base32.FromBase32(licenseKey);
      if (rawLicenseKey.Length != 8)
        return;

      var dsp = new TripleDESCryptoServiceProvider();
      dsp.Padding = PaddingMode.None;
      dsp.IV = new byte[] {0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00};
      dsp.Key = new byte[] {
         0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 
         0x09, 0x0A, 0x0B, 0x0C, 0x0D, 0x0E, 0x0F, 0x10, 
         0x11, 0x12, 0x13, 0x14, 0x15, 0x16, 0x17, 0x18
      };

      try { rawLicenseKey = dsp.CreateDecryptor().TransformFinalBlock(rawLicenseKey, 0, rawLicenseKey.Length); }
      catch (Exception) { return; }

      // Bytes 0, 2, 4 and 7 of the decrypted block form a 32-bit value that must equal the CRC-32
      // of the decoded SystemID, tying the key to this system.
      byte[] checksumBytes = new byte[4];
      checksumBytes[0] = rawLicenseKey[0];
      checksumBytes[1] = rawLicenseKey[2];
      checksumBytes[2] = rawLicenseKey[4];
      checksumBytes[3] = rawLicenseKey[7];
      uint checksum = BitConverter.ToUInt32(checksumBytes, 0);
      var crc = new Crc32();
      if (crc.ComputeChecksum(Base32.FromBase32(_framework.LicenseController.SystemID)) != checksum)
        return;

      checksumBytes[0] = rawLicenseKey[1];
      checksumBytes[1] = rawLicenseKey[3];
      checksumBytes[2] = rawLicenseKey[5];
      checksumBytes[3] = rawLicenseKey[6];

      // Bytes 1 and 3 give the client count and bytes 5 and 6 the pip count, in BitConverter's
      // byte order; on a little-endian machine, byte 1 = 0x0A and byte 3 = 0x00 give 10 clients.
      _licensedClients = BitConverter.ToUInt16(checksumBytes, 0);
      _licensedPips = BitConverter.ToUInt16(checksumBytes, 2);
    }

    private string LicenseFileName => Path.Combine(AppFramework.ApplicationDirectory, "sdklicense." + _framework.LicenseController.SystemID + ".txt");

    #endregion
  }
}
