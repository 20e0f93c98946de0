/*
 * Holds one finger's template bytes, keyed by finger number, with its last modification time.
 */
using System;

namespace TorriBex.Data
{
    public class PrintSet
    {
        public int FingerNumber { get; set; }
        public byte[] Template { get; set; }
        public DateTime ModifiedOn { get; set; }
    }
}
