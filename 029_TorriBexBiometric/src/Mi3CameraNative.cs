/*
 * Wraps the native camera library behind static methods that each take one shared lock before
 * calling into the DLL. Every wrapper except CAM_CameraInit, CAM_CameraExit and
 * IMG_AddBmpHeaderToRGB24 first checks the shared isInit flag and runs CAM_CameraInit if needed,
 * so callers can skip explicit initialization. CAM_CameraInit sets the flag and CAM_CameraExit
 * clears it. The private extern declarations hold the real entry points, and the nested structs
 * and enums mirror the native data layouts and codes.
 */
using System;
using System.Runtime.InteropServices;



namespace TorriBex.Biometric
   {
	public class Mi3CameraNative
	{
		/// <summary>
		/// Single static lock shared by all wrappers, so native camera calls are serialized across
		/// threads and the isInit check and the call that follows it happen as one step.
		/// </summary>
		private static object mi3Locker = new object();
		/// <summary>
		/// Process-wide flag shared by all instances, because the class state and methods are
		/// static. It is set by CAM_CameraInit and cleared by CAM_CameraExit.
		/// </summary>
		private static bool isInit = false;

		/// <summary>
		/// Called directly with no lock and no initialization check, unlike the camera wrappers
		/// below.
		/// </summary>
		[DllImport("ImageProcess.dll", EntryPoint = "IMG_AddBmpHeaderToRGB24")]
		public static extern void IMG_AddBmpHeaderToRGB24(byte[] newBuffer, int newBufferSize, byte[] imageBuffer, int imageBufferSize, int width, int height);

		/// <summary>
		/// Runs when any instance is finalized, yet it shuts down the shared static camera state,
		/// which can affect other users of this class in the process.
		/// </summary>
		~Mi3CameraNative()
		{
			if (isInit)
				 {
				CAM_CameraExit();
				}
		}


		#region C# functions for CameraMgt structure and defines

		/// <summary>
		/// Returns the native init result unchanged, and sets isInit while holding the lock.
		/// </summary>
		public static int CAM_CameraInit()
		{
            int retVal;
			lock (mi3Locker)
				{
                retVal = _CAM_CameraInit();
				isInit = true;
				}
			return retVal;
		}

		public static void CAM_CameraExit()
		{
			lock (mi3Locker)
				{
				_CAM_CameraExit();
				isInit = false;
				}
		}

		/// <summary>
		/// The pattern here repeats in the wrappers below: lock, lazily initialize, then call
		/// native code. CAM_CameraInit takes the same lock again from inside, which works because
		/// C# lock is reentrant on the same thread.
		/// </summary>
		public static void CAM_GetSizeInfo(CameraType cameraType, ref CameraSizeInfo sizeInfo)
		{
			lock (mi3Locker)
				{
				if (!isInit)
				 {
				CAM_CameraInit();
				}
				_CAM_GetSizeInfo(cameraType, ref sizeInfo);
				}
		}

		/// <summary>
		/// The bool result comes straight from the native CAM_OpenCamera. The native side may
		/// update the rectangle, since it is passed by reference.
		/// </summary>
		public static bool CAM_OpenCamera(CameraType cameraType, IntPtr parentWindow, ref RECT cameraPositionInParent, int extendMode)
		{
			bool retVal;
			lock (mi3Locker)
				{
				if (!isInit)
				 {
				CAM_CameraInit();
				}
				retVal = _CAM_OpenCamera(cameraType, parentWindow, ref cameraPositionInParent, extendMode);
				}

			return retVal;
		}

		public static bool CAM_Capture(byte[] imageBuffer, int imageBufferSize)
		{
			bool retVal;
			lock (mi3Locker)
				{
				if (!isInit)
					{
					CAM_CameraInit();
					}
				retVal = _CAM_Capture(imageBuffer, imageBufferSize);
				}
			return retVal;
		}

		public static void CAM_CloseCamera()
		{
			lock (mi3Locker)
				{
				if (!isInit)
				 {
				CAM_CameraInit();
				}
				_CAM_CloseCamera();
				}
		}

		public static bool CAM_CaptureImage(byte[] imageBuffer, int imageBufferSize, CaptureMode mode)
		{
      bool retVal;
			lock (mi3Locker)
				{
				if (!isInit)
					{
					CAM_CameraInit();
					}
				retVal = _CAM_CaptureImage(imageBuffer, imageBufferSize, mode);
				}

			return retVal;
		}

		public static void CAM_DecodeToBmp(byte[] raw, byte[] bmpBuff)
		{
			lock (mi3Locker)
				{
				if (!isInit)
				 {
				CAM_CameraInit();
				}
				_CAM_DecodeToBmp(raw, bmpBuff);
				}
		}

		public static void CAM_SetFacialBacklightMode(bool darkMode)
		{
			lock (mi3Locker)
				{
				if (!isInit)
				 {
				CAM_CameraInit();
				}
				_CAM_SetFacialBacklightMode(darkMode);
				}
		}

		//Finger View
		public delegate int FingerDetectCallback(byte[] image, int size);

		/// <summary>
		/// The pointer is handed to native code as is. Whoever creates it from a
		/// FingerDetectCallback delegate must keep that delegate reachable for as long as native
		/// code may call it.
		/// </summary>
		public static void CAM_SetFingerDetectCallback(IntPtr callback)
		{
			lock (mi3Locker)
				{
				if (!isInit)
				 {
				CAM_CameraInit();
				}
				_CAM_SetFingerDetectCallback(callback);
				}
		}

		/// <summary>
		/// Forwards the finger-callback completion signal to the native side under the lock.
		/// </summary>
		public static void CAM_FingerCallbackDone()
		{
			lock (mi3Locker)
				{
				if (!isInit)
				 {
				CAM_CameraInit();
				}
				_CAM_FingerCallbackDone();
				}
		}
		//End of Finger View

		public delegate int ImageFrameCallback(byte[] image, int size);

		/// <summary>
		/// Follows the same lifetime rule as the finger callback: the delegate behind this pointer
		/// must stay alive while native code can invoke it.
		/// </summary>
		public static void CAM_SetMrzFrameCallback(IntPtr callback)
		{
			lock (mi3Locker)
				{
				if (!isInit)
				 {
				CAM_CameraInit();
				}
				_CAM_SetMrzFrameCallback(callback);
				}
		}

		public static void CAM_SetMrzParam(int value)
		{
			lock (mi3Locker)
				{
				if (!isInit)
				 {
				CAM_CameraInit();
				}
				_CAM_SetMrzParam(value);
				}
		}

		/// <summary>
		/// Gives the native call a 100-byte unmanaged scratch block and frees it before returning,
		/// so native code must not keep the pointer after the call ends.
		/// </summary>
		public static int CAM_CalibrateSensorFP(IntPtr parent, int left, int top, int width, int height)
			{
            IntPtr param;
            int result;
			lock (mi3Locker)
				{
				if (!isInit)
				{
				   CAM_CameraInit();
				}
			     param = Marshal.AllocHGlobal(100);
			     result = _CAM_CalibrateSensorFP(parent, left, top, width, height, param);
			     Marshal.FreeHGlobal(param);
				}
			return result;
		}


		#endregion

		#region P/Invoke to CameraMgt

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_CalibrateSensorFP")]
		private static extern int _CAM_CalibrateSensorFP(IntPtr parent, int left, int top, int width, int height, IntPtr param);

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_OpenCamera")]
		private static extern bool _CAM_OpenCamera(CameraType cameraType, IntPtr parentWindow,
			ref RECT cameraPositionInParent, int extendMode);

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_CameraExit")]
		private static extern void _CAM_CameraExit();

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_GetSizeInfo")]
		private static extern void _CAM_GetSizeInfo(CameraType cameraType, ref CameraSizeInfo sizeInfo);

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_CloseCamera")]
		private static extern void _CAM_CloseCamera();

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_CameraInit")]
		private static extern int _CAM_CameraInit();

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_SetMrzParam")]
		private static extern void _CAM_SetMrzParam(int value);

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_FingerCallbackDone")]
		private static extern void _CAM_FingerCallbackDone();

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_SetFingerDetectCallback")]
		private static extern void _CAM_SetFingerDetectCallback(IntPtr callback);

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_SetMrzFrameCallback")]
		private static extern void _CAM_SetMrzFrameCallback(IntPtr callback);

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_SetFacialBacklightMode")]
		private static extern void _CAM_SetFacialBacklightMode(bool darkMode);

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_DecodeToBmp")]
		private static extern void _CAM_DecodeToBmp(byte[] raw, byte[] bmpBuff);

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_Capture")]
		private static extern bool _CAM_Capture(byte[] imageBuffer, int imageBufferSize);

		[DllImport("CameraMgt.dll", EntryPoint = "CAM_CaptureImage")]
		private static extern bool _CAM_CaptureImage(byte[] imageBuffer, int imageBufferSize, CaptureMode mode);

		#endregion

		#region CameraMgt definitions

		/// <summary>
		/// Sequential layout keeps the field order matching the native struct that CAM_GetSizeInfo
		/// fills in.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct CameraSizeInfo
		{
			public int RawSize;
			public int RawWidth;
			public int RawHeight;
			public int BmpSize;
			public int PreviewWidth;
			public int PreviewHeight;
			}

		/// <summary>
		/// Holds a format in the high byte and a size in the low byte. For example, CM_FORMAT_RGB24
		/// | CM_SIZE_640x480 is 0x0202. Masking with CM_FORMAT_MASK gives 0x0200, and masking with
		/// CM_SIZE_MASK gives 2.
		/// </summary>
		[Flags]
		public enum CaptureMode
			{
			CM_DEFAULT = 0,
			CM_FORMAT_MASK = 0xFF00,
			CM_FORMAT_RAW8 = 0x0100,
			CM_FORMAT_RGB24 = 0x0200,
			CM_SIZE_MASK = 0x00FF,
			CM_SIZE_320x240 = 1,
			CM_SIZE_640x480 = 2,
			CM_SIZE_800x600 = 3,
			CM_SIZE_1024x768 = 4,
			CM_SIZE_1600X1200 = 5,
			CM_SIZE_2048x1536 = 6,
			}

		public enum CameraType
			{
			CAMERA_UNKNOWN = 0,
			CAMERA_FINGER = 1,
			CAMERA_FACIAL = 2,
			CAMERA_IRIS_LEFT = 3,
			CAMERA_IRIS_RIGHT = 4,
			CAMERA_BARCODE = 5,
			CAMERA_PASSPORT = 6,
			}

		/// <summary>
		/// Four ints in left, top, right, bottom order, passed by reference to CAM_OpenCamera.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct RECT
		{
			public int Left;
			public int Top;
			public int Right;
			public int Bottom;
			}

		#endregion
	}
}
