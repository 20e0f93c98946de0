/*
 * Wraps the native itf32.dll scanner library through P/Invoke. Most native functions are private
 * and reached through public static methods. Those methods pass the returned ItStatus to
 * ItfException.CheckItStatus, so any status other than OK becomes an exception carrying a readable
 * message. A few externs (ItfGetParameter, ItfGetResolution, ItfPIVRemoveRefImage,
 * ItfSetParameter, ItfTune) are public, and their callers get the raw status with no check. The
 * device class calls these methods in this order: Init, SetMode, dimension and compliance queries,
 * StartCapture, repeated CaptureFrame, then StopCapture and Done. Every method that takes a
 * channel passes channel 0.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Text;

namespace Evsator.PivCheck.Fingerprints.Plugins.Identix
{
    public class Itf32
    {
        /// <summary>
        /// lpImage is the start of a pixel buffer the caller owns, such as a locked bitmap's Scan0.
        /// The native side writes the frame into it, so the buffer must be at least as large as the
        /// current image dimensions.
        /// </summary>
        [DllImport( "itf32.dll", CharSet=CharSet.Auto )]
        private static extern ItStatus ItfCaptureFrame(
          short wChannel,
          [Out]IntPtr lpImage,
          ItCaptureFrameOptions wOptions
        );

        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        private static extern ItStatus ItfDone();

        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        private static extern ItStatus ItfGetCaptureEquipmentCompliance(
          out ItOperatingModeCompliance lpCompliance
        );

        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        private static extern ItStatus ItfGetCaptureEquipmentId(
          out short lpCaptureEquipmentId
        );

        /// <summary>
        /// The StringBuilder is marshaled as a writable character buffer. Its capacity, set by the
        /// caller, is the room the native side has to write into.
        /// </summary>
        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        private static extern ItStatus ItfGetDeviceId(
            StringBuilder id
        );

        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        private static extern ItStatus ItfGetImageDimensions(
          out short pwWidth,
          out short pwHeight
        );

        /// <summary>
        /// Public extern, so callers must check the returned status themselves. MinimumExposure and
        /// MaximumExposure can be read here to find the range for Exposure.
        /// </summary>
        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        public static extern ItStatus ItfGetParameter(
          ItParameter nParamId,
          out int lpResult
        );

        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        public static extern ItStatus ItfGetResolution(
          ItResolutionUnits wResolutionUnits,
          out double pdResolution
        );
        
        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        private static extern ItStatus ItfInit();

        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        private static extern ItStatus ItfPIVCalibrate();

        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        public static extern ItStatus ItfPIVRemoveRefImage();
        
        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        private static extern ItStatus ItfSetMode( ItOperatingMode wMode );

        /// <summary>
        /// Public extern with no status check. A failed set is reported only through the returned
        /// ItStatus.
        /// </summary>
        [DllImport( "itf32.dll", CharSet=CharSet.Auto )]
        public static extern ItStatus ItfSetParameter(
          ItParameter nParamId,
          int nValue
        );

        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        private static extern ItStatus ItfStartCapture(
          short wChannel
        );

        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        private static extern ItStatus ItfStopCapture();
        
        [DllImport( "itf32.dll", CharSet = CharSet.Auto )]
        public static extern ItStatus ItfTune(
          short wChannel
        );

        /// <summary>
        /// Returns true only when the status is OK. EmptyFrame returns false without throwing, and
        /// every other status throws. For example, status 11 returns false, while status 1 raises
        /// an ItfException with the capture message.
        /// </summary>
        public static bool CaptureFrame( IntPtr imageScan0, ItCaptureFrameOptions options )
        {
            ItStatus errorCode = ItfCaptureFrame( 0, imageScan0, options );
            // EmptyFrame is excluded here because CheckItStatus would otherwise throw for it like
            // any other non-OK status.
            if ( errorCode != ItStatus.EmptyFrame )
            {
                ItfException.CheckItStatus( "The Identix frame grabber could not capture the fingerprint image.", errorCode );
            }
            return ( errorCode == ItStatus.OK );
        }

        public static void Done()
        {
            ItStatus errorCode = ItfDone();
            ItfException.CheckItStatus( "The Identix frame grabber could not be shut down.", errorCode );
        }

        /// <summary>
        /// The native call fills the byte-sized enum directly. The device class compares the result
        /// with FbiPivCompliance to decide whether live capture may run.
        /// </summary>
        public static ItOperatingModeCompliance GetCaptureEquipmentCompliance()
        {
            ItOperatingModeCompliance equipmentCompliance;
            ItStatus errorCode = ItfGetCaptureEquipmentCompliance( out equipmentCompliance );
            ItfException.CheckItStatus( "The Identix frame grabber was unable to determine the compliance of the capture equipment.", errorCode );
            return equipmentCompliance;
        }

        public static short GetCaptureEquipmentId()
        {
            short equipmentId;
            ItStatus errorCode = ItfGetCaptureEquipmentId( out equipmentId );
            ItfException.CheckItStatus( "The Identix frame grabber was unable to determine the capture equipment ID of the capture equipment.", errorCode );
            return equipmentId;
        }

        /// <summary>
        /// The native side writes the ID into the StringBuilder's buffer, which is given room for
        /// 256 characters.
        /// </summary>
        public static string GetDeviceId()
        {
            StringBuilder id = new StringBuilder( 256 );
            ItStatus errorCode = ItfGetDeviceId( id );
            ItfException.CheckItStatus( "The Identix frame grabber was unable to determine the device ID of the capture equipment.", errorCode );
            return id.ToString();
        }

        /// <summary>
        /// The native side reports width and height as shorts. They widen to int in the returned
        /// Size, which callers use to size an 8-bit bitmap.
        /// </summary>
        public static Size GetImageDimensions()
        {
            short width, height;
            ItStatus errorCode = ItfGetImageDimensions( out width, out height );
            ItfException.CheckItStatus( "The Identix frame grabber was unable to determine the image dimensions of the capture equipment.", errorCode );
            return new Size( width, height );
        }


        /// <summary>
        /// Must succeed before the other calls. The NotInitialized status exists for calls made
        /// without it.
        /// </summary>
        public static void Init()
        {
            ItStatus errorCode = ItfInit();
            ItfException.CheckItStatus( "The Identix frame grabber could not be initialized.", errorCode );
        }

        public static void PivCalibrate()
        {
            ItStatus errorCode = ItfPIVCalibrate();
            ItfException.CheckItStatus( "The Identix frame grabber could not be calibrated for PIV compliance.", errorCode );
        }
        
        /// <summary>
        /// The device class passes ForensicResolution here before it reads the image dimensions, so
        /// the size it gets matches the mode just set.
        /// </summary>
        public static void SetMode( ItOperatingMode mode )
        {
            ItStatus errorCode = ItfSetMode( mode );
            ItfException.CheckItStatus( "The Identix frame grabber could not be set its mode of operation (PIV compliance, for example).", errorCode );
        }

        public static void StartCapture()
        {
            // Starts the preview session on channel 0. The live capture loop calls CaptureFrame
            // repeatedly only after this call.
            ItStatus errorCode = ItfStartCapture( 0 );
            ItfException.CheckItStatus( "The Identix frame grabber could not begin a new live image preview session.", errorCode );
        }

        /// <summary>
        /// Ends the preview session. The device class always calls this just before Done, in
        /// finally blocks, so the session ends even after a failure.
        /// </summary>
        public static void StopCapture()
        {
            ItStatus errorCode = ItfStopCapture();
            ItfException.CheckItStatus( "The Identix frame grabber could not stop the live image preview session.", errorCode );
        }
    }
}
