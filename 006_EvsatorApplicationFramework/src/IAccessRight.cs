using System;

namespace Evsator.Application.Framework {
    public interface IAccessRight {
        /// <summary>
        /// The identifier of the physical access control system (PACS).
        /// Example: 1<c>n</c>.
        /// </summary>
        String PACS { get; set; }
        /// <summary>
        /// PACS-specific access right record identifier.
        /// Example: 2<c>n</c>.
        /// </summary>
        String PACSRecordID { get; set; }
        /// <summary>
        /// PACS-specific text description of this access right.
        /// Example: Administrator.
        /// </summary>
        String Description { get; set; }
    }
}
