using System;

namespace Evsator.PivCheck.Fingerprints.Plugins.Identix
{
    /// <summary>
    /// The type for the dwOptions parameters.  OR together to combine options.  Use SELECT/DESELECT flags to change
    /// the behavior of the frame grabber.  For example, to turn blank frame detection on and stable frame detection off,
    /// pass DEVMGR_OPT_ENABLE_BLANK_CHECK | DEVMGR_OPT_SELECT_BLANK_CHECK | DEVMGR_OPT_SELECT_STABLE_CHECK
    /// </summary>
    [Flags()]
    public enum ItCaptureFrameOptions : ushort
    {
        /// <summary>No options set.</summary>
        None = 0,

        // the 'DEVMGR_OPT_ENABLE_STABLE_CHECK and DEVMGR_OPT_ENABLE_BLANK_CHECK' are used with
        // the 'DEVMG_OPT_SELECT_STABLE_CHECK and DEVMG_OPT_SELECT_BLANK_CHECK' to enable/disable the
        // functions of stable and blank checking

        /// <summary>Enable checks for stable frame.</summary>
        EnableStableCheck = 0x8000 >> 3,

        /// <summary>Perform stable check for frame.</summary>
        SelectStableCheck = 0x8000 >> 2,

        /// <summary>Enable check for blank frame.</summary>
        EnableBlankCheck = 0x8000 >> 1,

        /// <summary>Perform blank check for frame.</summary>
        SelectBlankCheck = 0x8000 >> 0,
    }

    public enum ItOperatingMode : short
    {
        StandardResolution = 0,
        ForensicResolution = 1,
    }

    /// <summary>
    /// Stored as a byte, so 0x0008 is the value the driver writes back through the out parameter.
    /// </summary>
    public enum ItOperatingModeCompliance : byte
    {
        /// <summary>Not any type of compliance.</summary>
        None = 0,

        FbiPivCompliance = 0x0008,
    }

    public enum ItParameter : int
    {
        /// <summary>Parameter used with the function ItfSetParameter and ItfGetParameter.  Supplies a valid exposure value to the exposure.</summary>
        Exposure = 53,

        /// <summary>Get minimum valid exposure value.</summary>
        MinimumExposure = 54,
        /// <summary>Get maximum valid exposure value.</summary>
        MaximumExposure = 55,
    }

    /// <summary>
    /// Used to specify the units of measurement for resolution functions.  Example: resolution of the scanner
    /// will be measured in dots per inch instead of dots per milimeter.
    /// </summary>
    public enum ItResolutionUnits : short
    {
        /// <summary>Resolution will be measured in dots per inch.</summary>
        DotsPerInch = 0,

        /// <summary>Resolution will be measured in dots per millimeter.</summary>
        DotsPerMillimeter = 1,
    }

    /// <summary>Function return status codes.</summary>
    public enum ItStatus : short
    {
        /// <summary>OK.  No error.</summary>
        OK = 0,

        /// <summary>General error.</summary>
        Error = 1,
        /// <summary>Call ItfInit first.</summary>
        NotInitialized = 2,
        /// <summary>The DLL was unable to allocate the requested memory block.</summary>
        LowMemory = 3,
        EmptyLog = 4,
        DoubleID = 5,
        BadSearchMode = 6,
        VBLimitExceeded = 7,
        Cancel = 10,
        /// <summary>
        /// Returned by ItfCaptureFrame when no frame was available. CaptureFrame treats it as "no
        /// image" rather than an error.
        /// </summary>
        EmptyFrame = 11,
        AlreadyActive = 12,
        CannotReinitializeFrameGrabber = 13,
        BadTemplate = 14,
        NotSupported = 15,
    }
}
