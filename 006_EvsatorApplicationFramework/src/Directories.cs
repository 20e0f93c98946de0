/*
 * Resolves locations relative to the executing assembly's directory: a settable data directory
 * starting there, a check for a service executable beside it, and the help file chosen by that
 * check.
 */
using System;
using System.IO;
using System.Reflection;

namespace Evsator.Application.Framework
{
    public static class Directories
    {
        public static string AppDir
        {
            get
            {
                // CodeBase is a URI, so LocalPath converts it to a file-system path.
                Uri uri = new Uri(Assembly.GetExecutingAssembly().GetName().CodeBase);
                return Path.GetDirectoryName(uri.LocalPath);
            }
        }

        static string _dataDir = AppDir;

        public static string DataDir
        {
            get { return _dataDir; }
            set { _dataDir = value; }
        }

        public static bool IsPacsService
        {
            get { return File.Exists(Path.Combine(AppDir, "PACS Service.exe")); }
        }

        public static string OnlineHelpPath
        {
            get { return Path.Combine(AppDir, (IsPacsService ? @"doc\PACS_Service_Help.chm" : @"doc\Workstation_Help.chm")); }
        }
    }
}
