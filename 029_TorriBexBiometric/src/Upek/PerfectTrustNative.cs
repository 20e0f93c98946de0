using System;

using System.Runtime.InteropServices;

namespace TorriBex.Biometric.Upek
{
	/// <summary>
	/// P/Invoke wrapper for PerfectTrust API
	/// </summary>
	public class PerfectTrustNative
	{
		/// <summary>
		/// Every import below binds to this file name, so the native library must sit beside the
		/// executable or on the DLL search path. Renaming it changes every binding at once.
		/// </summary>
		private const string PTDLL = "tfm_simple.dll";

		#region Types

		/// <summary>
		/// The values mirror the native status codes and must stay unchanged, because the imports
		/// return them directly as this enum. Zero means success and every failure is negative. A
		/// native code not listed here still comes through as its raw integer, and ToString then
		/// prints the number.
		/// </summary>
		public enum ErrorCode
		{
			PT_STATUS_OK				= 0,
			PT_STATUS_GENERAL_ERROR = -1001,				/* Somthing (do not know what) went wrong.                       */
			PT_STATUS_API_NOT_INIT = -1002,				/* API is not initialized (PTInitialize function was not called).*/
			PT_STATUS_API_ALREADY_INITIALIZED = -1003,		/* PTInitialize function was called already.                     */
			PT_STATUS_INVALID_PARAMETER = -1004,			/* Invalid parameter in fuction call.                            */
			PT_STATUS_INVALID_HANDLE = -1005,				/* Handle of SensorDevice doesn't correspond to opened device.   */
			PT_STATUS_NOT_ENOUGH_MEMORY = -1006,			/* API have no enough memory to store requested objects.         */
			PT_STATUS_MALLOC_FAILED = -1007,				/* malloc function failed.                                       */
			PT_STATUS_DATA_TOO_LARGE = -1008,				/* Not enough space to hold all requested data.                  */
			PT_STATUS_NOT_ENOUGH_PERMANENT_MEMORY = -1009,	/* Not enough permanent memory.                                  */
			PT_STATUS_MORE_DATA = -1010,					/* More data arrived that we expected                            */
			/// <summary>
			/// The numbering skips from -1010 to -1033, and later -1047 and -1048 are absent too.
			/// Do not fill these gaps with new members, because a new value could collide with a
			/// code the native library may return.
			/// </summary>
			PT_STATUS_FUNCTION_FAILED = -1033,				/* Something went wrong in app callback                          */
			PT_STATUS_INVALID_INPUT_BIR_FORM = -1036,		/* Invalid input biometric form.                                 */
			PT_STATUS_WRONG_RESPONSE = -1037,				/* Wrong response from device.                                   */
			PT_STATUS_NOT_ENOUGH_TFM_MEMORY = -1038,		/* Not enough memory on the device                               */
			PT_STATUS_ALREADY_OPENED = -1039,				/* The device is already opened.                                 */
			PT_STATUS_CANNOT_CONNECT = -1040,				/* Cannot connect to the device.                                 */
			PT_STATUS_TIMEOUT = -1041,						/* The desired operation timed out.                              */
			PT_STATUS_BAD_BIO_TEMPLATE = -1042,				/* Wrong biometric template.                                     */
			PT_STATUS_SLOT_NOT_FOUND = -1043,				/* Requested template in TFM memory not found                    */
			PT_STATUS_ANTISPOOFING_EXPORT = -1044,			/* Antispoofing data export failed.                              */
			PT_STATUS_ANTISPOOFING_IMPORT = -1045,			/* Antispoofing data import failed.                              */
			PT_STATUS_ACCESS_DENIED = -1046,				/* Thrown when we do not have appropriate access rights.         */
			/// <summary>
			/// This one is reported when the user is unknown or the store is empty. Callers should
			/// treat it as "no match possible" rather than as a device fault.
			/// </summary>
			PT_STATUS_NO_TEMPLATE = -1049,					/* Username passed into PTVerify or PTIdentify could not be      */
															/* found in the database, or the database is empty.              */
			PT_STATUS_BIOMETRIC_TIMEOUT = -1050,			/* GUI callback user has specified and is returning PT_GUI_STATE_ABORT*/
			/// <summary>
			/// Enrollment can fail at two points. This code is returned when merging the captures
			/// fails, and -1053 when the template was built but the check that follows fails.
			/// </summary>
			PT_STATUS_CONSOLIDATION_FAILED = -1051,			/* PTEnroll failed to create template from 2 captured images */
			PT_STATUS_BIO_OPERATION_CANCELED = -1052,		/* Biometric operation has been canceled                         */
			PT_STATUS_AUTHENTIFICATION_FAILED = -1053,		/* PTEnroll succeeded but biometric authentification after that failed.*/
			PT_STATUS_UNKNOWN_COMMAND = -1054,				/* Code was written incorrectly.                                 */
			PT_STATUS_GOING_TO_SLEEP = -1055,				/* Sensor is going into powersave mode.                          */
			PT_STATUS_NOT_IMPLEMENTED = -1056,				/* Some functionality has not yet been implemented.              */
			PT_STATUS_COMM_ERROR = -1057,					/* Communication failed.                                         */
			PT_STATUS_SESSION_TERMINATED = -1058,			/* Session is not active.                                        */
			PT_STATUS_TOUCH_CHIP_ERROR = -1059,				/* Some problem with TC firmware, try to reset power.            */
			PT_STATUS_I2C_EEPROM_ERROR = -1060,				/* Secondary EEPROM error.                                       */
			PT_STATUS_INVALID_PURPOSE = -1061,				/* Unknown purpose in any call.                                  */
			PT_STATUS_SWIPE_TOO_BAD = -1062,				/* Very bad swipe.                                               */
			PT_STATUS_NOT_SUPPORTED = -1063,				/* Seldom used command has not yet been implemented or           */
															/* implemented code is not compiled in library.                  */
			PT_STATUS_CALIBRATION_FAILED = -1064,			/* Calibration failed.                                           */
			/// <summary>
			/// Several comments in this block repeat or do not match their names, such as -1066 and
			/// -1060 sharing a text. Go by the constant name when mapping codes to user messages.
			/// </summary>
			PT_STATUS_ANTISPOOFING_NOT_CAPTURED = -1065,	/* Can not compute antispoofing because sample grab failed       */
			PT_STATUS_LATCHUP_DETECTED = -1066,				/* Secondary EEPROM error.                                       */
			PT_STATUS_DIAGNOSTICS_FAILED = -1067,			/* Chip or sensor test failed.                                   */
			PT_STATUS_SAME_VERSION = -1068,					/* New binary file is the same as in chip.                       */
			PT_STATUS_NO_SENSOR = -1069,					/* Fudaciary sensor problem, try to reset power.                 */
			PT_STATUS_SENSOR_OUT_OF_LIMITS = -1070,			/* Socket does not lead to a sensor.                             */
			PT_STATUS_TOO_MANY_BAD_LINES = -1071,			/* Drivers are too short.                                        */
			PT_STATUS_SENSOR_NOT_REPAIRABLE = -1072,		/* Contact failure.                                              */
			PT_STATUS_GAIN_OFFSET = -1073,					/* Sensor calibration failed, try to reset power.				*/
			PT_STATUS_POWER_SHUTOFF = -1074,				/* Skipper turns power off because of power surge problem.		*/
			PT_STATUS_OLD_VERSION = -1075,					/* New binary file is older then one in chip.                    */
			PT_STATUS_SUSPEND = -1076,						/* Device in low power mode, wait for session suspend to give up the device(PTSetup).*/
			PT_STATUS_DEVICE_NOT_FOUND = -1077,				/* There is no device to connect.                                */
			PT_STATUS_DEVICE_SICK = -1078,					/* Device micro controller reports an error.                     */
			PT_STATUS_UNSUPPORTED_SPEED = -1079,			/* But this value is not used anymore.                           */
			PT_STATUS_SENSOR_NOT_CALIBRATED = -1080,		/* Reserved but currently not used                               */
			PT_STATUS_SAFE_MODE = -1081,					/* Only safe functions are possible, SW does not work correctly  */
			PT_STATUS_SENSOR_HW_ERROR = -1082,				/* also Faceted HW error                                         */
			PT_STATUS_SESSION_NOT_AUTHENTICATED = -1083,	/* Session has to authenticated to perform a request was sent            */
			PT_STATUS_SECURE_CHANNEL_ALREADY_ESTABLISHED = -1084, /* The caller requested to open secure channel that was already established       */
			PT_STATUS_OTP_SEQUENCE_NUMBER_OVERFLOW = -1085,	/* OTP sequence number rollover ~065536 uses                                     */
			PT_STATUS_NVM_ERROR = -1086,					/* NVM general error                                                             */
			PT_STATUS_NVM_CANNOT_WRITE = -1087,				/* NVM cannot write to file                                                      */
			PT_STATUS_NVM_CANNOT_READ = -1088,				/* NVM cannot read from file                                                     */
			PT_STATUS_NVM_INVALID_FILE_ID = -1089,			/* NVM invalid file identifier                                                   */
			PT_STATUS_CRYPTO_ERROR = -1090,					/* Cryptography general error                                                    */
			PT_STATUS_CRYPTO_MECHANISM_NOT_SUPPORTED = -1091,/* Cryptography mechanism is not supported on device                              */
			PT_STATUS_CRYPTO_PADDING_ERROR = -1092,			/* Cryptography padding error                                                    */
			PT_STATUS_CRYPTO_KEY_TOO_LONG = -1093,			/* Cryptography Key is too long                                                  */
			PT_STATUS_CRYPTO_SYM_BAD_KEY = -1094,			/* Cryptography Bad key for symmetric operations                                 */
			PT_STATUS_HW_RNG_INIT_ERROR = -1095,			/* True random number generator initialization error                              */
			PT_STATUS_EX_ACCESS_VIOLATION = -1096,			/* Exception - system reports access violation                                   */
			PT_STATUS_WRONG_FINGER_DATA_ACCESS_RIGHTS = -1097,/* Not enough device rights to work with finger data                           */
			PT_STATUS_NO_LAST_MATCH_DATA = -1098,			/* There is no last match data on the device                                     */
			PT_STATUS_NO_DATA = -1099,						/* There is no data on the device                                                */
			PT_STATUS_CRYPTO_RSA_KEY_CHECK = -1100,			/* RSA key check failed - registration failed to complete                        */
			PT_STATUS_CRYPTO_RSA_BAD_PUBLIC_KEY = -1101,	/* RSA key format not supported by DE                                            */
			PT_STATUS_NVM_INVALID_FORMAT = -1102,			/* NVM file content formatting error                                             */
			PT_STATUS_NVM_UNSUPPORTED_VERSION = -1103,		/* NVM format version is not supported                                           */
			PT_STATUS_JAVA_CB_REMOTE = -1104,				/* Java callback specific error - can not setup remote station                   */
			PT_STATUS_JAVA_CB_ERROR = -1105,				/* Java callback specific error - JNI call problem                               */
			PT_STATUS_DEVICE_NOT_GRANTED = -1106,			/* all AC connect handler verification errors/exceptions                         */
			PT_STATUS_ENDIAN_ERROR = -1107,					/* Failed to convert endian                                                      */
			PT_STATUS_KEYEX_KEY_NOT_SET = -1108,			/* Key exchange key not set                                                      */
			PT_STATUS_SIGN_KEY_NOT_SET = -1109,				/* Signature key not set                                                         */
			PT_STATUS_INVALID_OTP_SEED = -1110,				/* Invalid OTP seed used. New authentication is required to resynch             */
			PT_STATUS_OPERATION_CANCELED = -1111,			/* Operation is cancelled                                                        */
			PT_STATUS_VCH_LOST = -1112,						/* Connection to VM echo host is lost                                            */
			PT_STATUS_SONLY_ALREADY_OPENED = -1113,			/* Device already opened by session-only object                                  */
			PT_STATUS_SECCHAN_KEY_NOT_SET = -1114,			/* Secure channel key is not set                                                 */
			PT_STATUS_TCS_OVERCURRENT = -1115,				/* Touch chip sensor overcurrent error                                           */
			PT_STATUS_CANCEL_IGNORED = -1116,				/* Forced last grab cancellation has been ignored due to sensor limitations      */
			PT_STATUS_SENSOR_BUS_CONGESTION = -1117,		/* Cancellation failed due to sensor bus congestion                              */
			PT_STATUS_EMULATED_NVM_INVALID_FORMAT = -1118,	/* Emulated NVM format is invalid                                                */
			PT_STATUS_VCH_ERROR = -1119,					/* Generic VM Communication error                                                */
			PT_STATUS_VCH_INVALID_IMPLEMENTATION = -1120,	/* VCH implementation does not meet requirements                                 */
			PT_STATUS_VCH_ALREADY_REGISTERED = -1121,		/* VCH proto already registered                                                  */
			PT_STATUS_VCH_NOT_REGISTERED = -1122,			/* Function called by VM-enabled component is not registered                     */
			PT_STATUS_VCH_MISSING_DEPENDENCIES = -1123,		/* Required proto is not supported by VM service host                            */
			PT_STATUS_VCH_COMM_ERROR = -1124,				/* Communication error occurred in process of forwarding VM requests.            */
			PT_STATUS_VCH_TIMEOUT = -1125,					/* Device not present on requested variant                                       */
			PT_STATUS_VCH_INVALID_HANDLE = -1126,			/* Invalid variant handle                                                        */
			PT_STATUS_VCH_JOB_ABORTED = -1127,				/* Call has been aborted due to an abort callback call (on client PC)            */
			PT_STATUS_VCH_INVALID_PROTOCOL = -1128,			/* Invalid data received from remote host.                                       */
			PT_STATUS_VCH_CHANNEL_NOT_AVAILABLE = -1129,	/* Cannot create VCH, DCI is already opened.                                     */
			PT_STATUS_OS_ACCESS_DENIED = -1130,				/* Cannot create VCH communication channel since connection belongs to another process*/
			PT_STATUS_AS_OFFSET_OUT_OF_RANGE = -1131,		/* Offset out of range during antispoofing offset determination                  */
			PT_STATUS_AS_BG_OUT_OF_RANGE = -1132,			/* Bg out of range in changed sensor environment RF vs driven finger             */

