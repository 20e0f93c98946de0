/*
 * Drives a USB fingerprint reader through the native bsapi library and converts templates through
 * bclib, both reached by P/Invoke. Acquire either captures on the calling thread or shows a
 * FingerprintCaptureForm whose Load and Redo events start PerformCapture on a worker thread.
 * During a capture, the native Callback turns a reported sample image into a grayscale bitmap on
 * the form. PerformCapture, Stop and Acquire share the connection, templateData and exception
 * fields: the worker stores its result or error there, and Acquire returns or rethrows it once
 * capture ends. MatchTemplates opens its own connection, converts an ANSI template and asks the
 * library to verify it against a second template.
 */
using System;
using System.Threading;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Imaging;
using Evsator.Application.Framework;
using Evsator.PivCheck.Fingerprints;

namespace Evsator.PivCheck.Fingerprints.Plugins
{
    /// <summary>
    /// Holds one library initialization for its lifetime; Dispose ends it only when this instance's
    /// own ABSInitialize call succeeded.
    /// </summary>
    public class AuthenTecCaptureDevice : IFingerprintScannerDevice, IDisposable
    {
        /// <summary>
        /// Null in silent mode; every UI update in PerformCapture and Callback checks it first, so
        /// the same capture code serves both modes.
        /// </summary>
        FingerprintCaptureForm form = null;

        /// <summary>
        /// Zero means no open connection. The capture thread sets it through ABSOpen and resets it
        /// after ABSClose, and Stop reads it from the UI thread to decide whether there is an
        /// operation to cancel.
        /// </summary>
        uint connection = 0;
        byte[] templateData;
        /// <summary>
        /// Set by the capture thread or by Stop; Acquire rethrows it after the capture ends.
        /// </summary>
        Exception exception = null;

        /// <summary>
        /// Cleared only when the library reports it was already initialized, so Dispose leaves
        /// ABSTerminate to whoever did initialize it.
        /// </summary>
        private readonly bool dispose = true;

        /// <summary>
        /// Create the device.
        /// 
        /// Should throw an exception if called when there is a problem with the device.
        /// 
        /// This should reference any native dlls before creating any managed structures
        /// that reference the dlls, otherwise those structures will not work properly.
        /// </summary>
        public AuthenTecCaptureDevice()
        {
            try
            {
                BiometricServicesApi.CheckRetcode(BiometricServicesApi.ABSInitialize(), "ABSInitialize");
            }
            catch (Exception e)
            {
                // CheckRetcode puts the code's enum name into the message, so an
                // already-initialized library yields "Error calling ABSInitialize:
                // ALREADY_INITIALIZED", which is tolerated; any other failure propagates out of
                // the constructor.
                if (e.Message.Contains("ALREADY_INITIALIZED"))
                {
                    this.dispose = false;
                }
                else
                {
                    throw;
                }
            }
        }
        public string Name
        {
            get { return "AuthenTec Capture Plugin"; }
        }

        public byte[] Acquire(FingerTypes[] fingerTypes, bool showUI)
        {
            // Without UI the capture runs synchronously on the calling thread; clearing form keeps
            // PerformCapture from touching a dialog left over from an earlier call.
            if (!showUI)
            {
                this.form = null;
                this.PerformCapture();
            }
            else
            {
                // The form is disposed on return; the field keeps the reference until a silent
                // Acquire clears it.
                using (this.form = new FingerprintCaptureForm(fingerTypes))
                {
                    this.form.CaptureButton.Visible = false;

                    // Closing the dialog mid-capture cancels through Stop; after a successful
                    // capture the connection is already zero, so closing with OK triggers nothing
                    // here.
                    this.form.FormClosed += (i,e) => this.Stop();
                    this.form.RedoButton.Click += (i,e) => this.StartUICapture();
                    // Capture starts only once the form has loaded, so the worker thread's Invoke
                    // calls have a window to marshal to.
                    this.form.Load += (i,e) => this.StartUICapture();

                    // Blocks until the form closes, either by the user or by PerformCapture
                    // closing it after an error or cancellation.
                    this.form.ShowDialog();
                }
            }

            // For example, closing the dialog mid-capture makes Stop store a
            // CaptureCancelledException, ABSCapture returns CANCELED, and that exception is thrown
            // here instead of returning a template.
            if (this.exception != null)
            {
                throw this.exception;
            }

            // Null when no template was captured and no exception was recorded.
            return this.templateData;
        }

