/*
 * Parses a text-only tagged-field record. It repeatedly reads a record.field identifier and the
 * bytes up to the next group or record separator, stops at the record separator, and splits each
 * value into items and subfields. Every field, including 1 and 2, is stored in FIELDS and then
 * handed to the OnFieldFound hook, which Type1Record overrides to fill its named properties.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;
using TorriBex.Properties;

namespace TorriBex.NIST.Record
{
    /// <summary>
    /// NIST ASCII TYPE Record.
    /// </summary>
    public class AsciiRecord : INistRecord
    {
        public AsciiRecord() : this(0, Encoding.UTF8) { }
        public AsciiRecord(int type) : this(type, Encoding.UTF8) { }

        Encoding encoding = Encoding.UTF8;
        public AsciiRecord(int type, Encoding encoding)
        {
            TYPE = type;
            LEN = 0;
            IDC = 0;
            FIELDS = new List<NistFieldInfo>();
            this.encoding = encoding;
        }

        public int TYPE { get; protected set; }
        public int LEN { get; protected set; }
        public int IDC { get; protected set; }
        public List<NistFieldInfo> FIELDS { get; protected set; }

        public virtual void Read(Stream stream)
        {
            bool EOR = false;
            // Running byte count for this record, separators included.
            int read = 0;
            while (!EOR)
            {
                // Gets Field Identifier
                string fieldValue = string.Empty;
                read += NistUtility.GetFieldIdentifier(stream, out fieldValue);

                // Gets Field Data
                byte[] fieldData = null;
                // The value is read before the identifier is checked, so a malformed identifier is
                // reported only after its data has been consumed.
                read += NistUtility.GetFieldData(stream, out EOR, out fieldData);

                string[] field = fieldValue.Split('.');
                // The identifier must split into exactly two dot-separated parts; if either part
                // fails to parse, it falls back to 0.
                if (field.Length != 2)
                    throw new NistException(
                        string.Format(Resource.NistInvalidFieldException, stream.Position - fieldValue.Length));

                // 0 = Record Number, 1 = Field Number.
                int recordNumber = 0;
                try { recordNumber = int.Parse(field[0]); }
                catch { }
                int fieldNumber = 0;
                try { fieldNumber = int.Parse(field[1]); }
                catch { }

                // Parse Field Data
                List<string[]> data = new List<string[]>();
                List<string> buffer = new List<string>();
                int index = 0;
                int startIndex = 0;
                // Items split on 1E and subfields on 1F, so 1 1F 2 1E 3 gives [[1, 2], [3]]; the
                // trailing segment is always added, so an empty value becomes one item holding one
                // empty string.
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

                FIELDS.Add(new NistFieldInfo() { Field = fieldValue, Data = data });

                // Update Version Field Information
                if (fieldNumber == 1)
                {
                    // LEN is the record byte count declared by field 1; a value that cannot be
                    // parsed gives 0.
                    int len = 0;
                    try { len = int.Parse(data[0][0]); }
                    catch { }
                    LEN = len;
                }
                else if (fieldNumber == 2 && recordNumber != 1)
                {
                    int idc = 0;
                    try { idc = int.Parse(data[0][0]); }
                    catch { }
                    IDC = idc;
                }

                // Runs after FIELDS is updated and LEN or IDC is set, so an override sees the
                // field already recorded.
                OnFieldFound(recordNumber, fieldNumber, data);
            }
        }

        public virtual void OnFieldFound(int recordNumber, int fieldNumber, List<string[]> data)
        { }
    }
}