			// Smart card return codes
			PT_STATUS_SC_ERROR = -3100,						/* General error while trying to communicate with secure device                                         */
			PT_STATUS_SC_NOT_SUPPORTED = -3101,				/* The device is not supported                                                                          */
			PT_STATUS_SC_COMM_FAIL = -3102,					/* General communication error while trying to communicate with the device                              */
			PT_STATUS_SC_BAD_PARAM = -3103,					/* PT session is not uses secure chip secure channel                                                    */
			PT_STATUS_SC_NO_CARD = -3104,					/* The secure chip is not available                                       */
		}

		/// <summary>
		/// The low bit is a separate option, and bits 1 to 7 (mask 0xFE) hold one purpose value,
		/// not independent flags. For example, LONG_TOUCH (6) equals LIFT | QUALITY_TOUCH, so set
		/// at most one purpose and test purposes with (flags &amp; PT_DETECT_PURPOSE_MASK) ==
		/// value.
		/// </summary>
		[Flags]
		public enum DetectFingerFlags : uint
		{
			PT_DETECT_GUI = 0x00000001, /* Generate callbacks for GUI with huge fingers as a result                         */
			PT_DETECT_PURPOSE_MASK = 0x000000FE, /* determine desired purpose                                                    */
			/// <summary>
			/// Because this is zero, a HasFlag check for it is always true. Compare the masked
			/// purpose to zero instead.
			/// </summary>
			PT_DETECT_PURPOSE_TOUCH = 0,          /* Control simple touch condition                                               */
			PT_DETECT_PURPOSE_LIFT = 0x00000002, /* Control lift condition                                                        */
			PT_DETECT_PURPOSE_QUALITY_TOUCH = 0x00000004, /* Control touch condition with image quality checking                          */
			PT_DETECT_PURPOSE_LONG_TOUCH = 0x00000006, /* Tests going to grab that needs longer touch condition; it is used too in 1:N */
			PT_DETECT_PURPOSE_SWIPE = 0x00000008, /* not used, test for swipe start                                               */
			PT_DETECT_PURPOSE_GRAB = 0x0000000A, /* Grab/verify, i.e. grab when quality_touch is satisfied also (not used)       */
			/// <summary>
			/// These two are result values that share bits with LIFT and QUALITY_TOUCH, so the same
			/// number means different things depending on whether it is sent or returned.
			/// </summary>
			PT_DETECT_NO_FINGER = 0x00000002, /* returned when no finger on the sensor                                            */
			PT_DETECT_ACCEPTABLE = 0x00000004, /* returned when commpression assessment found image acceptable if it is performed */
		}

