using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using log4net;

namespace Evsator.Application.Framework {
	/// <summary>
	///	Error + Event log file cleaner.
	///	Keeps the N most recent log files, where N is a given constant.
	///	The file names are used to sort the files.
	///	Looks for log files with the following file name patterns:
	///	*.*.log
	///	*-*.log
	///	*.log.*.txt
	///	
	///	Important: Assumes that extensions do NOT change from one file to the next.
	/// </summary>
	public class LogFileCleaner {
		private readonly string directory;

		private const int filesToKeep = 10;
		private static readonly ILog log = LogManager.GetLogger(typeof (LogFileCleaner));

		public LogFileCleaner(string directory) {
			this.directory = directory;
		}

		public void Clean() {
			log.DebugFormat("Cleaning logs from {0}...", directory);
			try {
				CleanDir(directory);
			} catch (Exception ex) {
				log.ErrorFormat("Error cleaning up log files: {0}", ex.Message);
			}
		}

		private static void CleanDir(string dir) {
			if (!Directory.Exists(dir)) {
				return;
			}

			foreach (string subdir in Directory.EnumerateDirectories(dir)) {
				CleanDir(subdir);
			}

			string[] patterns = new[] { "*.*.log", "*-*.log", "*.log.*.txt" };
			foreach (string pattern in patterns) {
				List<string> files = new List<string>();
				files.AddRange(Directory.GetFiles(dir, pattern));
				files.Sort();

				var groups = new Dictionary<string, List<string>>();

				foreach (string file in files) {
					string key = Regex.Replace(Path.GetFileNameWithoutExtension(file), @"(?:\.|-)[0-9_]+$", "");
					if( !groups.ContainsKey(key)) {
						groups[key] = new List<string>();
					}
					
					groups[key].Add(file);
				}

				foreach (var pair in groups) {
					pair.Value.Sort();
					for (int i = 0; i < pair.Value.Count - filesToKeep; i++) {
						log.DebugFormat("Deleting old log file {0}.", pair.Value[i]);
						File.Delete(pair.Value[i]);
					}
				}
			}
		}
	}
}
