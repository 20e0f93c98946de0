/*
 * A named message of typed fields: Add stores values, byte ranges or files under field names, the
 * typed getters read them back, Fields lists the names, Clear empties the message and Send writes
 * it to a stream.
 */
using System;

namespace Evsator.Protocol.Manager
{
    public interface IProtocolMessage
    {
        void Add(string fieldName, bool value);
        void Add(string fieldName, int value);
        void Add(string fieldName, long value);
        void Add(string fieldName, string value);
        void Add(string fieldName, double value);
        void Add(string fieldName, DateTime value);
        void Add(string fieldName, byte[] buffer);
        /// <summary>
        /// Adds count bytes of buffer starting at offset; for example, offset 4 and count 8 take
        /// bytes 4 through 11.
        /// </summary>
        void Add(string fieldName, byte[] buffer, int offset, int count);
        void Add(string fieldName, object value);
        void AddFile(string fieldName, string filename, bool deleteAfterSend);
        object Get(string fieldName);
        bool GetBoolean(string fieldName);
        int GetInt(string fieldName); 
        long GetLong(string fieldName); 
        string GetString(string fieldName); 
        double GetDouble(string fieldName); 
        DateTime GetDateTime(string fieldName);
        byte[] GetBytes(string fieldName);
        /// <summary>
        /// Writes a field's bytes to the named file instead of returning them.
        /// </summary>
        void GetBytesToFile(string fieldName, string filename);
        string Name { get; set; }
        string[] Fields { get; }
        void Clear();
        void Send(System.IO.Stream stream);
    }
}
