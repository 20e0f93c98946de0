using System;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// The data a platform received (IPlatform.DataReceived).
    /// </summary>
    public class DataEventArgs : EventArgs
    {
        public DataEventArgs(string data)
        {
            Data = data;
        }

        public string Data { get; private set; }
    }
}
