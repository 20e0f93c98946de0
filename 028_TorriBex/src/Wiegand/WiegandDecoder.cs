using TorriBex.Biometric.Wiegand;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.Wiegand
{
    public class WiegandDecoder
    {
        /// <summary>
        /// Holds one decoded field; the section must be a Field section or the constructor throws.
        /// </summary>
        public class FieldValuePair
        {
            private readonly string name;

            private readonly BitSet value;

            private readonly IWiegandSection section;

            public FieldValuePair(string name, BitSet value, IWiegandSection section)
            {
                if (section.SectionType != SectionType.Field)
                {
                    throw new ArgumentException("Unexpected section type.");
                }

                this.name = name;
                this.value = value;
                this.section = section;
            }

            public string Name
            {
                get { return this.name; }
            }

            public BitSet Value
            {
                get { return this.value; }
            }

            public Int64 ValueAsNumber()
            {
                Int64 result = 0;

                for (int i = 0; i < this.value.Count; i++)
                {
                    // Reads the bits most significant first, so bits 1,0,1 give 5. Fields longer
                    // than 64 bits lose their leading bits.
                    result <<= 1;
                    Bit b = this.value[i];
                    if (b)
                    {
                        result |= 1;
                    }
                }

                if (this.section.Encoding == WiegandEncoding.Binary)
                {
                    return result;
                }
                else
                {
                    // Non-binary fields go to the BCD converter with the eight bytes of the value,
                    // lowest byte first.
                    return BinaryCodedDecimal.ConvertToInteger(true, new byte[] { (byte)result, (byte)(result >> 8), (byte)(result >> 16), (byte)(result >> 24), (byte)(result >> 32), (byte)(result >> 40), (byte)(result >> 48), (byte)(result >> 56) });
                }
            }

            public string ValueAsString()
            {
                return this.ValueAsNumber().ToString();
            }
        }

        private readonly IWiegandTemplate template;

        public WiegandDecoder(IWiegandTemplate template)
        {
            if (template == null)
            {
                throw new ArgumentNullException("template");
            }

            this.template = template;
        }

        public IEnumerable<FieldValuePair> Decode(BitSet wiegandData)
        {
            return this.Decode(wiegandData, wiegandData.Count);
        }

        public IEnumerable<FieldValuePair> Decode(BitSet wiegandData, int bitCount)
        {
            if (bitCount <= 0)
            {
                throw new ArgumentOutOfRangeException("bitCount");
            }

            // Compares a bit count with a byte count computed from bitCount: for 26 bits the data
            // must hold at least 4 bits.
            if (wiegandData.Count < (((bitCount - 1) / 8) + 1))
            {
                throw new ArgumentOutOfRangeException("wiegandData");
            }

            // The template must describe exactly this number of bits, or decoding fails.
            if (this.template.Length != bitCount)
            {
                throw new WiegandDecoderException();
            }

            return this.DoDecode(wiegandData, bitCount);
        }

        private IEnumerable<FieldValuePair> DoDecode(BitSet wiegandData, int bitCount)
        {
            List<FieldValuePair> result = new List<FieldValuePair>();

            // Need to process sections in proper order
            foreach (var section in this.template.Section.OrderByDescending(x => x.ProcessingOrder))
            {
                if (section.SectionType == SectionType.Parity)
                {
                    Bit parityBit = wiegandData[section.StartIndex];
                    // Clears the parity bit so that any run that includes this position is
                    // computed with it as zero.
                    wiegandData[section.StartIndex] = 0;

                    Bit calculatedParityBit = Bit.Zero;
                    IList<IWiegandRunBit> runBits = section.RunBits;
                    foreach (IWiegandRunBit runBit in runBits)
                    {
                        // Even parity: the XOR of all run bits must match the stored bit.
                        calculatedParityBit = calculatedParityBit ^ wiegandData[runBit.Index];
                    }

                    // For reverse parity the XOR is inverted before the comparison.
                    if (section.BitType == BitType.ReverseParity)
                    {
                        calculatedParityBit = ~calculatedParityBit;
                    }

                    if (!ReferenceEquals(parityBit, calculatedParityBit))
                    {
                        throw new WiegandDecoderException();
                    }
                }
                else if (section.SectionType == SectionType.Checksum)
                {
                    throw new NotImplementedException();
                }
                else if (section.SectionType == SectionType.Field)
                {
                    BitSet value = this.GetValue(wiegandData, section.StartIndex, section.Length, section.BitOrder);
                    FieldValuePair next = new FieldValuePair(section.ValueSource, value, section);
                    result.Add(next);
                }
            }

            return result;
        }

        /// <summary>
        /// Shifts the field to the front, keeps its first bitCount bits and returns a set of that
        /// length. bitOrder is not used here.
        /// </summary>
        private BitSet GetValue(BitSet wiegandData, int startIndex, int bitCount, BitOrder bitOrder)
        {
            int fullCount = wiegandData.Count;
            BitSet mask = new BitSet(fullCount, true);
            mask <<= fullCount - bitCount;

            BitSet result = wiegandData << startIndex;
            result = result & mask;

            return new BitSet(result, bitCount);
        }
    }
}
