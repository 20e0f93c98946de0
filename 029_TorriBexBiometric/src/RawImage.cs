/*
 * Holds a raw fingerprint image as its pixel bytes, width, height and resolution, stored exactly
 * as passed to the constructor without validation.
 */
namespace TorriBex.Biometric
{
    public class RawImage
    {
        #region Constructor
        public RawImage(byte[] data, int width, int height, int resolution)
        {
            Data = data;
            Width = width;
            Height = height;
            Resolution = resolution;
        }
        #endregion

        #region Member Variables
        public byte[] Data { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        public int Resolution { get; set; }
        #endregion
    }
}