		/// <summary>
		/// This is passed to PTGrab as a plain byte. Several names are aliases for one value, for
		/// example 2, 3 and 4 each have two names, so Enum.GetName or ToString may return either
		/// alias.
		/// </summary>
		public enum GrabType : byte
		{
			PT_GRAB_TYPE_UPPER_HALF = 0,
			PT_GRAB_TYPE_BOTTOM_HALF = 1,
			PT_GRAB_TYPE_THREE_QUARTERS_SUBSAMPLE = 2,
			PT_GRAB_TYPE_381_381_8 = 2,
			PT_GRAB_TYPE_ONE_HALF_SUBSAMPLE = 3,
			PT_GRAB_TYPE_254_254_8 = 3,
			PT_GRAB_TYPE_THREE_QUARTERS_SUBSAMPLE_BINARIZED = 4,
			PT_GRAB_TYPE_381_381_8_BINARIZED = 4,
			PT_GRAB_TYPE_508_254_8 = 5,
			PT_GRAB_TYPE_508_508_4 = 6,
			PT_GRAB_TYPE_381_381_4 = 7,
			PT_GRAB_TYPE_508_254_4 = 8,
			PT_GRAB_TYPE_254_254_4 = 9,
			PT_GRAB_TYPE_508_508_8_WIDTH208 = 10,
			PT_GRAB_TYPE_508_508_8_COMPRESS1 = 11,
			PT_GRAB_TYPE_508_508_4_SCAN4 = 12,
			PT_GRAB_TYPE_381_381_8_FAST = 13,
			PT_GRAB_TYPE_508_254_4_SCAN4 = 14,
			PT_GRAB_TYPE_254_254_4_SCAN4 = 15,
			PT_GRAB_TYPE_381_381_4_FAST = 16,
			PT_GRAB_TYPE_381_381_8_BINARIZED_FAST = 17,
			PT_GRAB_TYPE_508_508_8_COMPRESS2 = 18,
			PT_GRAB_TYPE_381_381_8_SCAN381 = 19,
			PT_GRAB_TYPE_381_381_4_SCAN381 = 20,
			PT_GRAB_TYPE_381_381_8_BINARIZED_SCAN381 = 21,
			PT_GRAB_TYPE_381_381_8_LP = 22,
			PT_GRAB_TYPE_381_381_4_LP = 23,
			PT_GRAB_TYPE_381_381_8_BINARIZED_LP = 24,
			PT_GRAB_TYPE_381_381_8_VLP = 25,
			PT_GRAB_TYPE_381_381_4_VLP = 26,
			PT_GRAB_TYPE_381_381_8_BINARIZED_VLP = 27,
			PT_GRAB_TYPE_381_381_8_SCAN381_381_4 = 28,
			PT_GRAB_TYPE_381_381_4_SCAN381_381_4 = 29,
			PT_GRAB_TYPE_381_381_8_BINARIZED_SCAN381_381_4 = 30,
			PT_GRAB_TYPE_381_381_8_SCAN381_254_4 = 31,
			PT_GRAB_TYPE_381_381_4_SCAN381_254_4 = 32,
			PT_GRAB_TYPE_381_381_8_BINARIZED_SCAN381_254_4 = 33,
			PT_GRAB_TYPE_508_508_8_SCAN508_508_8 = 34,
			PT_GRAB_TYPE_508_508_4_SCAN508_508_8 = 35,
			PT_GRAB_TYPE_508_508_8_BINARIZED_SCAN508_508_8 = 36,
			PT_GRAB_TYPE_508_508_8_SCAN4 = 37,
			PT_GRAB_TYPE_508_508_8_BINARIZED_SCAN4 = 38,
			PT_GRAB_TYPE_508_508_8_COMPRESS3 = 39, /* AWD code */
			PT_GRAB_TYPE_508_254_8_LP = 40,
			PT_GRAB_TYPE_508_254_4_LP = 41,
			PT_GRAB_TYPE_381_381_8_FAST_LP = 42,
			PT_GRAB_TYPE_381_381_4_FAST_LP = 43,
			PT_GRAB_TYPE_381_381_8_BINARIZED_FAST_LP = 44,
			PT_GRAB_TYPE_381_381_8_COMPRESS4 = 45,
			PT_GRAB_TYPE_381_381_8_SCAN254_381_8 = 46,
			PT_GRAB_TYPE_381_381_8_BINARIZED_SCAN254_381_8 = 47,
			/// <summary>
			/// 255 is outside the numbered sequence and is kept apart from the resolution-based
			/// types.
			/// </summary>
			PT_GRAB_TYPE_IMGFORMAT = 255
		}

