using System;

namespace Evsator.Application.Framework
{
    public interface ICertificate
    {
        /// <summary>
        /// Unique identifier of this element.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// The data associated with this element.
        /// </summary>
        Byte[] Content { get; }

        /// <summary>
        /// Indicates whether source credentials (cards, etc) must contain this certificate to allow access.
        /// </summary>
        bool Required { get; }

        /// <summary>
        /// Time when this credential should be updated again.
        /// </summary>
        DateTime NextUpdate { get; set; }

        /// <summary>
        /// A flag to indicate whether this certificate failed validation.
        /// </summary>
        bool FailedValidation { get; set; }
    }
}
