using TorriBex.Data.Certificates;

namespace TorriBex.Net.SCVP
{
    using System;

    /// <summary>
    /// An exception thrown when an SCVP error occured
    /// </summary>
    public class SCVPException : ApplicationException
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SCVPException"/> class
        /// </summary>
        public SCVPException()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SCVPException"/> class
        /// </summary>
        /// <param name="message"></param>
        /// <param name="checkStatus"></param>
        public SCVPException(string message, ScvpStatus checkStatus)
            : this(message)
        {
            // The message-only constructor runs first, so Message is set before CheckStatus is
            // assigned here.
            CheckStatus = checkStatus;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SCVPException"/> class
        /// </summary>
        /// <param name="checkStatus"></param>
        public SCVPException(ScvpStatus checkStatus)
        {
            // No message is passed to the base, so Message holds the default ApplicationException
            // text while CheckStatus carries the detail.
            CheckStatus = checkStatus;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SCVPException"/> class
        /// </summary>
        /// <param name="message"></param>
        /// <param name="checkStatus"></param>
        /// <param name="inner"></param>
        public SCVPException(string message, ScvpStatus checkStatus, Exception inner)
            : base(message, inner)
        {
            // Both the message and the inner exception go to the base, and CheckStatus keeps the
            // check result as well.
            CheckStatus = checkStatus;
        }
        
        /// <summary>
        /// Initializes a new instance of the <see cref="SCVPException"/> class
        /// </summary>
        /// <param name="message"></param>
        public SCVPException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SCVPException"/> class
        /// </summary>
        /// <param name="message"></param>
        /// <param name="inner"></param>
        public SCVPException(string message, Exception inner)
            : base(message, inner)
        {
        }

        /// <summary>
        /// Gets the check status
        /// </summary>
        public ScvpStatus CheckStatus { get; private set; }
    }
}