		/// <summary>
		/// The field order and widths must match the native info struct exactly. Sequential layout
		/// packs the two ushort fields into one 4-byte slot, so reordering or widening a field
		/// shifts every later offset.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct PTInfoStruct
		{
			public uint FwVersion;
			public uint FwMinNextVersion;
			public uint FwVariant;
			public uint FwFunctionality;
			public uint FwConfig;
			public uint Id;
			public uint AuthentifyId;
			public uint Usage;
			public uint SensorType;
			public ushort ImageWidth;
			public ushort ImageHeight;
			public uint MaxGrabWindow;
			public uint CompanionVendorCode;
		}

		/// <summary>
		/// The low bits describe capabilities and the upper bits describe the transport interface.
		/// More than one bit can be set at once, so test them with masks.
		/// </summary>
		[Flags]
		public enum FunctionalityFlags : uint
		{
			PT_FWFUNC_STANDARD = 0x00000001,  /* Device is standard PerfectTrust sensor.*/
			PT_FWFUNC_EXTEEPROM = 0x00000002,  /* Device has secondary external EEPROM.*/
			PT_FWFUNC_ANTISPOOF = 0x00000004,  /* Device supports antispoofing.        */
			PT_FWFUNC_STRIP = 0x00000008,  /* Device has stripped functionality.   */
			PT_FWFUNC_SC = 0x00000010,  /* Device has smart card                */
			PT_FWFUNC_FINGER_DETECT = 0x00000020,  /* Device has sofwarev finger detect    */
			PT_FWFUNC_TURBOMODE = 0x00000040,  /* Device is turned on
												turbo mode if device capable */
			PT_FWFUNC_SECCHAN_V2 = 0x00000080,  /* Device cotains old type secure
													channel implementation             */
			PT_FWFUNC_SECCHAN_V3 = 0x00000100,  /* Device cotains new type secure
													channel implementation.
													Used for booster support           */

