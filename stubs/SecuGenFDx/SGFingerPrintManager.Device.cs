// Stand-in for the SecuGen FDx SDK reader members: an FDU04 "plugged in" while $FINGERPRINT_SCANNER names an image file (binary PGM, 258x336, the FDU04's image); the file is the finger on the sensor.
using System;
using System.IO;
using System.Text;

namespace SecuGen.FDxSDKPro.Windows
{
    public enum SGFPMDeviceName
    {
        DEV_FDU04 = 4,
    }

    public enum SGFPMPortAddr
    {
        USB_AUTO_DETECT = 0x255,
    }

    public class SGFPMDeviceInfoParam
    {
        public int ImageWidth;
        public int ImageHeight;
    }

    public partial class SGFingerPrintManager
    {
        private const int SensorWidth = 258, SensorHeight = 336;

        private bool _open;

        public int Init(SGFPMDeviceName device)
        {
            return (int)SGFPMError.ERROR_NONE;
        }

        public int OpenDevice(int port)
        {
            _open = !string.IsNullOrEmpty(Environment.GetEnvironmentVariable("FINGERPRINT_SCANNER"));
            return _open ? (int)SGFPMError.ERROR_NONE : (int)SGFPMError.ERROR_DEVICE_NOT_FOUND;
        }

        public int CloseDevice()
        {
            _open = false;
            return (int)SGFPMError.ERROR_NONE;
        }

        public int GetDeviceInfo(SGFPMDeviceInfoParam info)
        {
            if (!_open)
                return (int)SGFPMError.ERROR_FUNCTION_FAILED;
            info.ImageWidth = SensorWidth;
            info.ImageHeight = SensorHeight;
            return (int)SGFPMError.ERROR_NONE;
        }

        /// <summary>
        /// Copies the finger's pixels (one byte each, rows top down); no finger gives ERROR_WRONG_IMAGE.
        /// </summary>
        public int GetImage(byte[] buffer)
        {
            if (!_open)
                return (int)SGFPMError.ERROR_FUNCTION_FAILED;
            byte[] file;
            try
            {
                file = File.ReadAllBytes(Environment.GetEnvironmentVariable("FINGERPRINT_SCANNER"));
            }
            catch (IOException)
            {
                return (int)SGFPMError.ERROR_WRONG_IMAGE;
            }
            var header = Encoding.ASCII.GetString(file, 0, Math.Min(file.Length, 32)).Split(new[] { ' ', '\n', '\r', '\t' }, 5, StringSplitOptions.RemoveEmptyEntries);
            int pixels = SensorWidth * SensorHeight;
            if (header.Length < 4 || header[0] != "P5" || header[1] != SensorWidth.ToString() || header[2] != SensorHeight.ToString() || file.Length < pixels || buffer.Length < pixels)
                return (int)SGFPMError.ERROR_WRONG_IMAGE;
            Array.Copy(file, file.Length - pixels, buffer, 0, pixels);
            return (int)SGFPMError.ERROR_NONE;
        }
    }
}
