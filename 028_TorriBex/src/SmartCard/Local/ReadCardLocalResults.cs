using System;
using System.Collections.Generic;
using TorriBex.Biometric;
using TorriBex.Data;

namespace TorriBex.SmartCard.Local
{
    /// <summary>
    /// Everything one local card read gives back.
    /// </summary>
    public class ReadCardLocalResults
    {
        public User User { get; set; }
        public List<BioTemplate> Templates { get; set; }
        public DateTime? IssueDate { get; set; }
        public DateTime? ExpirationDate { get; set; }
        public string SiteId { get; set; }
        public string SerialNumber { get; set; }
        public byte SecurityFlags { get; set; }
        public byte DuressTemplateIndex { get; set; }
    }
}