        /// <summary>
        /// Disables OK and Redo until a successful capture re-enables them, then runs the blocking
        /// capture on a new thread so the dialog stays responsive.
        /// </summary>
        private void StartUICapture()
        {
                        
            this.form.OkButton.Enabled = false;
            this.form.CloseButton.Enabled = true;
            this.form.RedoButton.Enabled = false;

            new Thread(this.PerformCapture).Start();   
        }

        /// <summary>
        /// Cancels operation 1, the ID PerformCapture gives its only operation, and records a
        /// cancellation for Acquire to throw. If the cancel call fails, CheckRetcode throws first
        /// and no cancellation is recorded.
        /// </summary>
        public void Stop()
        {
            if (this.connection != 0)
            {
                BiometricServicesApi.CheckRetcode(BiometricServicesApi.ABSCancelOperation(this.connection, 1), "ABSCancelOperation");
                this.exception = new CaptureCancelledException("The fingerprint capture operation was cancelled by the operator.");
            }
        }

        public void Dispose()
        {
            
            if(this.dispose){
                BiometricServicesApi.ABSTerminate();
            }
        }

        /// <summary>
        /// Returns true only when ABSVerifyMatch sets result to 1. The enrolled template is
        /// converted from a bare ANSI template into an ABS BIR before matching, while verify is
        /// passed to the library unconverted.
        /// </summary>
        public bool MatchTemplates(byte[] enrolled, byte[] verify)
        {
            var conn = 0u;

            try
            {
                // BCConvertTemplate is called twice: first with a null output buffer so it reports
                // the needed size in size, then with a buffer of that size to receive the
                // converted bytes.
                var size = 0;
                var rc = BiometricConversionLib.BCConvertTemplate(
                    BCTemplateEnvelopeType.NONE, BCTemplateDataType.ANSI, enrolled, (uint) enrolled.Length,
                    BCTemplateEnvelopeType.ABS_BIR, BCTemplateDataType.UPEK_AUTO,
                    null, ref size, null);

                if (rc != BcReturnCode.OK)
                {
                    throw new Exception("Could not get template conversion size: " + rc);
                }

                var converted = new byte[size];
                rc = BiometricConversionLib.BCConvertTemplate(
                    BCTemplateEnvelopeType.NONE, BCTemplateDataType.ANSI, enrolled, (uint) enrolled.Length,
                    BCTemplateEnvelopeType.ABS_BIR, BCTemplateDataType.UPEK_AUTO,
                    converted, ref size, null);

                if (rc != BcReturnCode.OK)
                {
                    throw new Exception("Could not convert template: " + rc);
                }


                // Opened only after conversion succeeds, so a conversion failure leaves no
                // connection to close.
                BiometricServicesApi.CheckRetcode(BiometricServicesApi.ABSOpen("usb", ref conn), "ABSOpen");

                var result = 0;

                BiometricServicesApi.CheckRetcode(
                    BiometricServicesApi.ABSVerifyMatch(
                        conn, 
                        converted, 
                        verify, 
                        ref result, 
                        0), 
                    "ABSVerifyMatch");
                    
                    return result == 1;
            }
            finally
            {
                if (conn != 0)
                {
                    BiometricServicesApi.CheckRetcode(BiometricServicesApi.ABSClose(conn), "ABSClose");
                }
            }
        }


