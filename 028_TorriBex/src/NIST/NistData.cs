using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using TorriBex.NIST.Record;

namespace TorriBex.NIST
{
    /// <summary>
    /// Data from a NIST (The National Institute of Standards and Technology) Card.
    /// Version: ANSI/NIST-ITL 1-2000, ANSI/NIST-ITL 1a-1998
    /// Records: ASCII, ASCII & BINARY, BINARY
    /// Type-1  = 1  : Transaction Information
    /// Type-2  = 2  : User Defined Text Information
    /// Type-4  = 4  : Fingerprint Image (Binary) (500 PPI)
    /// Type-7  = 7  : User Defined Image Information
    /// Type-8  = 8  : Signature Image Information
    /// Type-9  = 9  : Minutiae Data Information
    /// Type-10 = 10 : Facial/Mugshot Image Information	
    /// </summary>
    public class NistData
    {
        public NistData()
        {
            // Records is never null; Read clears and refills it, so a failed read leaves only the
            // records parsed before the failure.
            Records = new List<INistRecord>();
        }

        public List<INistRecord> Records { get; private set; }

        /// <summary>
        /// Load NIST Data Records from specified file.
        /// </summary>
        /// <param name="path">Specified File Name and Path.</param>
        public void Read(string path)
        {
            // FileMode.Open throws if the file does not exist; the stream is closed even when
            // parsing throws.
            using (Stream stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                Read(stream);
            }
        }

        /// <summary>
        /// Load NIST Data Records from specified stream.
        /// </summary>
        /// <param name="stream">Specified Stream.</param>
        public void Read(Stream stream)
        {
            INistRecord record;
            // UTF-8 is used for every later text record unless the Type-1 record lists a character
            // set.
            Encoding encoding = Encoding.UTF8;
            Records.Clear();

            // Type-1 Record (Transaction Information)
            Type1Record t1 = new Type1Record();
            // The Type-1 record must come first because its CNT field decides how many records
            // follow and which reader parses each.
            t1.Read(stream);
            if (t1.DCS != null && t1.DCS.Length > 0)
                encoding = NistUtility.GetDataEncoding(t1.DCS[0]);
            Records.Add(t1);

            // Records are read strictly in CNT order from one shared stream, so a reader that
            // consumes too many or too few bytes misaligns every later record.
            foreach (Type1Record.ImageDesignator ID in t1.CNT)
            {
                // Type-2 Record (User Defined Text Information)
                // Type-9 Record (Minutiae Data Information)
                if (ID.REC == 2 || ID.REC == 9)
                {
                    record = new AsciiRecord(ID.REC, encoding);
                    record.Read(stream);
                }
                // Type-10 Record (Facial/Mugshot Image Information)
                else if (ID.REC == 10)
                {
                    record = new Type10Record(encoding);
                    record.Read(stream);
                }
                // Type-4  = 4 : Fingerprint Image (Binary) (500 PPI)
                else if (ID.REC == 4)
                {
                    record = new Type4Record();
                    record.Read(stream);
                }
                // Type-7  = 7 : User Defined Image Information
                // Type-8  = 8 : Signature Image Information
                else if (ID.REC == 7 || ID.REC == 8)
                {
                    record = new BinaryRecord(ID.REC);
                    record.Read(stream);
                }
                // Other Types
                else
                {
                    // Any record type not listed above is read as tagged text fields with an
                    // optional 999 binary field.
                    record = new AsciiBinaryRecord(ID.REC, encoding);
                    record.Read(stream);
                }
                Records.Add(record);
            }
        }
    }
}
