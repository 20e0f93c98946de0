using System;

namespace Evsator.Application.Framework {
    /// <summary>
    /// Specifies an assignment of an access right to an individual smart card.
    /// </summary>
    public interface IAccessRightAssignment : IComparable<IAccessRightAssignment> {
        /// <summary>
        /// Identifies the access right by a unique scheme id / validator identifier.
        /// Example: 1073630706-CAE0B01553D74D23BC350E2DF91552C8.
        /// </summary>
        String AccessRightID { get; set; }
        /// <summary>
        /// PACS-specific text description of this access right.
        /// Example: Administrator.
        /// </summary>
        String Description { get; set; }
        /// <summary>
        /// Access effective from UTC (coordinated universal time) date/time.
        /// Example: 6 January 2011 00:00:00 -0000.
        /// </summary>
        DateTime From { get; set; }
        /// <summary>
        /// Access effective to UTC (coordinated universal time) date/time.
        /// Example: 6 January 2012 00:00:00 -0000.
        /// </summary>
        DateTime To { get; set; }
    }
}