        private void PerformCapture()
        {
            // Cleared first so a Redo starts fresh and Acquire cannot return a template or error
            // from an earlier run.
            this.templateData = null;
            this.exception = null;

            try
            {
                // The handle goes into the field rather than a local so Stop can cancel this
                // capture from the UI thread.
                BiometricServicesApi.CheckRetcode(BiometricServicesApi.ABSOpen("usb", ref this.connection), "ABSOpen");


                // Operation ID 1 is the one Stop passes to ABSCancelOperation; the library reports
                // progress through Callback while ABSCapture blocks.
                var operation = new AbsOperation { Callback = Callback, OperationID = 1 };

                var tmpl = IntPtr.Zero;

                var rc = BiometricServicesApi.ABSCapture(this.connection, ref operation, AbsPurpose.VERIFY, ref tmpl, 0);

                // CANCELED is expected when Stop interrupts the capture, so it is not raised here;
                // Stop has already stored the exception to report.
                if (rc != BsReturnCode.OK && rc != BsReturnCode.CANCELED)
                {
                    throw new Exception("Error calling ABSGrab: " + rc);
                }


                if (rc == BsReturnCode.OK)
                {

                    // The copy starts at the header and spans Header.Length bytes, so templateData
                    // begins with the header bytes; a Length of 600 copies 600 bytes.
                    var bir = (AbsBir)Marshal.PtrToStructure(tmpl, typeof(AbsBir));

                    this.templateData = new byte[bir.Header.Length];
                    Marshal.Copy(tmpl, this.templateData, 0, this.templateData.Length);

                    BiometricServicesApi.ABSFree(tmpl);

                    if (this.form != null)
                    {
                        // Runs on the capture thread, so control changes are marshaled to the UI
                        // thread with Invoke.
                        this.form.Invoke(new ThreadStart(() =>
                        {
                            this.form.RedoButton.Enabled = true;
                            this.form.OkButton.Enabled = true;
                            this.form.OkButton.Focus();
                        }));
                    }
                }
            }
            catch (Exception e)
            {
                this.exception = e;
            }
            finally
            {
                // Closing is attempted after success, failure or cancellation alike; a failing
                // close replaces any earlier exception.
                try
                {
                    if (this.connection != 0)
                    {
                        BiometricServicesApi.CheckRetcode(BiometricServicesApi.ABSClose(connection), "ABSClose");
                        // Reset so a later Stop, such as the one fired when the form closes after
                        // OK, finds nothing to cancel.
                        this.connection = 0;
                    }
                }
                catch (Exception e)
                {
                    this.exception = e;
                }

                // A recorded error or cancellation closes the dialog so ShowDialog returns and
                // Acquire can throw it; after success the form stays open for OK or Redo.
                if (this.exception != null && this.form != null)
                {
                    try
                    {
                        this.form.Invoke(new ThreadStart(() => this.form.Close()));
                    }
                    catch (InvalidOperationException)
                    {
                        // on Windows XP, if the user clicks the Close button, this can throw an exception, but the form is closed
                    }
                }
            }
        }

        /// <summary>
        /// Called by the native library during ABSCapture on the capture thread. Only one message
        /// ID is handled; its success record's sample image, when present, is drawn on the form.
        /// </summary>
        void Callback(ref AbsOperation operation, uint msgID, IntPtr msgData)
        {
            if (msgID == 0x16000000u)
            {
                var pd = (AbsProcessSuccessData)Marshal.PtrToStructure(msgData, typeof(AbsProcessSuccessData));

                if (pd.SampleImage != IntPtr.Zero)
                {
                    var img = (AbsImage)Marshal.PtrToStructure(pd.SampleImage, typeof(AbsImage));

                    var imgData = new byte[img.Width * img.Height];
                    // The pixel bytes start right after the five 32-bit fields of AbsImage (5 * 4
                    // = 20 bytes), one byte per pixel, so a 256x360 image copies 92160 bytes.
                    Marshal.Copy(IntPtr.Add(pd.SampleImage, sizeof(uint) * 5), imgData, 0, imgData.Length);

                    // An 8-bit indexed bitmap with a gray palette lets each sample byte serve
                    // directly as a palette index, so byte 128 shows as RGB 128,128,128.
                    var bmp = new Bitmap((int)img.Width, (int)img.Height, PixelFormat.Format8bppIndexed);
                    // Palette returns a copy, so the edited palette must be assigned back for the
                    // gray entries to take effect.
                    var palette = bmp.Palette;

                    for (var i = 0; i < 256; i++)
                    {
                        palette.Entries[i] = Color.FromArgb(i, i, i);
                    }
                    bmp.Palette = palette;

                    var bmpData = bmp.LockBits(new Rectangle(0, 0, (int)img.Width, (int)img.Height),
                                               ImageLockMode.WriteOnly,
                                               bmp.PixelFormat);

                    Marshal.Copy(imgData, 0, bmpData.Scan0, imgData.Length);

                    bmp.UnlockBits(bmpData);

                    if (this.form != null)
                    {
                        try
                        {
                            this.form.Invoke(new ThreadStart(() => this.form.Picture.Image = bmp));
                        }
                        catch (InvalidOperationException)
                        {
                            // the form may already be closed while the capture is still running
                        }
                    }
                }

            }
        }
    }

