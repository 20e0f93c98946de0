/*
 * Holds shared constants for XML output, license and file date formats, client registry paths and
 * a message separator; the class has no behaviour of its own.
 */
using System.Security.Cryptography;
using System.Xml.Serialization;
using Microsoft.Win32;
using log4net.Config;
using log4net.Appender;
using log4net.Layout;
using log4net.Filter;
using log4net;

namespace DalbeTia.Common
{
    public class GlobalDefines
    {
        #region Consts
        public const string XML_HEADER = "<?xml version=\"1.0\" encoding=\"UTF-8\" ?>";
        public const int UNLIMITED_LICENSE_VALUE_FLAG = 999999999;
        public const string LICENSE_DATE_FORMAT = "MM/dd/yyyy";
        /// <summary>
        /// Uses the same month-day-year order as LICENSE_DATE_FORMAT, but with underscores, so the
        /// text can appear in file names, where slashes are not allowed.
        /// </summary>
        public const string FILE_DATE_FORMAT = "MM_dd_yyyy";
        public const int DEFAULT_EXPIRY = 365;
        public const string CLIENT_REG_SUBKEY = @"Software\Torvodor Electronics\Velocity\Client";
        /// <summary>
        /// Wow6432Node is the registry view that 64-bit Windows gives to keys written by 32-bit
        /// programs.
        /// </summary>
        public const string CLIENT_REG_SUBKEY_x64 = @"Software\Wow6432Node\Torvodor Electronics\Velocity\Client";
        public const bool ALLOW_HTTP_GET_REQUEST = true;
        public const string MESSAGE_SEPARATOR = "%20%";
        #endregion 
    }
}
