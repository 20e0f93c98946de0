using System;
using System.Collections.Generic;

namespace TorriBex.Wiegand {
    /// <summary>
    /// A complete Wiegand format. Length should equal the sum of all section lengths, and Id is the
    /// key a controller uses to refer to the template, so changing Id breaks existing reader
    /// assignments. Pulse timing is template-wide, not per section.
    /// </summary>
    public interface IWiegandTemplate {
        /// <summary>
        /// Total length of all field, parity and checksum sections.
        /// </summary>
        int Length { get; }
        /// <summary>
        /// Determines the interval between pulses in the Wiegand waveform. Controllers currently only support one interval per template.
        /// </summary>
        int PulseInterval { get; }
        /// <summary>
        /// Determines the pulse width in the Wiegand waveform. Controllers currently only support one interval per template.
        /// </summary>
        int PulseWidth { get; }
        /// <summary>
        /// Determines the name of the template. Can be used to select from a list of templates.
        /// </summary>
        string Name { get; }
        /// <summary>
        /// A list containing the sections that make up the Wiegand template.
        /// </summary>
        IList<IWiegandSection> Section { get; }
        /// <summary>
        /// A GUID identifying the template. Supplied to the control when setting template support for a reader.
        /// </summary>
        Guid Id { get; }
    }
}
