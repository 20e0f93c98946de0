using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// The record of one card check. Csv and CsvHeader give it as one line of comma-separated
    /// values, and the (header, values) constructor reads such a line back.
    /// </summary>
    public class AuditSession : IAuditSession
    {
        private const string DateFormat = "yyyy-MM-dd HH:mm:ss";

        private static readonly string[] Columns =
        {
            "StartTime", "StopTime", "OperatorUserName", "MachineID", "SystemID", "Fascn", "ManipulatedFascn",
            "CardHolderName", "CardExpiration", "TwicMode", "PinAttempts", "VerificationTime", "ValidChuid",
            "BiometricMatch", "BiometricFailures", "MatchType", "MatchScore", "TwicCclResult", "PkiResult",
            "AuthenticatedResult", "PassageOption", "PassageResult", "Description"
        };

        public AuditSession()
        {
        }

        /// <summary>
        /// A session read from an exported line: header maps each column index to its name.
        /// Columns that name no property are ignored.
        /// </summary>
        public AuditSession(IDictionary<int, string> header, string[] values)
        {
            foreach (var column in header)
            {
                PropertyInfo p = typeof(AuditSession).GetProperty(column.Value.Trim());
                if (p == null || column.Key >= values.Length || values[column.Key] == "")
                    continue;
                string text = values[column.Key];
                object value;
                if (p.PropertyType.IsEnum)
                    value = Enum.Parse(p.PropertyType, text);
                else if (p.PropertyType == typeof(DateTime))
                    value = DateTime.ParseExact(text, DateFormat, CultureInfo.InvariantCulture);
                else
                    value = Convert.ChangeType(text, p.PropertyType, CultureInfo.InvariantCulture);
                p.SetValue(this, value, null);
            }
        }

        public DateTime StartTime { get; set; }
        public TwicModes TwicMode { get; set; }
        public string Fascn { get; set; }
        public string ManipulatedFascn { get; set; }
        public string CardHolderName { get; set; }
        public DateTime CardExpiration { get; set; }
        public int PinAttempts { get; set; }
        public DateTime VerificationTime { get; set; }
        public ChuidResults ValidChuid { get; set; }
        public BiometricResults BiometricMatch { get; set; }
        public int BiometricFailures { get; set; }
        public MatchTypes MatchType { get; set; }
        public int MatchScore { get; set; }
        public TwicCclResults TwicCclResult { get; set; }
        public PkiResults PkiResult { get; set; }
        public string OperatorUserName { get; set; }
        public string MachineID { get; set; }
        public string SystemID { get; set; }
        public DateTime StopTime { get; set; }
        public AuthenticatedResults AuthenticatedResult { get; set; }
        public string Description { get; set; }
        public string PassageOption { get; set; }
        public PassageResult PassageResult { get; set; }

        public string CsvHeader
        {
            get { return string.Join(",", Columns); }
        }

        public string Csv
        {
            get
            {
                return string.Join(",", Columns.Select(c =>
                {
                    object value = typeof(AuditSession).GetProperty(c).GetValue(this, null);
                    string text = value is DateTime ? ((DateTime)value).ToString(DateFormat, CultureInfo.InvariantCulture) : Convert.ToString(value, CultureInfo.InvariantCulture);
                    return "\"" + (text ?? "").Replace("\"", "'") + "\"";
                }));
            }
        }
    }
}