			PT_FWFUNC_SIO = 0x00010000,  /* Device uses UART interface           */
			/// <summary>
			/// Bit 31 does not fit in int, which is why the enum is based on uint.
			/// </summary>
			PT_FWFUNC_USB = 0x00020000,  /* Device uses USB interface            */
			PT_FWFUNC_SPI = 0x00040000,  /* Device uses SPI interface            */
			PT_FWFUNC_HECI = 0x00080000,  /* Device uses Intel HECI interface     */
			PT_FWFUNC_ME = 0x40000000,  /* Device is running on ME              */
			PT_FWFUNC_SONLY = 0x80000000,  /* Device is open as session only client*/
		}

		///<summary>
		///Callback GUI state notification 
		///PTS_GUI_FINGER_TOO_HIGH
		///PTS_GUI_FINGER_TOO_LOW
		///PTS_GUI_FINGER_TOO_LEFT
		///PTS_GUI_FINGER_DETACHED
		///PTS_GUI_FINGER_TOO_RIGHT
		///PTS_GUI_SCARCE_SWIPE
		///PTS_GUI_ENROLL_FIRST_CAPTURE
		///PTS_GUI_ENROLL_SECOND_CAPTURE
		///PTS_GUI_ENROLL_THIRD_CAPTURE
		///PTS_GUI_ENROLL_FOURTH_CAPTURE
		///PTS_GUI_ENROLL_FIFTH_CAPTURE
		///PTS_GUI_ENROLL_SCORE_TOO_LOW
		///PTS_GUI_SWIPE_TOO_SHORT
		///PTS_GUI_SWIPE_TOO_FAST
		///PTS_GUI_SWIPE_TOO_SKEWED
		///PTS_GUI_SEND_DATA
		///PTS_GUI_FREE_DATA
		///PTS_GUI_IDENTIFY_START
		///PTS_GUI_IDENTIFY_JUST_CAPTURED
		///PTS_GUI_FINGER_ASLEEP
		///PTS_GUI_SWIPE_OK
		///PTS_GUI_NO_MATCH
		///PTS_GUI_MATCH_FOUND
		///PTS_GUI_LIBRARY_BUSY
		///PTS_GUI_FINGER_TOUCHES
		///PTS_GUI_FINGER_EXPECTED
		///PTS_GUI_SENSOR_CALBRATION_POINTING
		///PTS_GUI_SENSOR_CALBRATION_DEFECTS
		///PTS_GUI_SWIPE_LP_ACQUIRED
		///PTS_GUI_SWIPE_VLP_ACQUIRED
		///PTS_GUI_SCARCE_LP_SWIPE
		///PTS_GUI_SCARCE_VLP_SWIPE
		///PTS_GUI_FINGER_TOUCHES_BAD_ENV
		///PTS_GUI_SOCKET_ANTISPOOF_PROBLEM
		/// </summary>
		public delegate ErrorCode GuiStateCallback(
			nint context,
			uint state,
			ref byte response,
			uint message,
			byte progress,
			nint sampleBuffer,
			nint data);

