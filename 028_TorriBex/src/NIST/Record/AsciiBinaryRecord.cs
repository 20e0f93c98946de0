/*
 * Parses one tagged-field record that may end in a binary block. It reads identifier and value
 * pairs until a record separator and splits each value into items and subfields. Field 1 supplies
 * the record length LEN and field 2 the IDC. A field numbered 999 is read as raw bytes, sized from
 * LEN and the bytes consumed so far, and ends the record. Every other field is stored in FIELDS
 * and passed to the OnFieldFound hook that subclasses override.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using TorriBex.Properties;

namespace TorriBex.NIST.Record
{
    /// <summary>
    /// NIST ASCII and Binary TYPE Record.
    /// </summary>
    public class AsciiBinaryRecord : INistRecord
    {
        public AsciiBinaryRecord() : this(0, Encoding.UTF8) { }
        public AsciiBinaryRecord(int type) : this(type, Encoding.UTF8) { }

        /// <summary>
        /// Only Base64-wrapped values are decoded with this encoding in GetStringValue; plain
        /// values are decoded as UTF-8 whatever it holds.
        /// </summary>
        Encoding encoding = Encoding.UTF8;
        public AsciiBinaryRecord(int type, Encoding encoding)
        {
            TYPE = type;
            LEN = 0;
            IDC = 0;
            FIELDS = new List<NistFieldInfo>();
            DATA = null;
            this.encoding = encoding;
        }

        public int TYPE { get; protected set; }
        public int LEN { get; protected set; }
        public int IDC { get; protected set; }
        public List<NistFieldInfo> FIELDS { get; protected set; }
        public byte[] DATA { get; private set; }

        public virtual void Read(Stream stream)
        {
            bool EOR = false;
            // Running count of bytes consumed in this record, including the identifier colons and
            // field terminators; the 999 branch needs it to size the binary tail.
            int read = 0;
            while (!EOR)
            {
                // Gets Field Identifier
                string fieldValue = String.Empty;
                read += NistUtility.GetFieldIdentifier(stream, out fieldValue);
                string[] field = fieldValue.Split('.');
                // An identifier must split into exactly record and field, such as 10.003; the
                // error reports the stream offset where the identifier text began.
                if (field.Length != 2)
                    throw new NistException(
                        String.Format(Resource.NistInvalidFieldException, stream.Position - fieldValue.Length));

                // 0 = Record Number, 1 = Field Number.
                int recordNumber = 0;
                // A part that cannot be parsed becomes 0 instead of failing the read.
                try { recordNumber = Int32.Parse(field[0]); }
                catch { }
                int fieldNumber = 0;
                try { fieldNumber = Int32.Parse(field[1]); }
                catch { }

                // Gets Field Data
                byte[] fieldData = null;
                if (fieldNumber == 999)
                {
                    // The binary length is whatever LEN leaves after the consumed bytes and one
                    // trailing separator: with LEN 1000 and 60 bytes read, 939 bytes are taken. If
                    // field 1 has not set LEN, the length goes negative and GetBinaryFieldData
                    // throws.
                    fieldData = NistUtility.GetBinaryFieldData(stream, (LEN - read - 1));
                    // The byte after the block is consumed without checking its value, and the 999
                    // field always ends the record.
                    stream.ReadByte();  // GS : 0x1D
                    EOR = true;
                }
                else
                {
                    read += NistUtility.GetFieldData(stream, out EOR, out fieldData);
                }

                // Parse Field Data
                List<string[]> data = new List<string[]>();
                if (fieldNumber != 999)
                {
                    List<string> buffer = new List<string>();
                    int index = 0;
                    int startIndex = 0;
                    // Bytes a 1F b 1E c become [[a, b], [c]]; the segment after the last separator
                    // is always added, so an empty value yields one item holding one empty string.
                    for (; index < fieldData.Length; index++)
                    {
                        // \x1F - Subfield Separator
                        if (fieldData[index] == (byte)'\x1F')
                        {
                            buffer.Add(NistUtility.GetStringValue(fieldData, startIndex, index - startIndex, encoding));
                            startIndex = index + 1;
                        }

                        // \x1E - Item Separator
                        else if (fieldData[index] == (byte)'\x1E')
                        {
                            buffer.Add(NistUtility.GetStringValue(fieldData, startIndex, index - startIndex, encoding));
                            data.Add(buffer.ToArray());
                            buffer.Clear();
                            startIndex = index + 1;
                        }
                    }
                    buffer.Add(NistUtility.GetStringValue(fieldData, startIndex, index - startIndex, encoding));
                    data.Add(buffer.ToArray());
                }

                // Update Version Field Information
                if (fieldNumber == 1)
                {
                    int len = 0;
                    try { len = Int32.Parse(data[0][0]); }
                    catch { }
                    LEN = len;
                }
                else if (fieldNumber == 2)
                {
                    int idc = 0;
                    try { idc = Int32.Parse(data[0][0]); }
                    catch { }
                    IDC = idc;
                }
                else if (fieldNumber == 999)
                {
                    DATA = fieldData;
                }
                else
                {
                    // Fields 1, 2 and 999 are kept only as properties and never reach FIELDS or
                    // the hook.
                    FIELDS.Add(new NistFieldInfo() { Field = fieldValue, Data = data });
                    OnFieldFound(recordNumber, fieldNumber, data);
                }
            }
        }

        public virtual void OnFieldFound(int recordNumber, int fieldNumber, List<string[]> data)
        { }
    }
}
