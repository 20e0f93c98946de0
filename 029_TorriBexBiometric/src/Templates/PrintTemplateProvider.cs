/*
 * Defines the abstract model of a fingerprint template. A PrintSetTemplate is a list of
 * PrintViews, each PrintView is a list of PrintMinutiae, and each level carries its own header
 * fields. Each level exposes a public DeepClone that calls a protected abstract DoDeepClone, so
 * concrete subclasses supply the copying.
 */
using System;
using System.Collections.ObjectModel;

namespace TorriBex.Biometric.Templates
{
    public abstract class PrintMinutia : IDeepClone<PrintMinutia>
    {
        public MinutiaType Type { get; set; }
        internal int AngleValue { get; set; }
        public abstract double Angle { get; set; }
        public int LocationX { get; set; }
        public int LocationY { get; set; }
        public int Quality { get; set; }
        /// <summary>
        /// Returns whatever the subclass builds; whether nested data is shared depends on that
        /// DoDeepClone.
        /// </summary>
        public PrintMinutia DeepClone()
        {
            return DoDeepClone();
        }

        protected abstract PrintMinutia DoDeepClone();
    }

    public abstract class PrintView : Collection<PrintMinutia>, IDeepClone<PrintView>
    {
        public int IdNumber { get; set; }
        public int Position { get; set; }
        public int Quality { get; set; }
        public int CaptureType { get; set; }

        public PrintView DeepClone()
        {
            return DoDeepClone();
        }

        protected abstract PrintView DoDeepClone();
    }

    public abstract class PrintSetTemplate : Collection<PrintView>, IDeepClone<PrintSetTemplate>
    {
        /// <summary>
        /// New templates start with the FMR format bytes, version bytes of space, '2', '0' and a
        /// zero, a capture equipment value of 0, and 197 for both resolutions. SizeX and SizeY stay
        /// 0.
        /// </summary>
        public PrintSetTemplate()
        {
            //"FMR\0"; // FMR 0x00 
            Format = new byte[] { (byte)'F', (byte)'M', (byte)'R', 0 };

            // need '\0' at the end to make sure there's a null padding at the end of the string.  Pretty sure
            // the byte is specified as 4
            Version = new byte[] { (byte)' ', (byte)'2', (byte)'0', 0 }; // 2. __ '\0

            CaptureEquipment = 0;
            ResolutionX = ResolutionY = 197;
        }
        public byte[] Format { get; set; }
        public byte[] Version { get; set; }
        public ushort CaptureEquipment { get; set; } // Default set to 0

        public int SizeX { get; set; }
        public int SizeY { get; set; }
        public int ResolutionX { get; set; }
        public int ResolutionY { get; set; }
        public PrintSetTemplate DeepClone()
        {
            return DoDeepClone();
        }

        protected abstract PrintSetTemplate DoDeepClone();
    }
}
