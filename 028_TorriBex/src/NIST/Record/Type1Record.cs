/*
 * Reads the transaction-information record through the tagged-field parser and copies selected
 * fields into named string properties as each field arrives. Field 3 is decoded into the CNT list
 * of record-type and IDC pairs. NistData walks that list to decide how to parse every record that
 * follows on the stream.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using TorriBex.Properties;

namespace TorriBex.NIST.Record
{
    /// <summary>
    /// NIST Type-1 Record (Transaction Information).
    /// </summary>
    public class Type1Record : AsciiRecord
    {
        public Type1Record() : this(Encoding.UTF8){ }
        public Type1Record(Encoding encoding) : base(1, encoding)
        {
            VER = String.Empty;
            TOT = String.Empty;
            DAT = String.Empty;
            PRY = String.Empty;
            DAI = String.Empty;
            ORI = String.Empty;
            TCN = String.Empty;
            TCR = String.Empty;
            NSR = String.Empty;
            NTR = String.Empty;

            // Stays empty until field 3 arrives; without a valid field 3, NistData reads no
            // further records.
            CNT = new List<ImageDesignator>();
            DCS = new string[0];
        }

        public string VER { get; private set; }
        public List<ImageDesignator> CNT { get; private set; }
        public string TOT { get; private set; }
        public string DAT { get; private set; }
        public string PRY { get; private set; }
        public string DAI { get; private set; }
        public string ORI { get; private set; }
        public string TCN { get; private set; }
        public string TCR { get; private set; }
        public string NSR { get; private set; }
        public string NTR { get; private set; }
        public string[] DCS { get; private set; }

        public override void OnFieldFound(int recordNumber, int fieldNumber, List<string[]> data)
        {
            base.OnFieldFound(recordNumber, fieldNumber, data);

            switch (fieldNumber)
            {
                // Field 2 is kept as VER; the base class does not set IDC from field 2 in record
                // 1.
                case 2:
                        VER = data[0][0];
                        break;
                case 3:
                        // Cleared first, so a repeated field 3 replaces the list instead of
                        // appending to it.
                        CNT.Clear();
                        // The first item must have two subfields, the second being the count of
                        // items that follow: [[1, 2], [2, 00], [4, 01]] gives REC 2 with IDC 0 and
                        // REC 4 with IDC 1.
                        if (data.Count() > 0 && data[0].Length == 2)
                        {
                            int len = 0;
                            int rec = 0;
                            int idc = 0;
                            try { len = Int32.Parse(data[0][1]); }
                            catch { }
                            // If the count does not match the number of items present, CNT stays
                            // empty.
                            if (data.Count() - 1 == len)
                            {
                                for (int i = 1; i < data.Count(); i++)
                                {
                                    // rec and idc are declared outside the loop, so a value that
                                    // fails to parse keeps the previous item's value, or 0 for the
                                    // first item.
                                    try { rec = Int32.Parse(data[i][0]); }
                                    catch { }
                                    try { idc = Int32.Parse(data[i][1]); }
                                    catch { }
                                    CNT.Add(
                                        new ImageDesignator() { REC = rec, IDC = idc }
                                        );
                                }
                            }
                        }
                        break;
                case 4:
                        // Fields 4 to 12 keep only the first subfield of the first item.
                        TOT = data[0][0];
                        break;
                case 5:
                        DAT = data[0][0];
                        break;
                case 6:
                        PRY = data[0][0];
                        break;
                case 7:
                        DAI = data[0][0];
                        break;
                case 8:
                        ORI = data[0][0];
                        break;
                case 9:
                        TCN = data[0][0];
                        break;
                case 10:
                        TCR = data[0][0];
                        break;
                case 11:
                        NSR = data[0][0];
                        break;
                case 12:
                        NTR = data[0][0];
                        break;
                default:
                        break;
            }
        }

        /// <summary>
        /// One entry of the content list: the record type to expect next and its IDC.
        /// </summary>
        public struct ImageDesignator
        {
            public int REC;
            public int IDC;
        }

    }
}
