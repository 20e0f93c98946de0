/*
 * Builds a PIV print view from any print view by converting each minutia to a PIV minutia, and
 * gives PIV views a deep copy.
 */
using TorriBex.Biometric.Templates;
using TorriBex.Biometric.ISO19794_2;

namespace TorriBex.Biometric.PIV
{
    public class PivPrintView : PrintView
    {
        public PivPrintView() { }
        internal PivPrintView(PrintView item)
        {
            this.CaptureType = item.CaptureType;
            this.IdNumber = item.IdNumber;
            this.Position = item.Position;
            this.Quality = item.Quality;
            // Each minutia passes through the PivPrintMinutia conversion, so ISO angle steps are
            // rescaled here.
            foreach(var mi in item)
                this.Add(new PivPrintMinutia(mi));
        }
        

        protected override PrintView DoDeepClone()
        {
            // The deep copy copies the view fields and clones each minutia without converting it
            // again.
            var r = new PivPrintView();
            r.CaptureType = this.CaptureType;
            r.IdNumber = this.IdNumber;
            r.Position = this.Position;
            r.Quality = this.Quality;
            foreach (var item in this)
                r.Add(item.DeepClone());
            return r;
        }
    }
}
