/*
 * Holds one operator's account record: identity, status, the password hash with its salt kept
 * separately, login and change times, and the operator's print templates.
 */
using System;
using System.Collections.Generic;

namespace TorriBex.Data
{
    public class OperatorSet
    {
        public string Username { get; set; }

        public Guid UserId { get; set; }

        public int Status { get; set; }

        public string PasswordHash { get; set; }

        public string PasswordSalt { get; set; }

        public DateTime LastLogin { get; set; }

        public DateTime Created { get; set; }

        public DateTime Modified { get; set; }

        /// <summary>
        /// No constructor sets this, so it stays null until assigned.
        /// </summary>
        public IEnumerable<PrintSet> Prints { get; set; }

    }
}
