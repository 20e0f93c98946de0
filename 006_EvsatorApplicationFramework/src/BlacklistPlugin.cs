/*
 * Declares what a blacklist plugin must provide: a name and UI control, setup from configuration
 * and licensing, per-credential verification recorded in an audit session, and updates.
 */
using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework {

    /// <summary>
    /// Progress callback passed to Update, carrying a message with current and total counts.
    /// </summary>
    public delegate void BlacklistProgress(string msg, int current, int total);

    public interface IBlacklistPlugin : IDisposable {
        String Name { get; }
        BlacklistControlBase BlacklistControl { get; }
        void Initialize(IConfigurationSerializer configurationSerializer, ILicenseController licenseController);
        void Verify(ICardholderCredentials credential, Boolean interactive, IAuditSession session);
        ICollection<String> ConfigurationKeyNames { get; }
        void Update(BlacklistProgress progress);
    }
}
