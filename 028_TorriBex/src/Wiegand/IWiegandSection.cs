using System;
using System.Collections.Generic;

namespace TorriBex.Wiegand {
    /// <summary>
    /// Describes one section of a Wiegand template. Which properties apply depends on SectionType,
    /// so implementations return defaults for the members their kind ignores. Field sections take
    /// their bits from Value or, when ValueSource names a known source, from form data; parity and
    /// checksum sections are computed, and ProcessingOrder fixes which fields they cover.
    /// </summary>
    public interface IWiegandSection {
        /// <summary>
        /// Determines the type of section.
        /// </summary>
        SectionType SectionType { get; }
        /// <summary>
        /// Determines the order field and parity sections are executed in, as well as which checksums are calculated
        /// </summary>
        int ProcessingOrder { get; }
        /// <summary>
        /// Not used by parity or checksum sections
        /// </summary>
        WiegandEncoding Encoding { get; }
        /// <summary>
        /// Not used by parity or checksum sections
        /// </summary>
        int Length { get; }
        /// <summary>
        /// Only used by field sections
        /// </summary>
        int StartIndex { get; }
        /// <summary>
        /// Only used by parity sections
        /// </summary>
        ParityBitType BitType { get; }
        /// <summary>
        /// Only used by field  sections
        /// </summary>
        IList<IWiegandRunBit> RunBits { get; }
        /// <summary>
        /// Only used by field sections if Encoding == Decimal
        /// </summary>
        DigitOrder DigitOrder { get; }
        /// <summary>
        /// Only used by field sections. Relative to field's StartIndex value.
        /// </summary>
        BitOrder BitOrder { get; }
        /// <summary>
        /// Only used by checksum sections
        /// </summary>
        WiegandAlgorithms Algorithm { get; }
        /// <summary>
        /// Contains the value of the section as a byte array. Zero bits will be padded to the end of the result to align with byte boundary.
        /// </summary>
        byte[] Value { get; }
        /// <summary>
        /// If this is a field section and matches one of the WiegandValueSource strings, then the control will populate this section's value with data from WiegandFormData.
        /// </summary>
        string ValueSource { get; }
    }
}
