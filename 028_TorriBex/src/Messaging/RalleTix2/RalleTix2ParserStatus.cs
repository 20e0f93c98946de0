namespace TorriBex.Messaging.RalleTix2
{
    /// <summary>
    /// Status reported by the parser
    /// </summary>
    public class RalleTix2ParserStatus 
    {        
        internal RalleTix2ParserStatus(string message)
        {
            Message = message;
        }

        /// <summary>
        /// Status Message
        /// </summary>
        public string Message { get; internal set; }
    }
}