		/// <summary>
		/// PTInitializeEx flags.
		/// </summary>
		[Flags]
		public enum InitializeFlags : uint
		{
			/// <summary>
			/// Disables messaging between multiple aplications using the library, which influences devices running in shared mode.
			/// </summary>
			PT_INITEX_FLAG_NO_MSG_MONITOR = 0x00000001,

			/// <summary>
			/// Disables support for the VM client/server communication (all functions return PT_STATUS_NOT_SUPPORTED).
			/// Apart from that, no other code is related to that library feature.
			/// </summary>
			PT_INITEX_FLAG_NO_VCH = 0x00000002,
		}

		#endregion

		#region Methods

		/// <summary>
		/// Initialize is paired with PTTerminate. A second call without terminating returns
		/// PT_STATUS_API_ALREADY_INITIALIZED, and other calls made before initializing return
		/// PT_STATUS_API_NOT_INIT.
		/// </summary>
		[DllImport(PTDLL, EntryPoint = "PTInitialize")]
		public static extern ErrorCode PTInitialize(nint memoryFunctions);

		/// <summary>
		/// This is the same as PTInitialize, but the flags can turn off cross-process messaging or
		/// VM channel support.
		/// </summary>
		[DllImport(PTDLL, EntryPoint = "PTInitializeEx")]
		public static extern ErrorCode PTInitializeEx(nint memoryFunctions, InitializeFlags flags);

