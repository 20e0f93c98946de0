namespace TorriBex.Utility
{
    using System;
    using System.IO;

    /// <summary>
    /// Writes each message to its own file, Message_yyyyMMddHHmmss.log, in a log folder.
    /// </summary>
    public class FileLogger
    {
        public FileLogger(string logPath)
        {
            this.LogPath = logPath;
        }

        public string LogPath { get; set; }

        public void LogMessage(string message)
        {
            if (message == null)
                throw new ArgumentNullException("message");

            var file = Path.Combine(this.LogPath, "Message_" + DateTime.UtcNow.ToString("yyyyMMddHHmmss") + ".log");
            File.WriteAllText(file, message + Environment.NewLine);
        }
    }
}
