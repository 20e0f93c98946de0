/*
 * Stores a minutia angle in 2-degree steps and can build itself from another minutia, converting
 * the angle according to the source's kind.
 */
using System;
using TorriBex.Biometric.Templates;
using TorriBex.Biometric.ISO19794_2;

namespace TorriBex.Biometric.PIV
{
    public class PivPrintMinutia : PrintMinutia
    {
        public PivPrintMinutia() { }
        internal PivPrintMinutia(PrintMinutia item)
        {
            this.Type = item.Type;
            this.LocationX = item.LocationX;
            this.LocationY = item.LocationY;
            // A PIV source already uses 2-degree steps, so its raw value is copied unchanged.
            if (item is PivPrintMinutia)
            {
               this.AngleValue = item.AngleValue;
            }
            else if (item is ISOPrintMinutia)
            {
                // An ISO step is 360/256 degrees, so a raw 64 becomes 90 degrees and then 45 in
                // PIV steps.
                double constant = 360D / 256D;
                var interm = item.AngleValue * constant;
                this.AngleValue = (int)(interm / 2);
            }
            else
            {
                // Any other kind goes through its own Angle in degrees and this class's setter.
                this.Angle = item.Angle;
            }
            this.Quality = item.Quality;
        }

        public override double Angle
        {
            get
            {
                return this.AngleValue * 2;
            }
            set
            {
                // The setter truncates: 91 degrees gives 45, which reads back as 90.
                this.AngleValue = (int)(value / 2);
            }
        }

        protected override PrintMinutia DoDeepClone()
        {
            return new PivPrintMinutia()
            {
                Type = this.Type,
                LocationX = this.LocationX,
                LocationY = this.LocationY,
                AngleValue = this.AngleValue,
                Quality = this.Quality
            };
        }
    }
}