		[DllImport(PTDLL, EntryPoint = "PTTerminate")]
		public static extern ErrorCode PTTerminate();

		/// <summary>
		/// The device string is passed as raw bytes, so the caller does the encoding and any
		/// terminating zero. On success the handle is written through the ref.
		/// </summary>
		[DllImport(PTDLL, EntryPoint = "PTOpen")]
		public static extern ErrorCode PTOpen(byte[] dsn, ref uint handle);

		/// <summary>
		/// Only handles that PTOpen returned are valid here. A stale handle gives
		/// PT_STATUS_INVALID_HANDLE.
		/// </summary>
		[DllImport(PTDLL, EntryPoint = "PTClose")]
		public static extern ErrorCode PTClose(uint handle);

		/// <summary>
		/// info receives a pointer to native memory, not a struct. Read it with
		/// Marshal.PtrToStructure into PTInfoStruct.
		/// </summary>
		[DllImport(PTDLL, EntryPoint = "PTInfo")]
		public static extern ErrorCode PTInfo(uint handle, ref nint info);

		/// <summary>
		/// The image comes back as a native pointer through the ref. It is returned as memory from
		/// the library, so release it with PTFree once it has been copied.
		/// </summary>
		[DllImport(PTDLL, EntryPoint = "PTGrab")]
		public static extern ErrorCode PTGrab(
			uint handle,
			byte type,
			int timeout,
			[MarshalAs(UnmanagedType.Bool)] bool waitForFinger,
			ref nint image,
			nint signData,
			nint signature);