    /// <summary>
    /// Internal API library.
    /// </summary>
    static class BiometricServicesApi
    {
        #region Biometric Services API Functions

        /// <summary>
        /// Entry points of the native bsapi library, each returning a BsReturnCode; ABSCapture
        /// hands back a native pointer that is released with ABSFree.
        /// </summary>
        [DllImport("bsapi")]
        internal static extern BsReturnCode ABSInitialize();

        [DllImport("bsapi")]
        internal static extern BsReturnCode ABSTerminate();
        
        [DllImport("bsapi", CharSet=CharSet.Ansi)]
        internal static extern BsReturnCode ABSOpen(string dsn, ref uint connection);

        [DllImport("bsapi")]
        internal static extern BsReturnCode ABSClose(uint connection);

        [DllImport("bsapi")]
        internal static extern BsReturnCode ABSCapture(uint connection, ref AbsOperation operation, AbsPurpose purpose, ref IntPtr template, uint flags);

        [DllImport("bsapi")]
        internal static extern BsReturnCode ABSGrab(uint connection, ref AbsOperation operation, AbsPurpose purpose, ref IntPtr image, uint flags);

        [DllImport("bsapi")]
        internal static extern BsReturnCode ABSGrabImage(uint connection, ref AbsOperation operation, AbsPurpose purpose, ref IntPtr image, uint flags);

        [DllImport("bsapi")]
        internal static extern BsReturnCode ABSFree(IntPtr memblock);

        [DllImport("bsapi")]
        internal static extern BsReturnCode ABSCancelOperation(uint connection, uint operationID);

        [DllImport("bsapi")]
        internal static extern BsReturnCode ABSVerifyMatch(uint connection, byte[] enrolledTemplate, byte[] verificationTemplate, ref int result, uint flags);

        #endregion

