using System;
using System.Runtime.InteropServices;

namespace TorriBex.Biometric.Futronic
{
    public class FutronicNative
    {
        /// <summary>
        /// Bit masks that may be combined. TIMESTAMP, THREAD_ID and PROCESS_ID apply only with
        /// TO_FILE.
        /// </summary>
        [Flags]
        public enum LoggingMask : uint
        {
            FTR_LOG_MASK_OFF = 0,
            FTR_LOG_MASK_TO_FILE = 0x00000001,
            FTR_LOG_MASK_TO_AUX = 0x00000002,
            // The following three flags are available only when logging into the file
            FTR_LOG_MASK_TIMESTAMP = 0x00000004,
            FTR_LOG_MASK_THREAD_ID = 0x00000008,
            FTR_LOG_MASK_PROCESS_ID = 0x00000010
        };

        ///
        /// Logging detailes parameter.
        ///
        public enum LoggingLevel : uint
        {
            FTR_LOG_LEVEL_MIN = 0,      //The minimal available logging
            FTR_LOG_LEVEL_OPTIMAL = 1,  //The standard logging
            FTR_LOG_LEVEL_FULL = 2      //The detailed logging
        };

        ///
        /// Scanner Options bit masks
        /// It can be used for ftrScanSetOptions function
        ///
        [Flags]
        public enum ScannerOptions : uint
        {
            /// <summary>
            /// CHECK_FAKE_REPLICA and DETECT_FAKE_FINGER share bit 0x1, so setting either sets
            /// both.
            /// </summary>
            FTR_OPTIONS_CHECK_FAKE_REPLICA = 0x00000001,
            FTR_OPTIONS_DETECT_FAKE_FINGER = 0x00000001, // Obsolete definitions
            FTR_OPTIONS_FAST_FINGER_DETECT_METHOD = 0x00000002, //Turn on fast finger detect method.
            FTR_OPTIONS_RECEIVE_LONG_IMAGE = 0x00000004, //Turn on receiving double height image for fast finger detection method
            FTR_OPTIONS_RECEIVE_FAKE_IMAGE = 0x00000008, //Turn on receiving the processed image
            FTR_OPTIONS_SCALE_IMAGE = 0x00000010, //Perform simple image scaling
            FTR_OPTIONS_IMPROVE_IMAGE = 0x00000020, //Turn on receiving improved image(IMPROVED_IMAGE) for FakeReplica processing
            FTR_OPTIONS_INVERT_IMAGE = 0x00000040, //Invert captured image if this option is on
        }

        //This structure is used to get information about interfaces that supported by client OS.
        public enum FtrScanInterfaceStatus
        {
            Connected = 0,   //Interface was created and is accessible
            Disconnected = 1 //Interface is not accessible
        }

        /// <summary>
        /// Marshalled as a fixed block of MaxInterfaceNumber enum entries; the array must hold
        /// exactly 128 items or marshalling fails.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet=CharSet.Auto)]
        public struct FtrScanInterfacesList
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = MaxInterfaceNumber)]
            public FtrScanInterfaceStatus[] InterfaceStatus;
        };

        public const int MaxInterfaceNumber = 128;

        //  This structure is used to set up parameters for frame capturing functions
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        public struct FtrScanFrameParameters
        {
            public int nContrastOnDose2;
            public int nContrastOnDose4;
            public int nDose;
            public int nBrightnessOnDose1;
            public int nBrightnessOnDose2;
            public int nBrightnessOnDose3;
            public int nBrightnessOnDose4;
            public FtrScanFakeReplicaParameters FakeReplicaParams;
            /// <summary>
            /// The 28 reserved bytes keep the managed layout the same size as the native structure.
            /// The array must be set to 28 bytes before passing.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 28)]
            public byte []Reserved;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        public struct FtrScanFakeReplicaParameters
        {
            public int bCalculated;
            public int nCalculatedSum1;
            public int nCalculatedSumFuzzy;
            public int nCalculatedSumEmpty;
            public int nCalculatedSum2;
            public double dblCalculatedTremor;
            public double dblCalculatedValue;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        public struct FtrScanImageSize
        {
            public int nWidth;
            public int nHeight;
            public int nImageSize;
        }

        // Futronic Return Codes
        internal enum FutronicLibraryReturnCodes : uint
        {
            FTR_ERROR_CANCELED_BY_USER       =  0x000010D2,
            FTR_ERROR_EMPTY_FRAME            =  0x20000001, //Can't obtain a frame from the scanner. This error code can occur if there is no finger on the scanner or finger is applied with insufficient pressure
            FTR_ERROR_MOVABLE_FINGER         =  0x20000002, //The finger was moved while obtaining a frame. This error code can occur if the user moved a finger while obtaining a frame.
        }

        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Ansi)]
        public static extern uint ftrScanGetLastError();

        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr ftrScanOpenDevice();

        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr ftrScanOpenDeviceOnInterface(int nInterface);

        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Auto)]
        public static extern void ftrScanCloseDevice(IntPtr ftrHandle);

        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Auto)]
        public static extern bool ftrScanSetOptions(IntPtr ftrHandle, ScannerOptions dwMask, ScannerOptions dwFlags);

        //BOOL FTRAPI ftrScanGetImageSize(HANDLE ftrHandle, PFTRSCAN_IMAGE_SIZE pImageSize);
        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Auto)]
        public static extern bool ftrScanGetImageSize(IntPtr ftrHandle, ref FtrScanImageSize pImageSize);

        //BOOL FTRAPI ftrScanGetFrame(HANDLE ftrHandle, void *pBuffer, PFTRSCAN_FRAME_PARAMETERS pFrameParameters);
        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern bool ftrScanGetFrame(IntPtr ftrHandle, byte[] pBuffer, IntPtr pFrameParameters);

        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Auto)]
        public static extern bool ftrScanGetImage2(IntPtr ftrHandle, int dose, byte[] pBuffer);

        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Auto)]
        public static extern bool ftrScanIsFingerPresent(IntPtr ftrHandle, IntPtr pFrameParameters);

        //BOOL FTRAPI ftrSetLoggingFacilityLevel(UINT32 mask, UINT32 level, char* file);
        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Ansi)]
        public static extern bool ftrSetLoggingFacilityLevel(LoggingMask mask, LoggingLevel level, Byte[] file);

        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Auto)]
        public static extern bool ftrScanGetInterfaces(ref FtrScanInterfacesList pInterfaceList);

        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Auto)]
        public static extern int ftrGetBaseInterfaceNumber();

        /// <summary>
        /// The caller supplies the buffer; the scanner class uses 8 bytes.
        /// </summary>
        [DllImport("ftrScanAPI.dll", CharSet = CharSet.Auto)]
        public static extern bool ftrScanGetSerialNumber(IntPtr ftrHandle, byte[] pBuffer);

    }
}
