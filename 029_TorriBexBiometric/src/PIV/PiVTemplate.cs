/*
 * Holds a fingerprint template in the PIV layout, which adds two 2-byte product id fields to the
 * common template and deep-copies them along with the rest.
 */
using System;
using TorriBex.Biometric.ISO19794_2;
using TorriBex.Biometric.Templates;

namespace TorriBex.Biometric.PIV
{
    public class PiVTemplate : PrintSetTemplate 
    {
        public PiVTemplate()
        {
            // Both ids start as two zero bytes, so serializing writes two bytes for each and
            // cloning never meets a null array.
            CBEFFProductIdOwner = new byte[2];
            CBEFFProductIdType = new byte[2];
        }
        public byte[] CBEFFProductIdOwner { get; set; }
        
        public byte[] CBEFFProductIdType { get; set; }

        protected override PrintSetTemplate DoDeepClone()
        {
            var r = new PiVTemplate();
            r.CaptureEquipment = this.CaptureEquipment;
            // As with Format and Version below, each array is cloned so the copy shares no buffer
            // with the original.
            r.CBEFFProductIdOwner = (byte[])this.CBEFFProductIdOwner.Clone();
            r.CBEFFProductIdType = (byte[])this.CBEFFProductIdType.Clone();
            r.Format = (byte[])this.Format.Clone();
            r.ResolutionX = this.ResolutionX;
            r.ResolutionY = this.ResolutionY;
            r.SizeX = this.SizeX;
            r.SizeY = this.SizeY;
            r.Version = (byte[])this.Version.Clone();
            foreach (var pv in this)
                r.Add(pv.DeepClone());
            return r;
        }
    }
}
