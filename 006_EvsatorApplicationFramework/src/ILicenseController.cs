using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework {
    public interface ILicenseController {

        /// <summary>
        /// The expiration.
        /// </summary>
        DateTime ExpirationDate { get; }

        /// <summary>
        /// Defines whether a valid license has been installed.
        /// </summary>
        Boolean IsLicensed { get; }

        Boolean IsPlusLicensed { get; }

        /// <summary>
        /// User-facing: A collection of features and whether they are enabled or disabled.
        /// </summary>
        IDictionary<LicenseOptions, Boolean> Options { get; }

        /// <summary>
        /// The raw license key.
        /// </summary>
        string LicenseKey { get; }

        /// <summary>
        /// The calculated system identifier.
        /// </summary>
        string SystemID { get; }

        /// <summary>
        /// The calculated machine identifier.
        /// </summary>
        string MachineID { get; }

        /// <summary>
        /// The legacy system identifier.
        /// </summary>
        string LegacySystemID { get; }

        /// <summary>
        /// Validate the given 'licenseKey' and install if passes validations.
        /// </summary>
        void InstallLicenseKey(String licenseKey);

        /// <summary>
        /// Validate the given 'licenseKey' and install if passes validations.
        /// </summary>
        /// <param name="save">Save the license key to disk.</param>
        void InstallLicenseKey(String licenseKey, Boolean save);

    }
}
