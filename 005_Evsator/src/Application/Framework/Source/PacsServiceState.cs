/*
 * Persists PACS service counters and job states in a settings file named pacsservice under the
 * application's state directory. The static constructor creates that directory before the first
 * instance loads, and every load and save runs inside a GlobalLock on the file. Each job-state
 * property returns a new JobStateInfo view over this same object, keyed by a fixed prefix that
 * need not match the property name.
 */
using System.IO;

namespace Evsator.Application.Framework.Source
{
  public class PacsServiceState : Settings
  {

    private static string StateDir => Path.Combine(AppFramework.ApplicationDirectory, "state");

    static PacsServiceState() { Directory.CreateDirectory(StateDir); }

    public PacsServiceState() : base(Path.Combine(StateDir, "pacsservice")) { }

    public int ValidCardCount {
      get { return GetInt("ValidCardCount"); }
      set { this["ValidCardCount"] = value; }
    }

    public int InvalidCardCount {
      get { return GetInt("InvalidCardCount"); }
      set { this["InvalidCardCount"] = value; }
    }

    public int CertificateCount {
      get { return GetInt("CertificateCount"); }
      set { this["CertificateCount"] = value; }
    }

    public JobStateInfo CertificateManagerState => new JobStateInfo(this, "CertificateManager");
    public JobStateInfo CredentialDatabaseImportState => new JobStateInfo(this, "CredentialManagerImport");
    public JobStateInfo DataImportState => new JobStateInfo(this, "DataImport");
    public JobStateInfo BlacklistUpdaterState => new JobStateInfo(this, "BlacklistUpdater");
    public JobStateInfo ReregistrationState => new JobStateInfo(this, "Registration");

    protected override void Save() { using (new GlobalLock(_filename)) base.Save(); }

    protected override void LoadFromFile() { using (new GlobalLock(_filename)) base.LoadFromFile(); }
  }
}
