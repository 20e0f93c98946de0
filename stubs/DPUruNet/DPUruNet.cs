// Stand-in for the DigitalPersona U.are.U SDK (DPUruNet): only the members that 029's
// UareUFingerprintScanner calls. No fingerprint reader is attached, so GetReaders lists none.
using System;
using System.Collections.Generic;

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
    /// A fingerprint reader. None exists here, so no instance is ever handed out.
    /// </summary>
    public abstract class Reader : IDisposable
    {
        public abstract ReaderStatus Status { get; }
        public abstract ReaderDescription Description { get; }
        public abstract ReaderCapabilities Capabilities { get; }
        public abstract Constants.ResultCode Open(Constants.CapturePriority priority);
        public abstract Constants.ResultCode GetStatus();
        public abstract Constants.ResultCode Calibrate();
        public abstract Constants.ResultCode Reset();
        public abstract Constants.ResultCode StartStreaming();
        public abstract Constants.ResultCode StopStreaming();
        public abstract CaptureResult GetStreamImage(Constants.Formats.Fid format, Constants.CaptureProcessing processing, int resolution);
        public abstract void Dispose();
    }

    /// <summary>
    /// The attached readers: always empty here.
    /// </summary>
    public class ReaderCollection : List<Reader>
    {
        public static ReaderCollection GetReaders()
        {
            return new ReaderCollection();
        }
    }
}
