/*
 * Holds one biometric template: its raw bytes, its format and an integer position. The
 * GetEnumFromPosition overloads turn that position into an enum value. They differ only in what
 * they return when the position matches no defined member: a caller-supplied default,
 * default(TEnum), or FingerNumber.Unknown.
 */
using System;

namespace TorriBex.Biometric
{
    public class BioTemplate
    {
        private TemplateType format;
        private byte[] data;
        private int position;

        /// <summary>
        /// Leaves Data null and Position 0, with the format preset to MMF.
        /// </summary>
        public BioTemplate()
        {
            format = TemplateType.MMF;
        }

        /// <summary>
        /// Chains with position 0, for subclasses that have no position to record.
        /// </summary>
        protected BioTemplate(byte[] data, TemplateType format) : this(data, format, 0)
        {
            
        }

        public BioTemplate(byte[] data, TemplateType format, int position) 
        {
            this.data = data;
            this.format = format;
            this.position = position;
        }

        public TemplateType Format
        {
            get { return format; }
            set {format = value; }
        }

        public byte[] Data
        {
            get { return data; }
            set { data = value; }
        }

        public int Position
        {
            get { return position; }
            set { position = value; }
        }

        /// <summary>
        /// The generic constraint cannot require an enum, hence the runtime check. Example: with
        /// Position 3 and an enum that defines a member of value 3, that member comes back; with
        /// Position 99 and no such member, defaultValue is returned.
        /// </summary>
        public TEnum GetEnumFromPosition<TEnum>(TEnum defaultValue) where TEnum : struct, IComparable, IFormattable, IConvertible
        {
            if (!typeof(TEnum).IsEnum) { throw new ArgumentException("TEnum must be an enumerated type"); }

            if (Enum.IsDefined(typeof(TEnum), (int)position))
            {
                return (TEnum)Enum.ToObject(typeof(TEnum), (int)position);
            }

            return defaultValue;
        }

        public TEnum GetEnumFromPosition<TEnum>() where TEnum : struct, IComparable, IFormattable, IConvertible
        {
            if (!typeof(TEnum).IsEnum) { throw new ArgumentException("TEnum must be an enumerated type"); }

            if (Enum.IsDefined(typeof(TEnum), (int)position))
            {
                return (TEnum)Enum.ToObject(typeof(TEnum), (int)position);
            }

            // default(TEnum) is the value 0, whether or not the enum names a member for it.
            return default(TEnum);
        }

        public FingerNumber GetEnumFromPosition()
        {
            if (Enum.IsDefined(typeof(FingerNumber), (int)position))
            {
                return (FingerNumber)Enum.ToObject(typeof(FingerNumber), (int)position);
            }

            return FingerNumber.Unknown;
        }



    }
}
