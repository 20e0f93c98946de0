using System.Collections.Generic;
using System.IO;

namespace TorriBex.NIST
{
    /// <summary>
    /// A record of an ANSI/NIST-ITL file, read from the stream at its start.
    /// </summary>
    public interface INistRecord
    {
        int TYPE { get; }
        void Read(Stream stream);
    }

    /// <summary>
    /// One field of a record: its identifier ("1.002") and its items, each a list of subfields.
    /// </summary>
    public class NistFieldInfo
    {
        public string Field { get; set; }
        public List<string[]> Data { get; set; }
    }
}
