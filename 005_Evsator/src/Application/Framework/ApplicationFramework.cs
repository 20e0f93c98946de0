/*
 * Builds and owns the application's shared services. On construction it sets up the platform and
 * the encryption key file, then opens the encrypted configuration container, moving or creating it
 * when it is missing; with crypto off it uses an in-memory dictionary serializer instead. The
 * Configuration and ClientConfiguration getters load their objects from that serializer on first
 * use under one lock and seed a default administrator. ResetConfiguration drops and reloads them,
 * then raises ConfigurationChanged with the snapshot taken before the reload. Login and LoginSso
 * pick a matching user from the loaded configuration and copy its identity into it, while the
 * remaining controllers are created lazily and receive this framework.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Evsator.Application.Framework.Interfaces;
using Microsoft.Win32;
using log4net;
using Evsator.Application.Framework.DoorControl;
using System.Configuration;
using System.Threading;
using System.Linq;



namespace Evsator.Application.Framework
{
   class ApplicationFramework : IApplicationFramework
   {
      private readonly IConfigurationSerializer configSerializer;
      private IBlacklistController blacklistController;
      private IPACSController pacsController;
      private ILicenseController licenseController;
      private IPluginLoader pluginLoader;
      private IRemoteCommunications remoteCommunications = null;
      private IAuditController auditController = null;
      private IKeyManager keyManager;
      private DoorControl.IDoorController doorController;
      private ISdkLicenseController sdkLicenseController;
      private IIdPublishLicenseController idPublishLicenseController;
      private IMpxLicenseController mpxLicenseController;
      /// <summary>
      /// Set to true only by HandleLogin; each login attempt and Logout clear it first, so a failed
      /// attempt leaves the session logged out.
      /// </summary>
      private bool _loggedIn = false;
      private Source.ReportController reportController;
      /// <summary>
      /// Cached configuration; null means the next Configuration access reloads it from the
      /// serializer.
      /// </summary>
      private ApplicationConfiguration _applicationConfiguration;
      private ClientConfigurationObject _clientConfiguration;
      /// <summary>
      /// Clone of the configuration as it stood before the last reset, handed to
      /// ConfigurationChanged handlers so they can compare it with the reloaded one.
      /// </summary>
      private IApplicationConfiguration _previousConfiguration;
      /// <summary>
      /// Kept so that a configuration reloaded after a reset or logout gets the logged-in identity
      /// reapplied by the Configuration getter.
      /// </summary>
      private IUser loggedInUser;      

      private IInternalPlatform _platform;
      private static readonly ILog logger = LogManager.GetLogger(typeof (ApplicationFramework));

      public ApplicationFramework() : this(true) { }

      /// <summary>
      /// Guards loading and resetting of both configuration objects; a C# lock is reentrant, so
      /// ResetConfiguration can call the getters, which take this lock again, while already holding
      /// it.
      /// </summary>
      private readonly object _configLock = new object();

      public ApplicationFramework(bool initCrypto)
      {
         //Default for .Net frameworks <= 4.0 does not include Tls11 and 12, so we need to set this explicitly
         System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;        
         
         // Reading Platform here creates the PC platform and publishes it through CurrentPlatform
         // before any key or configuration file is touched.
         Platform.Initialize();
         
         if (initCrypto)
         {            
            var encryptionKeyFile = AppFramework.MainKeyFile;

            // A missing key file is only accepted, and regenerated below, when keys live in the
            // application's default keys folder; a custom key location without its key file stops
            // construction with an exception.
            if (!File.Exists(encryptionKeyFile) && AppFramework.KeysFolder != Path.Combine(AppFramework.ApplicationDirectory, @"keys"))
            {
               throw new ApplicationException("Invalid encryption keys location, cannot continue.");
            }

            if (!Directory.Exists(AppFramework.KeysFolder))
            {
               logger.DebugFormat("Keys path does not exist, creating it: {0}", AppFramework.KeysFolder);
               Directory.CreateDirectory(AppFramework.KeysFolder);
            }

            //Check to see if the file exists yet, if not, then create it. 
            //Otherwise initialization of ConfigurationSerializer will fail.
            if (!File.Exists(encryptionKeyFile))
            {
               logger.DebugFormat("Key file does not exist, creating it: {0}", encryptionKeyFile);
               // A fresh crypto provider supplies the key material; its serialized bytes become
               // the main key file that this constructor and AuditController pass to every
               // encrypted container they open.
               var cp = new SecureStorage.CryptoProvider();
               var keyFileBytes = cp.ToByteArray(false);
               using (var newKeyFile = File.OpenWrite(encryptionKeyFile))
               {
                  newKeyFile.Write(keyFileBytes, 0, keyFileBytes.Length);
               }
            }

            // Set only when a brand-new configuration container is created on this run, so the
            // watcher below ignores its first change event once.
            bool initialRun = false;
            if (!System.IO.Directory.Exists(AppFramework.ConfigurationDirectory))
            {
               System.IO.Directory.CreateDirectory(AppFramework.ConfigurationDirectory);
            }

            //Check to see if the file exists yet, if not, then create it. 
            //Otherwise initialization of ConfigurationSerializer will fail.
            if (!File.Exists(AppFramework.ConfigurationPath))
            {
               // Order of recovery: a file left in the application directory is moved into place
               // first; otherwise a file with the same name in the configuration directory is
               // renamed; only when neither exists is an empty container created.
               var oldPath = System.IO.Path.Combine(AppFramework.ApplicationDirectory, AppFramework.ConfigurationFileName);
               var backupPath = System.IO.Path.Combine(AppFramework.ConfigurationDirectory, AppFramework.ConfigurationFileName);

               if (File.Exists(oldPath))
               {
                  // Move from preexisting to new config path.
                  logger.DebugFormat("Moving old config file to new location.");
                  File.Move(oldPath, AppFramework.ConfigurationPath);
               }
               else if (File.Exists(backupPath))
               {
                  // Try to use backup of configuration file.
                  logger.DebugFormat("Renaming configuration file.");
                  File.Move(backupPath, AppFramework.ConfigurationPath);
               }
               else
               {
                  initialRun = true;
                  logger.DebugFormat("Configuration file does not exist, creating a new one: {0}", AppFramework.ConfigurationPath);
                  
                  var objCont = SecureStorage.ObjectContainer.Create(AppFramework.ConfigurationPath, encryptionKeyFile, 512, false);
                  // Closing at once leaves an empty container on disk for ConfigurationSerializer
                  // to open.
                  objCont.Close();
               }
            }
            else
            {
               logger.DebugFormat("Using existing configuration file: {0}", AppFramework.ConfigurationPath);
            }
            configSerializer = new ConfigurationSerializer(AppFramework.ConfigurationPath, encryptionKeyFile);

            // Only in the PACS service is the file watched, so any write to it there triggers a
            // full reload through ResetConfiguration.
            if (AppFramework.IsPacsService)
            {
               //listen for any file changes and evict the pertinent object
               var configWatcher = new FileSystemWatcher(Path.GetDirectoryName(AppFramework.ConfigurationPath), Path.GetFileName(AppFramework.ConfigurationPath))
               {
                  NotifyFilter = NotifyFilters.LastWrite,
                  IncludeSubdirectories = false,
                  EnableRaisingEvents = true
               };         
               // FileSystemWatcher raises Changed on a thread-pool thread, so this reload runs
               // concurrently with other callers and relies on _configLock in ResetConfiguration
               // and the getters.
               configWatcher.Changed += (e, n) =>
               {
                  //Don't reset configuration if it's the first runthrough
                  if (initialRun)
                  {
                     initialRun = false;
                     return;
                  }

                  logger.DebugFormat("Detected change in configuration file {0}, reloading it...", AppFramework.ConfigurationPath);
                  ResetConfiguration();
               };

               ((ConfigurationSerializer) configSerializer).SettingConfiguration += (name, newValue) =>
                  {
                     // Reads the stored value with the cache bypassed to get the value before the
                     // change for the change log; the source falls back to an empty string when no
                     // user id is set.
                     var prev = ((ConfigurationSerializer) ConfigSerializer).GetNoCache(name);
                     var source = Configuration.UserId ?? "";
                     // The change log is written on its own thread, so setting a value does not
                     // wait for it.
                     new Thread(() =>
                     {
                        var conLog = new ConfigurationLogController();
                        conLog.HandleDataChange(source, prev, newValue);
                     }).Start();
                  };
            }            
         }
         else
         {
            // Without crypto nothing is read from or written to disk here; configuration lives
            // only in this instance's memory.
            configSerializer = new DictionaryConfigurationSerializer();
         }
      }

      /// <summary>
      /// Drops both cached configuration objects and reloads them from storage. The serializer
      /// cache is cleared first so the getters re-read the file, and the old configuration is
      /// disposed before its reference is dropped. Handlers run outside the lock with the snapshot
      /// from before the reload, and only then is a new snapshot taken. The cast expects the
      /// file-backed serializer the constructor creates when initCrypto is true.
      /// </summary>
      public void ResetConfiguration()
      {
         lock (_configLock)
         {
            ((ConfigurationSerializer) configSerializer).ClearCache();
            if (_applicationConfiguration != null)
               _applicationConfiguration.Dispose();

            _applicationConfiguration = null;
            _clientConfiguration = null;
            // Reading both properties forces the reload; a failure is logged and not rethrown, and
            // a field left null makes its next access try again.
            try
            {
               // Reinitialize configuration objects
               if (Configuration == null || ClientConfiguration == null)
                  throw new Exception("Could not reinitialize configuration objects");
            }
            catch (Exception ex)
            {
               logger.ErrorFormat("Error reinitializing configuration objects: {0}", ex.Message);
            }
         }

         if (ConfigurationChanged != null)
            ConfigurationChanged(_previousConfiguration);
         // This clone, taken after handlers run, becomes the previous state passed to handlers on
         // the next reset.
         _previousConfiguration = new Serializer().Clone(_applicationConfiguration);
      }

      /// <summary>
      /// Controller for generating reports.
      /// </summary>
      public Interfaces.IReportController ReportController
      {
         // Created on first access and reused afterwards.
         get { return reportController ?? (reportController = new Source.ReportController()); }
      }
      public event ConfigurationChangedHandler ConfigurationChanged;

      /// <summary>
      /// Matches the user id case-insensitively and the password exactly, skips SSO accounts, and
      /// requires the check flag for the current mode: OMNICheck when IsOmniCheck, otherwise
      /// PIVCheck. The first match wins. A non-empty newPassword replaces the stored password and
      /// is saved before the login is recorded. Returns false when no user matches.
      /// </summary>
      public bool Login(string userId, string password, string newPassword)
      {
         _loggedIn = false;

         foreach (IUser user in Configuration.Users)
         {
            if (user.UserId.Equals(userId, StringComparison.OrdinalIgnoreCase) && password == user.Password && !user.IsSso)
            {
               if ((AppFramework.IsOmniCheck && user.OMNICheck) || (!AppFramework.IsOmniCheck && user.PIVCheck))
               {
                  if (!string.IsNullOrEmpty(newPassword))
                  {
                     user.Password = newPassword;
                     Configuration.Save();
                  }
                  HandleLogin(user);
                  break;
               }
            }
         }

         return _loggedIn;
      }

      public bool LoginSso(string userId)
      {
         _loggedIn = false;
         // Only ids with exactly one backslash can match, since both the incoming id and the
         // stored SSO id must split into two parts.
         var userArr = userId.Split(new[] {'\\'});
         var machine = Environment.MachineName;
         foreach (IUser user in Configuration.Users)
         {
            var cUserId = user.UserId;
            var userArr2 = cUserId.Split(new[] { '\\' });
            if (user.IsSso && userArr2.Length == 2 && userArr.Length == 2)
            {
               // A stored id whose domain part is "." stands for the local machine: on machine
               // WS01, stored ".\operator" matches incoming "WS01\operator", compared
               // case-insensitively.
               if (cUserId.Equals(userId, StringComparison.OrdinalIgnoreCase) ||
                  (userArr2[0] == "." && (machine + "\\" + userArr2[1]).Equals(userId, StringComparison.OrdinalIgnoreCase)))
               {
                  if ((AppFramework.IsOmniCheck && user.OMNICheck) || (!AppFramework.IsOmniCheck && user.PIVCheck))
                  {
                     HandleLogin(user);
                     break;
                  }
               }
            }
         }
         
         return _loggedIn;
      }

      /// <summary>
      /// Copies the user's id, name and role into the live configuration and remembers the user so
      /// the Configuration getter can reapply them after a reload.
      /// </summary>
      private void HandleLogin(IUser user)
      {
         var cfg = (ApplicationConfiguration)Configuration;
         cfg.UserId = user.UserId;
         cfg.UserName = user.Name;
         cfg.Role = user.Role;
         loggedInUser = user;
         logger.InfoFormat("Logging in as {0}.", user.UserId);
         _loggedIn = true;
      }

      /// <summary>
      /// Returns the cached object, or under _configLock reads the "ApplicationConfiguration"
      /// entry, or builds a default one when the entry is missing, and prepares it before caching.
      /// </summary>
      public IApplicationConfiguration Configuration
      {
         get
         {
            if (_applicationConfiguration != null) 
               return _applicationConfiguration;

            lock (_configLock)
            {
               _applicationConfiguration = configSerializer.Get<ApplicationConfiguration>("ApplicationConfiguration") ?? new ApplicationConfiguration(this);
               // Set on every load, including objects that come from the serializer, so the
               // configuration can reach this framework.
               _applicationConfiguration.ApplicationFramework = this;

               // Update directories to point to Data folder
               Directories.DataDir = _applicationConfiguration.DataDirectoryFull;

               // An empty user list is seeded with the default administrator and saved at once, so
               // a freshly loaded configuration is never without an account.
               if (_applicationConfiguration.Users.Count == 0)
               {
                  _applicationConfiguration.Users.Add(CreateDefaultUser());
                  _applicationConfiguration.Save();
               }

               if (loggedInUser != null)
               {
                  _applicationConfiguration.UserId = loggedInUser.UserId;
                  _applicationConfiguration.UserName = loggedInUser.Name;
                  _applicationConfiguration.Role = loggedInUser.Role;
               }

               _applicationConfiguration.ResetDevices();
               _applicationConfiguration.LogConfigSettings();

               // Only the first load sets the snapshot; later snapshots come from
               // ResetConfiguration.
               if (_previousConfiguration == null)
                  _previousConfiguration = new Serializer().Clone(_applicationConfiguration);

               return _applicationConfiguration;               
            }
         }
      }

      /// <summary>
      /// Same lazy pattern as Configuration, under the same lock, for the "ClientConfiguration"
      /// entry; the serializer is attached so the object's Save can persist it.
      /// </summary>
      public IClientConfiguration ClientConfiguration
      {
         get
         {
            if (_clientConfiguration != null)
               return _clientConfiguration;

            lock (_configLock)
            {
               _clientConfiguration = configSerializer.Get<ClientConfigurationObject>("ClientConfiguration") ?? new ClientConfigurationObject();
               _clientConfiguration.ConfigSerializer = ConfigSerializer;                  

               if (_clientConfiguration.Users.Count == 0)
               {
                  _clientConfiguration.Users.Add(CreateDefaultUser());
                  _clientConfiguration.Save();
               }

               return _clientConfiguration;
            }            
         }
      }

      /// <summary>
      /// Used by both configuration getters when their user list is empty; each call returns a new
      /// object, so the two lists do not share one user instance.
      /// </summary>
      private static IUser CreateDefaultUser()
      {
         IUser user = new User();
         user.UserId = "admin";
         user.Password = "password";
         user.Name = "Administrator";
         user.Role = UserRole.Administrator;
         return user;
      }

      /// <summary>
      /// Created once and published through CurrentPlatform so code without a reference to this
      /// framework can reach it.
      /// </summary>
      public IInternalPlatform Platform
      {
         get
         {
            if (_platform == null)
            {
               _platform = new Platforms.PC(this);
               CurrentPlatform.Platform = (IPlatform)_platform;
               logger.InfoFormat("Platform: {0}", _platform.Name);
            }
            return _platform;
         }
      }

      public bool IsLoggedIn { get { return _loggedIn; } }
      /// <summary>
      /// Disposes the configuration, so the next Configuration access reloads it from storage, and
      /// releases the plugin loader so PluginLoader creates a fresh one on next use.
      /// </summary>
      public void Logout()
      {
         if (_applicationConfiguration != null)
         {
            _applicationConfiguration.Dispose();
            _applicationConfiguration = null;
         }
         if (pluginLoader != null)
         {
            pluginLoader.Dispose();
            pluginLoader = null;
         }
         _loggedIn = false;
         ((IDisposable)Platform).Dispose();
      }

      public ILicenseController LicenseController { 
         get { return licenseController ?? (licenseController = new LicenseController()); }
      }

      /// <summary>
      /// Unlike most controllers here, a new instance is returned on every access.
      /// </summary>
      public ICaptureController CaptureController
      {
         get { return new CaptureController(this); }
      }

      public IVerificationController VerificationController
      {
         get
         {
            // Delegates to the platform, which owns the verification controller.
            return Platform.VerificationController;
         }
      }

      public IBlacklistController BlacklistController
      {
         get { return blacklistController ?? (blacklistController = new BlacklistController(this)); }
      }         

      public IPACSController PACSController
      {
         get { return pacsController ?? (pacsController = new PACSController(this)); }
      }

      public IRemoteCommunications RemoteCommunications
      {
         get { return remoteCommunications ?? (remoteCommunications = new RemoteCommunications(this)); }
      }

      public IFrameworkController FrameworkController
      {
         // Also a new instance on every access.
         get { return new FrameworkController(this); }
      }

      public IPluginLoader PluginLoader
      {
         get { return pluginLoader ?? (pluginLoader = new PluginLoader()); }
      }

      public IAuditController AuditController
      {
         get { return auditController ?? (auditController = new AuditController(this)); }
      }
      
      public IKeyManager KeyManager
      {
         get { return keyManager ?? (keyManager = new KeyManager(this)); }
      }

      public DoorControl.IDoorController DoorController
      {
         get { return doorController ?? (doorController = new DoorController(this)); }
      }

      public ISdkLicenseController SdkLicenseController
      {
         get { return sdkLicenseController ?? (sdkLicenseController = new SdkLicenseController(this)); }
      }

      public IIdPublishLicenseController IdPublishLicenseController
      {
         get { return idPublishLicenseController ?? (idPublishLicenseController = new IdPublishLicenseController(this)); }
      }

      public IMpxLicenseController MpxLicenseController
      {
         get { return mpxLicenseController ?? (mpxLicenseController = new MpxLicenseController(this)); }
      }

      public IConfigurationSerializer ConfigSerializer { get { return configSerializer; } }
   }
}