        /// <summary>
        /// Turns any non-OK code into an exception naming the call and the code's enum name; the
        /// constructor relies on that name appearing in the text.
        /// </summary>
        internal static void CheckRetcode(BsReturnCode retcode, string src)
        {
            if (retcode != BsReturnCode.OK)
            {
                throw new Exception("Error calling " + src + ": " + retcode);
            }
        }
    }
    /// <summary>
    /// Read from native memory with Marshal.PtrToStructure, so field order and types must match the
    /// native layout; only Header.Length is read.
    /// </summary>
    public struct AbsBir
    {
        public AbsBirHeader Header;
    }
    public struct AbsBirHeader
    {
        public UInt32 Length;
        public byte HeaderVersion;
        public byte Type;
        public UInt16 FormatOwner;
        public UInt16 FormatID;
        public char Quality;
        public byte Purpose;
        public UInt32 FactorsMask;
    }
    /// <summary>
    /// Signature of the native progress callback; PerformCapture passes Callback through
    /// AbsOperation.
    /// </summary>
    public delegate void CaptureCallback(ref AbsOperation operation, uint msgID, IntPtr msgData);
    /// <summary>
    /// Only Width and Height are used, to size the pixel buffer and the bitmap; field order must
    /// match the native header.
    /// </summary>
    public struct AbsImage
    {
        public UInt32 Width;
        public UInt32 Height;
        public UInt32 ColorCount;
        public UInt32 HorizontalDPI;
        public UInt32 VerticalDPI;
    }
    /// <summary>
    /// Passed by reference to ABSCapture; OperationID ties the call to ABSCancelOperation, and the
    /// Callback delegate is marshaled as a native function pointer.
    /// </summary>
    public struct AbsOperation
    {
        public UInt32 OperationID;
        public IntPtr Context;
        public CaptureCallback Callback;
        public Int32 Timeout;
        public UInt32 Flags;
    }
    /// <summary>
    /// Layout of the data behind the message handled in Callback; SampleImage is checked for zero
    /// before use.
    /// </summary>
    public struct AbsProcessSuccessData
    {
        public UInt32 ProcessID;
        public IntPtr SampleImage;
        public IntPtr Template;
    };
    /// <summary>
    /// Values must match the native constants because they cross the boundary as plain integers.
    /// </summary>
    enum AbsPurpose : uint
    {
        UNDEFINED = 0,
        VERIFY = 1,
    ENROLL = 3,
    };
    enum BCTemplateDataType
    {
        NOT_SPECIFIED = -1,
        NONE = 0,
        UPEK_LEGACY = 1,
        UPEK_ALPHA = 2,
        UPEK_BETA = 3,
        UPEK_AUTO = 4,
        ANSI = 5,
        ISO_FMR = 6,
        ISO_FMC_NORMAL = 7,
        ISO_FMC_COMPACT = 8,
    }
    enum BCTemplateEnvelopeType
    {
        NOT_SPECIFIED = -1,
        NONE = 0,
        PT_BIR = 1,
        ABS_BIR = 2,
        BIOAPI_BIR = 3,
    }
    public struct BCTemplateInfo
    {
        public UInt32       Version;

        public UInt32       CapturedCBEFFPid;
        public UInt32       CaptureEquipmentCompliance;
        public UInt32       CaptureEquipmentId;

        public UInt32       ImageWidth;
        public UInt32       ImageHeight;
        public UInt32       ImageHorizontalResolution;
        public UInt32       ImageVerticalResolution;

        public UInt32       FingerPosition;
    }
    /// <summary>
    /// Negative codes are failures; MatchTemplates treats anything other than OK as an error.
    /// </summary>
    enum BcReturnCode
    {
        OK = 0,
        ERROR = -30001,
        MEMORY_ALLOCATION = -30002,
        BAD_PARAMETER = -30003,
        NOT_SUPPORTED = -30005,
        BUFFER_TOO_SMALL = -30006,
        UNKNOWN_ENVELOPE = -30007,
        UNKNOWN_DATA = -30008,
        DECODING_INPUT = -30009,
        DECODING_OUTPUT = -30010,
        BAD_DATA_FORMAT = -30011,
        MISSING_INFORMATION = -30012,
        INTERNAL = -30099,
    }
    static class BiometricConversionLib
    {
        /// <summary>
        /// Passing a null output buffer returns the required size through outputLength, which
        /// MatchTemplates uses before allocating.
        /// </summary>
        [DllImport("bclib")]
        internal static extern BcReturnCode BCConvertTemplate(BCTemplateEnvelopeType inputEnvelopeType, BCTemplateDataType inputDataType, 
            byte[] input, UInt32 inputLength, BCTemplateEnvelopeType outputEnvelopeType, BCTemplateDataType outputDataType, 
            byte[] output, ref int outputLength, byte[] supplementaryInfo);
    }

    enum BsReturnCode
    {
        OK = 0,
        GENERAL_ERROR = -5001,
        INTERNAL_ERROR = -5002,
        ALREADY_INITIALIZED = -5003,
        NOT_INITIALIZED = -5004,
        ALREADY_OPENED = -5005,
        INVALID_PARAMETER = -5006,
        INVALID_HANDLE = -5007,
        NO_SUCH_DEVICE = -5008,
        TIMEOUT = -5009,
        NOT_IMPLEMENTED = -5010,
        NOT_SUPPORTED = -5011,
        CANCELED = -5012,
        NO_SUCH_OPERATION = -5013,
        REMOTE_COMM_ERROR = -5014,
        ACCESS_DENIED = -5015,
        NOT_ENOUGH_PERMANENT_MEMORY = -5016,
    }
}
