/*
 * Records operator audit sessions in an encrypted object container in the application's audit
 * folder, keyed by each session's start time. Create stamps a new session with start time,
 * operator and licence ids. Save stamps the stop time, creates the folder and container when
 * needed and stores the session, starting a fresh container if storing fails. Stored sessions can
 * be listed, exported to one comma-separated text file in start-time order, or deleted, and Import
 * parses such a file back into sessions.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using Evsator.Application.Framework.Interfaces;
using Evsator.SecureStorage;
using log4net;

namespace Evsator.Application.Framework
{
   internal class AuditController : IAuditController
   {
      private readonly IApplicationFramework _framework;
      private const string auditFile = "Activity.paf";
      private static string AuditFolder { get { return Path.Combine(AppFramework.ApplicationDirectory, "audit"); } }

      private readonly Serializer serializer = new Serializer();

      public AuditController(IApplicationFramework framework)
      {
         _framework = framework;
      }

      /// Get File
      public string FileName
      {
         get { return Path.Combine(AuditFolder, auditFile); }
      }

      /// Create new IAuditSession
      public IAuditSession Create()
      {
         // OperatorUserName comes from the current configuration, so it is whoever is logged in
         // when the session starts.
         return new AuditSession
         {
            StartTime = DateTime.Now,
            OperatorUserName = _framework.Configuration.UserName,
            MachineID = _framework.LicenseController.MachineID,
            SystemID = _framework.LicenseController.SystemID
         };
      }

      /// Create Folder/file and store audit
      public void Save(IAuditSession session)
      {
         log.Debug("Saving audit log.");
         var auditFolder = AuditFolder;
         var file = FileName;
         //create the directory if it doesn't already exist
         if (!Directory.Exists(auditFolder))
         {
            log.DebugFormat("{0} does not exist, creating it.", auditFolder);
            Directory.CreateDirectory(auditFolder);
         }
      
         if (!File.Exists(file))
         {
            log.DebugFormat("{0} does not exist, creating it.", file);
            var objCont = ObjectContainer.Create(file, AppFramework.MainKeyFile, 1000, false);
            objCont.Close();
         }

         session.StopTime = DateTime.Now;
         // The key is the start time to the second, so sessions started within the same second
         // share one key.
         var key = session.StartTime.ToString("yyyyMMdd-HHmmss");
         log.DebugFormat("Creating audit session {0}.", key);
         var cfgSer = new ConfigurationSerializer(file, AppFramework.MainKeyFile);
         // On a failed write, the current container is kept as a .pafbackup file (replacing any
         // earlier backup), a new empty container is created and the write is retried once; a
         // second failure propagates to the caller.
         try
         {
            cfgSer.Set(key, session);
         }
         catch (Exception ex)
         {
            log.Warn("Exception while saving session data: " + ex.Message);
            log.Warn("Renaming audit file and trying again.");
            File.Delete(Path.ChangeExtension(file, "pafbackup"));
            File.Move(file, Path.ChangeExtension(file, "pafbackup"));
            var objCont = ObjectContainer.Create(file, AppFramework.MainKeyFile, 1000, false);
            objCont.Close();
            cfgSer.Set(key, session);
         }

      }
      /// <summary>
      /// Deletes the whole container and with it every stored session; a missing file is only
      /// logged.
      /// </summary>
      public void Cleanup()
      {
         log.Debug("Cleaning up audit log file.");
         var auditFile = FileName;
         if(File.Exists(auditFile))
         {
            var pFile = new FileInfo(auditFile);
            pFile.Delete();
         }else
         {
            log.DebugFormat("{0} does not exist, nothing to cleanup.", auditFile);
         }
      }

      /// Export File in .txt format
      public void Export(string exportPath)
      {
         log.DebugFormat("Exporting audit logs to {0}.", exportPath);
         var auditFile = FileName;
         if (!File.Exists(auditFile))
         {
            log.Debug("No audit file to export, nothing to do.");
            return;
         }

         if (!Directory.Exists(exportPath))
         {
            log.DebugFormat("{0} does not exist, creating it.", exportPath);
            Directory.CreateDirectory(exportPath);
         }
         
         // The key list is read and the container closed before the serializer below opens the
         // same file.
         var sessKeys = new List<string>();
         using (var objCont = ObjectContainer.Open(auditFile, AppFramework.MainKeyFile))
         {
            sessKeys.AddRange(objCont.GetContainerDirectory().Keys);

         }
         if(sessKeys.Count == 0)
         {
            log.Debug("No audit records to export.");
            return;
         } 

         // The fixed-width yyyyMMdd-HHmmss keys sort chronologically, so the first and last keys
         // bound the exported range.
         sessKeys.Sort();
         // The file name is the first and last keys with hyphens turned into underscores, joined
         // by a hyphen, as in yyyyMMdd_HHmmss-yyyyMMdd_HHmmss.txt; a single session gives just its
         // own stamp.
         var exportFileName = sessKeys[0].Replace("-", "_");
         if (sessKeys.Count > 1)
         {
            exportFileName += "-" + sessKeys[sessKeys.Count - 1].Replace("-", "_");
         }

         exportFileName = Path.Combine(exportPath, exportFileName + ".txt");
         log.DebugFormat("CSV file: {0}", exportFileName);
         var cfgSer = new ConfigurationSerializer(auditFile, AppFramework.MainKeyFile);
         // An existing export with the same name is overwritten.
         using (StreamWriter outputFile = File.CreateText(exportFileName))
         {
            outputFile.AutoFlush = true;
            // The header line comes from the first session only, and each later session adds one
            // row beneath it.
            var headerWritten = false;
            foreach (var ses in sessKeys)
            {
               var sess = cfgSer.Get<IAuditSession>(ses);
               if (!headerWritten)
               {
                  outputFile.WriteLine(sess.CsvHeader);
                  headerWritten = true;
               }
               outputFile.WriteLine(sess.Csv);
            }
         }         
      }

      public IList<IAuditSession> SavedAuditSessions
      {
         get
         {
            // Deserialises each stored entry, skipping keys whose binary object is null; returns
            // an empty list when no audit file exists.
            IList<IAuditSession> val = new List<IAuditSession>();
            var auditFile = FileName;
            if (!File.Exists(auditFile))
            {
               log.Debug("There are no saved audit sessions since the audit file doesn't exist.");
               return val;
            }
            
            using (var cont = ObjectContainer.Open(auditFile, AppFramework.MainKeyFile))
            {
               foreach (var ses in cont.GetContainerDirectory().Keys)
               {
                  var byteObj = cont.RetrieveBinaryObject(ses);
                  if (byteObj != null)
                     val.Add(serializer.Deserialize<IAuditSession>(byteObj));
               }

            }
            return val;
         }
      }

      /// <summary>
      /// Reads a comma-separated file whose first line is the header; fewer than two lines or fewer
      /// than two header columns throw. Each later line becomes an AuditSession built from the
      /// header index map and its field values, and lines whose field count differs from the header
      /// are skipped without error.
      /// </summary>
      public IList<IAuditSession> Import(string file)
      {
         var records = new List<IAuditSession>();
         var lines = new List<string>();
         using (StreamReader sr = new StreamReader(File.OpenRead(file)))
         {
            while (!sr.EndOfStream)
            {
               lines.Add(sr.ReadLine());
            }
         }

         var sLines = lines.ToArray();
         if (sLines.Length < 2) throw new Exception("Invalid audit log file format.");
         var header = sLines[0].Split(',');
         var headerDict = new Dictionary<int, string>();
         {
            if (header.Length < 2) throw new Exception("Invalid audit log file header format.");
            for (int i = 0; i < header.Length; i++)
            {
               headerDict[i] = header[i];
            }
         }

         for (int i = 1; i < sLines.Length; i++)
         {
            // Splits only on commas followed by an even number of quotes, that is commas outside
            // quoted fields; the capture group makes Regex.Split return each comma as its own
            // element, which the loop below drops. Example: a,"b,c",d yields three fields: a, then
            // b,c, then d.
            var line = Regex.Split(sLines[i], "(,)(?=(?:[^\"]|\"[^\"]*\")*$)");
            var vals = new List<string>();
            // Remove the commas from the results.
            foreach (var val in line)
            {
               // Surrounding quotes are trimmed, and an empty field between two commas is kept as
               // an empty string.
               if (val != ",") vals.Add(val.Trim('\"'));
            }
            line = vals.ToArray();

            if (line.Length == headerDict.Count)
            {
               records.Add(new AuditSession(headerDict, line));
            }
         }

         return records;
      }

      private static readonly ILog log = LogManager.GetLogger(typeof(AuditController));

   }
}