		/// <summary>
		/// This adds a sleep phase before the grab. The wake-up cause and the grab message are
		/// written through the refs.
		/// </summary>
		[DllImport(PTDLL, EntryPoint = "PTSleepThenGrab")]
		public static extern ErrorCode PTSleepThenGrab(
			uint handle,
			nint callback,
			nint context,
			byte type,
			int timeout,
			[MarshalAs(UnmanagedType.Bool)] bool waitForFinger,
			ref uint wakeupCause,
			ref uint grabMessage,
			ref nint image,
			nint signData,
			nint signature);

		/// <summary>
		/// Flags combine at most one purpose value with PT_DETECT_GUI. See DetectFingerFlags.
		/// </summary>
		[DllImport(PTDLL, EntryPoint = "PTDetectFingerEx")]
		public static extern ErrorCode PTDetectFingerEx(
			uint handle,
			int timeout,
			DetectFingerFlags flags);

		/// <summary>
		/// Use this for buffers that the library itself allocated. Calling it with other memory
		/// goes through the native allocator.
		/// </summary>
		[DllImport(PTDLL, EntryPoint = "PTFree")]
		public static extern ErrorCode PTFree(nint memory);

		/// <summary>
		/// The callbacks are raw function pointers. A delegate turned into a pointer must be kept
		/// referenced for as long as it stays registered, otherwise the garbage collector may
		/// collect it while native code still calls it.
		/// </summary>
		[DllImport(PTDLL, EntryPoint = "PTSetGUICallbacks")]
		public static extern ErrorCode PTSetGUICallbacks(
			uint handle,
			nint streamCallback,
			nint streamContext,
			nint guiCallback,
			nint guiContext);

		#endregion
	}
}
