namespace Evsator.Application.Framework.Pacs
{
    /// <summary>An exception for failure when authenticating to the PACS.
    /// </summary>
    public class PacsAuthorizationException : PacsException
    {
        /// <summary>
        /// This derives from PacsException, so handlers that catch PacsException also catch
        /// authorization failures.
        /// </summary>
        public PacsAuthorizationException(string msg)
            : base(msg)
        {
        }
    }
}
