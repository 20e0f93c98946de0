using System;
using System.Runtime.InteropServices;

namespace Evsator.PivCheck.Fingerprints.Plugins
{
    /// <summary>
    /// This class implements the UPEK API interop.
    /// </summary>
    public static class UPEKAPI
    {
        /// <summary>
        /// Also sets the marshalled image buffer size and the size used by SetImage; changing these
        /// changes the layout of every grab.
        /// </summary>
        public const int    XMAX     = 256;     // UPEK sensor width
        public const int    YMAX     = 360;     // UPEK sensor height

        /// <summary>
        /// Must be exactly 16 characters to fill ALGBUFFER.AlgID.
        /// </summary>
        public const string ALGOID   = "ALGORITHM_ID_HEX";
        public const int    MAX_NUM_READERS = 5;

        //STSHAREDAPI int WINAPI STListReaders(READERLISTSTRUCT *rls);
        [DllImport("TCI.dll", CharSet = CharSet.Auto)]
        internal static extern int STListReaders([Out, MarshalAs(UnmanagedType.LPStruct)] READERLISTSTRUCT rls);  
      
        //STSHAREDAPI int WINAPI STSelectReader(int readernum);
        [DllImport("TCI.dll", CharSet = CharSet.Auto)]
        internal static extern int STSelectReader(int readernum);

        //STAPI int WINAPI STSetWindow(int X0, int Y0, int X, int Y, int DeltaX, int DeltaY);
        [DllImport("TCI.dll", CharSet = CharSet.Auto)]
        internal static extern int STSetWindow(int X0, int Y0,
                                int X, int Y, int DeltaX, int DeltaY);

        //STAPI int WINAPI STInitialize(int bfPresent, int bfLeft);
        [DllImport("TCI.dll", CharSet = CharSet.Auto)]
        internal static extern int STInitialize(int hFingerPresent, int hFingerLeft);

        //STAPI int WINAPI STAuthentify( ALGBUFFER* pAlgoInfo, char * pAuthData );
        [DllImport("TCI.dll", CharSet = CharSet.Auto)]
        internal static extern int STAuthentify([In, MarshalAs(UnmanagedType.LPStruct)] ALGBUFFER ab,
                                       char[] Phrase);

        //STAPI int WINAPI STOpen(SENSORINFO *sensor);
        [DllImport("TCI.dll", CharSet = CharSet.Auto)]
        internal static extern int STOpen([Out, MarshalAs(UnmanagedType.LPStruct)] SENSORINFO sensor);
     
        //STAPI int WINAPI STClose(void);
        [DllImport("TCI.dll", CharSet = CharSet.Auto)]
        internal static extern int STClose();

        //STAPI int WINAPI STTerminate(void);
        [DllImport("TCI.dll", CharSet = CharSet.Auto)]
        internal static extern int STTerminate();

        //STAPI int WINAPI STGrabBestSett(IMAGEBUFFER *img, unsigned int imagesize);
        [DllImport("TCI.dll", CharSet = CharSet.Auto)]
        internal static extern int STGrabBestSett([Out, MarshalAs(UnmanagedType.LPStruct)] IMAGEBUFFER imageBuffer, uint bufferSize);

        // STAPI int WINAPI STGrabNFD(IMAGEBUFFER *img, unsigned int imagesize);
        [DllImport("TCI.dll", CharSet = CharSet.Auto)]
        internal static extern int STGrabNFD([Out, MarshalAs(UnmanagedType.LPStruct)] IMAGEBUFFER imageBuffer, uint bufferSize);

        [StructLayout(LayoutKind.Sequential)]
        public class READERLISTSTRUCT
        {
            public int totalReadersFound;
            public int BUSID;
            /// <summary>
            /// Fixed 50-element inline arrays; with CharSet.Auto on Windows each char marshals as
            /// two bytes, which determines the struct layout.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 50)] public char[] ManufactureString;                            //  pointer to character-buffer in MS windows readers list 
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 50)] public char[] DeviceString;                            //  pointer to character-buffer in Linux - device keyword for reader /dev/utsensors<readerid>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 50)] public char[] FriendlyNameString;                         //  pointer to character-buffer in EldoC compatible formatted device-name
        };

        [StructLayout(LayoutKind.Sequential)]
        public class ALGBUFFER
        {
            /// <summary>
            /// Inline array of exactly 16 elements; a shorter array fails marshalling, and a longer
            /// one is rejected by ByValArray.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)] public char[] AlgID;   
        };

        [StructLayout(LayoutKind.Sequential)]
        public class SENSORINFO
        {
            /// <summary>
            /// Sequential layout with default packing puts padding after this byte, so the field
            /// offsets must match the native struct.
            /// </summary>
            public byte SensorVersion;
            public UInt16 ImageWidth;
            public UInt16 ImageHeight;
        };
       
        [StructLayout(LayoutKind.Sequential)]
        public class IMAGEBUFFER
        {
            /// <summary>
            /// Inline 92,160-byte array, so the native side writes the pixels straight into this
            /// managed array.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = XMAX * YMAX)] public byte[] ImageBuffer;
        };
    }
}
