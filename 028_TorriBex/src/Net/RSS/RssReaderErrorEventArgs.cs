using System;

namespace TorriBex.Net.RSS
{
    /// <summary>
    /// Carries the text of a reader error; Message stays null until it is set.
    /// </summary>
    public class RssReaderErrorEventArgs : EventArgs
    {
        private string message;
        /// <summary>
        /// Message or the error encountered
        /// </summary>
        public string Message
        {
            get { return message; }
            set{message = value;}
            
        }
    }
}
