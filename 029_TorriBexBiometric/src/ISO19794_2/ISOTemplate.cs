/*
 * Deep-copies an ISO template. The scalar header fields are copied, the Format and Version arrays
 * are cloned so the copy shares no buffer with the original, and each view is deep-cloned.
 */
using System;
using TorriBex.Biometric.Templates;

namespace TorriBex.Biometric.ISO19794_2
{
    public class ISOTemplate : PrintSetTemplate
    {
        protected override PrintSetTemplate DoDeepClone()
        {
            var r = new ISOTemplate();
            r.CaptureEquipment = this.CaptureEquipment;
            // Format and Version must be set before cloning, since Clone is called on them
            // directly.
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
