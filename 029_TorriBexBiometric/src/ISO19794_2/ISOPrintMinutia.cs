/*
 * Stores a minutia angle as a byte-sized count of 360/256-degree steps and converts it to and from
 * degrees; the deep copy keeps the raw step value.
 */
using System;
using TorriBex.Biometric.Templates;

namespace TorriBex.Biometric.ISO19794_2
{
    public class ISOPrintMinutia : PrintMinutia 
    {
        public override double Angle
        {
            get
            {
                // 1.40625 is 360/256, so a stored 64 reads as 90 degrees.
                return this.AngleValue * 1.40625;
            }
            set
            {
                // The cast truncates toward zero: 90 gives 64 and 359 gives 255.
                this.AngleValue = (int)(value * 256d / 360d);
            }
        }
        protected override PrintMinutia DoDeepClone()
        {
            return new ISOPrintMinutia()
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
