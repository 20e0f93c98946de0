using System;

namespace TorriBex.Net.NetworkInformation
{
    /// <summary>
    /// Provides exception of network information.
    /// </summary>
    public class NetworkInformationException : Exception
    {
        /// <summary>
        /// Stays 0 when the parameterless constructor is used.
        /// </summary>
        int errorCode;

        /// <summary>
        /// Default constructor.
        /// </summary>
        public NetworkInformationException()
        {
        }

        /// <summary>
        /// Initializes an instance of <see cref="NetworkInformationException"/> with system error code.
        /// </summary>
        /// <param name="errorCode">System error code.</param>
        public NetworkInformationException(int errorCode)
            : base(NativeMethods.ResultWin32.GetErrorName(errorCode))
        {
            // The raw code is kept beside the message built from it, so callers can branch on the
            // number.
            this.errorCode = errorCode;
        }

        /// <summary>
        /// Returns system error code.
        /// </summary>
        public int ErrorCode
        {
            get { return this.errorCode; }
        }
    }
}
