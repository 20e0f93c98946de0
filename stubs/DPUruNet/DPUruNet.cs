// Stand-in for the DigitalPersona U.are.U SDK (DPUruNet): only the members that 029's
// UareUFingerprintScanner calls. A reader is plugged in while $FINGERPRINT_SCANNER names a file,
// and a finger lies on it while that file holds a binary PGM (P5) image, whose pixels it captures.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace DPUruNet
{
    public static class Constants
    {
        public enum ResultCode { DP_SUCCESS = 0, DP_DEVICE_FAILURE = 0x05BA000C, DP_NO_DATA = 0x05BA0014 }
        public enum CaptureQuality { DP_QUALITY_GOOD = 0, DP_QUALITY_TIMED_OUT, DP_QUALITY_CANCELED, DP_QUALITY_NO_FINGER, DP_QUALITY_FAKE_FINGER }
        public enum CaptureProcessing { DP_IMG_PROC_DEFAULT = 0, DP_IMG_PROC_PIV = 1 }
        public enum CapturePriority { DP_PRIORITY_COOPERATIVE = 2, DP_PRIORITY_EXCLUSIVE = 4 }
        public enum ReaderStatuses { DP_STATUS_READY = 0, DP_STATUS_BUSY, DP_STATUS_NEED_CALIBRATION, DP_STATUS_FAILURE, DP_STATUS_NONE }

        public static class Formats
        {
            public enum Fid { ANSI = 0x001B0401, ISO = 0x01010007 }
        }

        public static class Capture
        {
            public enum FingerState { FALSE = 0, TRUE = 1 }
        }
    }

    public class ReaderStatus
    {
        public Constants.ReaderStatuses Status { get; set; }
        public Constants.Capture.FingerState FingerDetected { get; set; }
    }

    public class ReaderDescription
    {
        public string SerialNumber { get; set; }
    }

    public class ReaderCapabilities
    {
        public bool PIVCompliant { get; set; }
        public bool HasCalibration { get; set; }
        public int[] Resolutions { get; set; }
    }

    public class Fiv
    {
        public int Width { get; set; }
        public int Height { get; set; }
        public byte[] RawImage { get; set; }
    }

    public class Fid
    {
        public int Resolution { get; set; }
        public List<Fiv> Views { get; set; }
    }

    public class CaptureResult
    {
        public Constants.CaptureQuality Quality { get; set; }
        public Fid Data { get; set; }
    }

    /// <summary>
    /// The fingerprint reader: the image file that $FINGERPRINT_SCANNER names is the finger on its sensor.
    /// </summary>
    public class Reader : IDisposable
    {
        const int Resolution = 500;
        readonly string imageFile;
        bool open, streaming;

        internal Reader(string imageFile)
        {
            this.imageFile = imageFile;
            Status = new ReaderStatus { Status = Constants.ReaderStatuses.DP_STATUS_NONE };
            Description = new ReaderDescription { SerialNumber = "Stand-in " + imageFile };
            Capabilities = new ReaderCapabilities { Resolutions = new[] { Resolution } };
        }

        public ReaderStatus Status { get; private set; }
        public ReaderDescription Description { get; private set; }
        public ReaderCapabilities Capabilities { get; private set; }

        public Constants.ResultCode Open(Constants.CapturePriority priority)
        {
            open = true;
            Status.Status = Constants.ReaderStatuses.DP_STATUS_READY;
            return Constants.ResultCode.DP_SUCCESS;
        }

        /// <summary>Refreshes Status: a finger is detected while the file holds an image.</summary>
        public Constants.ResultCode GetStatus()
        {
            if (!open)
                return Constants.ResultCode.DP_DEVICE_FAILURE;
            Status.FingerDetected = ReadImage() != null ? Constants.Capture.FingerState.TRUE : Constants.Capture.FingerState.FALSE;
            return Constants.ResultCode.DP_SUCCESS;
        }

        public Constants.ResultCode Calibrate() { return open ? Constants.ResultCode.DP_SUCCESS : Constants.ResultCode.DP_DEVICE_FAILURE; }
        public Constants.ResultCode Reset() { return Calibrate(); }

        public Constants.ResultCode StartStreaming()
        {
            streaming = open;
            return Calibrate();
        }

        public Constants.ResultCode StopStreaming()
        {
            streaming = false;
            return Calibrate();
        }

        /// <summary>The image on the sensor as one view of 8-bit grey pixels, or no finger.</summary>
        public CaptureResult GetStreamImage(Constants.Formats.Fid format, Constants.CaptureProcessing processing, int resolution)
        {
            Fiv view = streaming ? ReadImage() : null;
            if (view == null)
                return new CaptureResult { Quality = Constants.CaptureQuality.DP_QUALITY_NO_FINGER };
            return new CaptureResult { Quality = Constants.CaptureQuality.DP_QUALITY_GOOD, Data = new Fid { Resolution = resolution, Views = new List<Fiv> { view } } };
        }

        public void Dispose()
        {
            open = streaming = false;
        }

        /// <summary>Reads a binary PGM: "P5", width, height and maximum value, one white space, then the pixels.</summary>
        Fiv ReadImage()
        {
            byte[] file;
            try
            {
                file = File.ReadAllBytes(imageFile);
            }
            catch (IOException)
            {
                return null;
            }
            var fields = new int[3];
            int pos = 2;
            if (file.Length < 2 || file[0] != 'P' || file[1] != '5')
                return null;
            for (int i = 0; i < 3; i++)
            {
                while (pos < file.Length && char.IsWhiteSpace((char)file[pos])) pos++;
                int start = pos;
                while (pos < file.Length && char.IsDigit((char)file[pos])) pos++;
                if (start == pos || !int.TryParse(Encoding.ASCII.GetString(file, start, pos - start), out fields[i]))
                    return null;
            }
            pos++;
            int size = fields[0] * fields[1];
            if (fields[2] > 255 || size <= 0 || file.Length - pos < size)
                return null;
            var pixels = new byte[size];
            Array.Copy(file, pos, pixels, 0, size);
            return new Fiv { Width = fields[0], Height = fields[1], RawImage = pixels };
        }
    }

    /// <summary>
    /// The attached readers: one while $FINGERPRINT_SCANNER names an image file, none otherwise.
    /// </summary>
    public class ReaderCollection : List<Reader>
    {
        public static ReaderCollection GetReaders()
        {
            var readers = new ReaderCollection();
            string imageFile = Environment.GetEnvironmentVariable("FINGERPRINT_SCANNER");
            if (!string.IsNullOrEmpty(imageFile))
                readers.Add(new Reader(imageFile));
            return readers;
        }
    }
}
