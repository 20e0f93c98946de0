/*
 * Reads two serialized templates, joins their views into one template, and can convert that result
 * to PIV form. The byte-array overloads deserialize both inputs, call the template overloads, and
 * serialize the result through TemplateSerializers. Header fields always come from the first
 * template.
 */
using System;
using System.Linq;
using TorriBex.Biometric.PIV;
using TorriBex.Biometric.ISO19794_2;
using System.IO;

namespace TorriBex.Biometric.Templates
{
    public static class TemplateUtility
    {
        /// <summary>
        /// Merges the two templates as Merge(byte[], byte[]) does and converts the result to PIV
        /// format.
        /// </summary>
        public static byte[] ConvertToPiv(byte[] t1, byte[] t2)
        {
            // Each input can be ISO or PIV, because TemplateSerializers.Deserialize probes every
            // stream on its own.
            using (MemoryStream stream1 = new MemoryStream(t1))
            {
                using (MemoryStream stream2 = new MemoryStream(t2))
                {
                    using (MemoryStream outputStream = new MemoryStream())
                    {
                        PrintSetTemplate template1 = TemplateSerializers.Deserialize(stream1);
                        PrintSetTemplate template2 = TemplateSerializers.Deserialize(stream2);
                        PrintSetTemplate output = ConvertToPiv(Merge(template1, template2));
                        TemplateSerializers.Serialize(output, outputStream);
                        // ToArray copies only the bytes that were written, without the unused
                        // tail of the internal buffer.
                        return outputStream.ToArray();
                    }
                }
            }
        }

        /// <summary>
        /// The output is written by whichever serializer matches the merged template's type, which
        /// is the type DeepClone gives for the first input.
        /// </summary>
        public static byte[] Merge(byte[] t1, byte[] t2)
        {
            using (MemoryStream stream1 = new MemoryStream(t1))
            {
                using (MemoryStream stream2 = new MemoryStream(t2))
                {
                    using (MemoryStream outputStream = new MemoryStream())
                    {
                        PrintSetTemplate template1 = TemplateSerializers.Deserialize(stream1);
                        PrintSetTemplate template2 = TemplateSerializers.Deserialize(stream2);
                        PrintSetTemplate output = Merge(template1, template2);
                        TemplateSerializers.Serialize(output, outputStream);
                        return outputStream.ToArray();
                    }
                }
            }
        }


        /// <summary>
        /// The result starts as a clone of t1, and clones of t2's views are appended after t1's
        /// views without removing duplicates. Sizes take the larger value, so SizeX 300 and 400
        /// give 400. Resolution, format and version come from t1 alone.
        /// </summary>
        public static PrintSetTemplate Merge(PrintSetTemplate t1, PrintSetTemplate t2)
        {
            PrintSetTemplate outputTemplate = t1.DeepClone();
            outputTemplate.SizeX = Math.Max(t1.SizeX, t2.SizeX);
            outputTemplate.SizeY = Math.Max(t1.SizeY, t2.SizeY);
            foreach (PrintView view in t2)
            {
                outputTemplate.Add(view.DeepClone());
            }
            return outputTemplate;
        }

        /// <summary>
        /// A PIV input is only cloned. Any other template is rebuilt with its header copied, zeroed
        /// two-byte CBEFF fields, and cloned Format and Version arrays so the new template does not
        /// share them.
        /// </summary>
        public static PrintSetTemplate ConvertToPiv(PrintSetTemplate template)
        {
            if (template is PiVTemplate)
            {
                return template.DeepClone();
            }
            else
            {
                PiVTemplate newTemplate = new PiVTemplate()
                {
                    CaptureEquipment = template.CaptureEquipment, // 0
                    CBEFFProductIdOwner = new byte[2], // 0x0000 - NO CBEFF
                    CBEFFProductIdType = new byte[2], // 0x0000 - NO CBEFF
                    Format = (byte[])template.Format.Clone(), // "FMR\0",
                    ResolutionX = template.ResolutionX, // 197
                    ResolutionY = template.ResolutionY, // 197
                    SizeX = template.SizeX, // 0
                    SizeY = template.SizeY, // 0
                    Version = (byte[])template.Version.Clone() // "2 0\0",
                };
                foreach (PrintView view in template)
                {
                    // Each view is wrapped in a PivPrintView built from the source view.
                    newTemplate.Add(new PivPrintView(view));
                }
                return newTemplate;
            }
        }
    }
}
