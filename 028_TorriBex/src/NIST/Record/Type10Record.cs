using System;
using System.Collections.Generic;
using System.Text;
using TorriBex.Properties;

namespace TorriBex.NIST.Record
{
    /// <summary>
    /// NIST Type-10 (Facial and Mugshot Image) Record.
    /// </summary>
    public class Type10Record : AsciiBinaryRecord
    {
        public Type10Record() : this(Encoding.UTF8) { }
        /// <summary>
        /// Type number 10 is fixed; text fields use the encoding chosen from the Type-1 record.
        /// </summary>
        public Type10Record(Encoding encoding) : base(10, encoding)
        {
            IMT = String.Empty;
            SRC = String.Empty;
            PHD = String.Empty;
            HLL = String.Empty;
            VLL = String.Empty;
            SLC = String.Empty;
            THPS = String.Empty;
            TVPS = String.Empty;
            CGA = String.Empty;
            CSP = String.Empty;
            POS = String.Empty;

            // Every property starts non-null, so a missing field reads as empty rather than null.
            SMS = new string[0];
        }

        /// <summary>
        /// Image Type (Mugshot Jpeg, Mugshot Wsq, Mugshot Png)
        /// </summary>
        public string IMT { get; private set; }

        /// <summary>
        /// Image Source Identifier (Front 0, Left 7, Right 8, Front Unit 50, Left Unit 57, Right Unit 58)
        /// </summary>
        public string SRC { get; private set; }

        /// <summary>
        /// Photo Identifier (1~9999)
        /// </summary>
        public string PHD { get; private set; }

        /// <summary>
        /// Horizontal Image Size
        /// </summary>
        public string HLL { get; private set; }

        /// <summary>
        /// Vertical Image Size
        /// </summary>
        public string VLL { get; private set; }

        /// <summary>
        /// Scale Unit (2 - PPCM)
        /// </summary>
        public string SLC { get; private set; }

        /// <summary>
        /// Horizontal Pixel Scale (PPC => 38.37)
        /// </summary>
        public string THPS { get; private set; }

        /// <summary>
        /// Vertical Pixel Scale (PPC => 38.37)
        /// </summary>
        public string TVPS { get; private set; }

        /// <summary>
        /// Compression Algorithm (NONE, JP2, JPB, JPL, WSQ15, JLS3)
        /// </summary>
        public string CGA { get; private set; }

        /// <summary>
        /// Color Space (GRAY8, RGB24, YCC24)
        /// </summary>
        public string CSP { get; private set; }

        /// <summary>
        /// Pose Decsription (Front 0, Profile 7, Right ++ 51, Left ++ 57, FrontUnit 50, Right Unit 58, Left Unit 57)
        /// </summary>
        public string POS { get; private set; }

        /// <summary>
        /// Scars, Marks & Tattoo Description (Upper lip/Small/on face/T/B 00510)
        /// </summary>
        public string[] SMS { get; private set; }

        /// <summary>
        /// Each case keeps only the first subfield of the first item except field 41, which keeps
        /// all subfields of the first item; a later repeat of a field overwrites the earlier value.
        /// </summary>
        public override void OnFieldFound(int recordNumber, int fieldNumber, List<string[]> data)
        {
            base.OnFieldFound(recordNumber, fieldNumber, data);

            switch (fieldNumber)
            {
                case 3:
                    IMT = data[0][0];
                    break;
                case 4:
                    SRC = data[0][0];
                    break;
                case 5:
                    PHD = data[0][0];
                    break;
                case 6:
                    HLL = data[0][0];
                    break;
                case 7:
                    VLL = data[0][0];
                    break;
                case 8:
                    SLC = data[0][0];
                    break;
                case 9:
                    THPS = data[0][0];
                    break;
                case 10:
                    TVPS = data[0][0];
                    break;
                case 11:
                    CGA = data[0][0];
                    break;
                case 12:
                    CSP = data[0][0];
                    break;
                case 20:
                    POS = data[0][0];
                    break;
                case 41:
                    // Further SMS items beyond the first are ignored.
                    SMS = data[0];
                    break;
                default:
                    break;
            }
        }
    }
}
