/*
 * Tracks discovered PAM devices as one settings file per device under pam/discovered in the
 * application directory, each named by the device ID with separators removed and letters
 * upper-cased. DiscoveredPams adds, finds, lists and removes these files, while DiscoveredPamInfo
 * exposes one file's values as typed properties. Loads, saves and deletes each run inside a
 * GlobalLock on the file path. Equality compares the stored values, while the hash uses only the
 * ID.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Evsator.Application.Framework;

namespace Evsator.Application.Framework.Source
{
  public class DiscoveredPamInfo : Settings, IEquatable<DiscoveredPamInfo>
  {
    private readonly string _id;

    public string ID
    {
      get { return _id; }
    }

    public DateTime LastPing
    {
      get { return GetDateTime("LastPing"); } 
      set { this["LastPing"] = value; }
    }

    public bool IsEmbedded
    {
      get { return GetBool("IsEmbedded"); }
      set { this["IsEmbedded"] = value; }
    }

    public string IP
    {
      get { return this["IP"].ToString(); }
      set { this["IP"] = value; }
    }

    public string Version
    {
      get { return this["Version"].ToString(); }
      set { this["Version"] = value; }
    }

    public Version ParsedVersion
    {
      get
      {
        var ver = "0.0.0.0";
        if (!string.IsNullOrWhiteSpace(Version))
          ver = Version;
        return new Version(ver);
      }
    }

    internal DiscoveredPamInfo(string id) : base(Path.Combine(DiscoveredPams.DiscoveredDir, DiscoveredPams.CleanMac(id))) { _id = id; }

    protected override void Save() { using (new GlobalLock(_filename)) base.Save(); }

    public bool IsNewFirmwareAvailable
    {
      get {
        // Embedded devices never report new firmware, and no device does when no pam firmware or
        // no firmware version is found.
        if (IsEmbedded)
          return false;
        var firmware = PamState.GetLatestAvailableFirmware("pam");
        if (string.IsNullOrWhiteSpace(firmware))
          return false;
        var firmwareVersion = PamState.GetVersion(firmware);
        if (string.IsNullOrWhiteSpace(firmwareVersion))
          return false;
        return string.IsNullOrWhiteSpace(Version) || new Version(firmwareVersion).CompareTo(ParsedVersion) > 0;
      }
    }
    
    protected override void LoadFromFile() { using (new GlobalLock(_filename)) base.LoadFromFile(); }

    public bool Equals(DiscoveredPamInfo other) {
      if (ReferenceEquals(null, other))
        return false;
      if (ReferenceEquals(this, other))
        return true;
      
      return Equals(ID, other.ID) &&
             Equals(IP, other.IP) &&
             Equals(IsEmbedded, other.IsEmbedded) &&
             Equals(Version, other.Version) &&
             Equals(LastPing, other.LastPing);
    }

    public override bool Equals(object obj) {
      if (ReferenceEquals(null, obj))
        return false;
      if (ReferenceEquals(this, obj))
        return true;

      // Only exact DiscoveredPamInfo instances compare equal; a subclass instance never does.
      if (obj.GetType() != typeof(DiscoveredPamInfo))
        return false;

      return Equals((DiscoveredPamInfo) obj);
    }

    public override int GetHashCode()
    {
      // Hashing on ID alone stays consistent with Equals, since equal instances share an ID.
      return _id == null ? 0 : _id.GetHashCode();
    }

    public static bool operator == (DiscoveredPamInfo left, DiscoveredPamInfo right) {
      return Equals(left, right);
    }

    public static bool operator !=(DiscoveredPamInfo left, DiscoveredPamInfo right) {
      return !Equals(left, right);
    }
  }

  public class DiscoveredPams
  {
    internal static string DiscoveredDir {
      get { return Path.Combine(AppFramework.ApplicationDirectory, Path.Combine("pam", "discovered")); }
    }

    /// <summary>
    /// For example "aa:bb-cc dd" becomes "AABBCCDD".
    /// </summary>
    internal static string CleanMac(string mac) { return mac.Replace(":", "").Replace("-", "").Replace(" ", "").ToUpper(); }

    public DiscoveredPams() {
      if (!Directory.Exists(DiscoveredDir))
        Directory.CreateDirectory(DiscoveredDir);
    }

    public void AddPam(String id, bool isEmbedded, String ip, String version)
    {
      // Values are set through the settings indexer with no explicit save call here, and LastPing
      // is stamped with local time.
      DiscoveredPamInfo pam = new DiscoveredPamInfo(id);
      pam.IsEmbedded = isEmbedded;
      pam.IP = ip;
      pam.Version = version;
      pam.LastPing = DateTime.Now;
    }

    public void RemovePam(String id)
    {
      string pam = Path.Combine(DiscoveredDir, CleanMac(id));
      using (new GlobalLock(pam)) {
        if (File.Exists(pam))
          File.Delete(pam);
      }
    }

    public DiscoveredPamInfo GetPam(string id)
    {
      // Returns null when no file exists for the ID, rather than creating an empty record.
      if (!File.Exists(Path.Combine(DiscoveredDir, CleanMac(id))))
        return null;
      return new DiscoveredPamInfo(id);
    }

    public List<DiscoveredPamInfo> Pams
    {
      get
      {
        List<DiscoveredPamInfo> l = new List<DiscoveredPamInfo>();
        foreach (string f in Directory.GetFiles(DiscoveredDir))
          l.Add(new DiscoveredPamInfo(Path.GetFileName(f)));
        return l;
      }
    }


  }
}
