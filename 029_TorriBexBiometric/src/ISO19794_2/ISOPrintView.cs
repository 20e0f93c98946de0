/*
 * Gives the ISO print view a deep copy that copies its position, id number, capture type and
 * quality and adds a deep clone of each minutia it holds.
 */
using TorriBex.Biometric.Templates;

namespace TorriBex.Biometric.ISO19794_2
{
    public class ISOPrintView : PrintView
    {
        protected override PrintView DoDeepClone()
        {
            var r = new ISOPrintView();
            r.CaptureType = this.CaptureType;
            r.IdNumber = this.IdNumber;
            r.Position = this.Position;
            r.Quality = this.Quality;
            foreach(var item in this)
                r.Add(item.DeepClone());
            return r;
        }
    }
}
