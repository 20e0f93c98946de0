/*
 * Exposes the native fingerprint library to managed code. It does this through public externs for
 * template verification, format conversion, enrollment and image checks, plus a set of
 * FingerprintDB operations. The FingerprintDB externs are private, and each is reached through a
 * public wrapper that holds one static lock for the duration of the native call. All other externs
 * are public or internal and are called with no lock. Database use follows a handle lifecycle:
 * Create writes an IntPtr handle, later Add, Search and candidate-list calls take that handle, and
 * Release ends it. Nested structs and enums mirror the native layouts and codes, so their field
 * order and values must stay aligned with the library.
 */
using System;
using System.Runtime.InteropServices;

namespace TorriBex.Biometric.PACS
   {
   /// <summary>
   /// PACS Biometric wrapper for unmanaged PACSBio.dll.
   /// 
   /// Threadsafe behavior is now managed.
   /// </summary>
	public class PACSBiometricNative
	{

		/// <summary>
		/// Byte bounds for fingerprint templates handled by the feature and database calls.
		/// </summary>
		public const int MinPrintTemplateSize = 500;
		public const int MaxPrintTemplateSize = 4000;
		public const int MaxRawImageSize = 250000;
		public const int MaxEnrollAttempts = 6;
		public const int TargetEnrollAttempts = 2;
		public const int EnrollmentTemplatePadSize = 2560;
		public const int MaxEnrolledTemplateSize = 2048;
		/// <summary>
		/// Candidate list length range of 1 to 20. The arrays passed to
		/// FingerprintDB_GetCandidateList are sized by the caller.
		/// </summary>
		public const int MinCandidateListSize = 1;
		public const int MaxCandidateListSize = 20;
		/// <summary>
		/// Native return codes. SUCCESS shares the value 0 with MATCH_FAIL and IMG_QUALITY_POOR, so
		/// a 0 can only be read in the context of the call that returned it.
		/// </summary>
		public const int SUCCESS = 0;
		public const int MATCH_PASS = 1;
		public const int MATCH_FAIL = 0;
		public const int IMG_QUALITY_POOR = 0;
		public const int IMG_QUALITY_ERROR = -1;
		/// <summary>
		/// Result codes for the enrollment flow, including FP_ENROLL_NEXTIMAGE, which is distinct
		/// from the terminal success, reject and fail codes.
		/// </summary>
		public const int FP_ENROLL_INTER = -1;
		public const int FP_ENROLL_SUCCESS = 1;
		public const int FP_ENROLL_NEXTIMAGE = 2;
		public const int FP_ENROLL_REJECT = 3;
		public const int FP_ENROLL_FAIL = 4;
		public const int TRIAL_EXPIRE = -128;
		public const int MEMORY_ERROR = -100;
		public const int WARNING_NON_EMPTY = -2;
		public const int MaxCompositeTemplateSize = 20480;
		public const int MaxFingerNum = 20;
		/// <summary>
		/// Sets the inline size of CGT_VERIFY.matchResult, so changing it changes the struct layout
		/// passed to native code.
		/// </summary>
		public const int VerifyBufferSize = 1024;

      /// <summary>
      /// Guards only the FingerprintDB wrappers in this class. The public externs above and below
      /// are invoked without taking it.
      /// </summary>
      static object pacsBioLocker = new object();

		/// <summary>
		/// Reads the sensor type that the native library is set to. SetSensorType below changes it
		/// and returns a FINGERPRINT_SENSOR_TYPE.
		/// </summary>
		[DllImport("PACSBio.dll")]
		public static extern FINGERPRINT_SENSOR_TYPE GetSensorType();

		[DllImport("PACSBio.dll")]
		public static extern FINGERPRINT_SENSOR_TYPE SetSensorType(FINGERPRINT_SENSOR_TYPE nValue);

		[DllImport("PACSBio.dll")]
		public static extern int VerifyTemplateAgainstTemplate(TemplateType type, byte[] pFeature1, int nFeature1Length, byte[] pFeature2, int nFeature2Length, int nSecurityLevel);

		[DllImport("PACSBio.dll")]
		public static extern int ReduceFeatureSize(byte[] pSourceFeature, int nSourceFeatureLength, byte[] pDestFeature, int nDestFeatureLength);

		/// <summary>
		/// The output length is passed by reference so the native side can write back the length of
		/// the converted feature. The same pattern is used by MMF2MPK and MMF2MPKCompact.
		/// </summary>
		[DllImport("PACSBio.dll")]
		public static extern int ConvertToMMF(byte[] pOldFeature, int nOldFeatureLength, int nFormat, byte[] pNewFeature, ref int nNewFeatureLength);

		[DllImport("PACSBio.dll")]
		public static extern int MMF2MPK(byte[] pMMFFeature, int nMMFFeatureLength, byte[] pMPK752Feature, ref int nMPK752FeatureLength);

		[DllImport("PACSBio.dll")]
		public static extern int MMF2MPKCompact(byte[] pMMFFeature, int nMMFFeatureLength, byte[] pMPK752Feature, ref int nMPK752FeatureLength);

		[DllImport("PACSBio.dll")]
		public static extern int ReduceMPKFeatureSize(byte[] pSourceFeature, int nSourceFeatureLength, byte[] pDestFeature, int nDestFeatureLength);

		[DllImport("PACSBio.dll")]
		public static extern int IsFeatureMMF(byte[] pFeature, int nFeatureLength);

		/// <summary>
		/// Both values come back through ref parameters. The int return is the native status.
		/// </summary>
		[DllImport("PACSBio.dll")]
		public static extern int GetLastImageExtractionInfo(ref int nQualityValue, ref int nMinutiaCount);

		[DllImport("PACSBio.dll")]
		public static extern int GetMMFTemplateExtractionInfo(byte[] pFeature, int nFeatureLength, ref int nQualityValue, ref int nMinutiaCount);

		#region FingerprintDB
		/// <summary>
		/// Kept private and reached only through the locked FingerprintDB_Create wrapper below. The
		/// other private FingerprintDB externs follow the same pattern.
		/// </summary>
		[DllImport("PACSBio.dll", EntryPoint = "FingerprintDB_Create")]
		private static extern int _FingerprintDB_Create(ref IntPtr pDBBuffer, int nMaxMMFTemplatesAllowed, int nLengthMMFTemplates, int nCandidateListCount);

		[DllImport("PACSBio.dll", EntryPoint = "FingerprintDB_Add")]
		private static extern int _FingerprintDB_Add(IntPtr pDBBuffer, int nIndex, byte[] pFeature, int nFeatureLength);

		[DllImport("PACSBio.dll", EntryPoint = "FingerprintDB_Remove")]
		private static extern int _FingerprintDB_Remove(IntPtr pDBBuffer, int nIndex);

		[DllImport("PACSBio.dll", EntryPoint = "FingerprintDB_RemoveAll")]
		private static extern int _FingerprintDB_RemoveAll(IntPtr pDBBuffer);

		[DllImport("PACSBio.dll", EntryPoint = "FingerprintDB_ClearCandidateList")]
		private static extern int _FingerprintDB_ClearCandidateList(IntPtr pDBBuffer);

		[DllImport("PACSBio.dll", EntryPoint = "FingerprintDB_GetCandidateListCount")]
		private static extern int _FingerprintDB_GetCandidateListCount(IntPtr pDBBuffer);

		/// <summary>
		/// Native code fills the caller-supplied index and score arrays, which work as parallel
		/// arrays of candidate entries.
		/// </summary>
		[DllImport("PACSBio.dll", EntryPoint = "FingerprintDB_GetCandidateList")]
		private static extern int _FingerprintDB_GetCandidateList(IntPtr pDBBuffer, int[] nCandIndex, int[] nCandScore);

		[DllImport("PACSBio.dll", EntryPoint = "FingerprintDB_Release")]
		private static extern int _FingerprintDB_Release(IntPtr pDBBuffer);

		[DllImport("PACSBio.dll", EntryPoint = "FingerprintDB_GetNumberOfTemplates")]
		private static extern int _FingerprintDB_GetNumberOfTemplates(IntPtr pDBBuffer);

		/// <summary>
		/// Takes the database handle directly and runs without the lock, unlike the wrapped
		/// FingerprintDB calls.
		/// </summary>
		[DllImport("PACSBio.dll")]
		public static extern int SearchTemplateAgainstFingerprintDB(IntPtr pDBBuffer, TemplateType type, byte[] pFeature, int nFeatureLength, int nSecurityLevel);

		[DllImport("PACSBio.dll")]
		public static extern int SearchRAWAgainstFingerprintDB(IntPtr pDBBuffer, byte[] pRAWData, int nRAWHeight, int nRAWWidth, ref CGT_VERIFY pResult);

		[DllImport("PACSBio.dll")]
		public static extern int VerifyRAWAgainstTemplate(TemplateType type, byte[] pFeature, int nFeatureLength, byte[] pRAWData, int nRAWHeight, int nRAWWidth, ref CGT_VERIFY pResult);
		
		/// <summary>
		/// pFeatures, featureLengths and featureScores are parallel arrays, and nFeatureCount gives
		/// how many entries native code reads. The caller owns the unmanaged memory each pFeatures
		/// pointer refers to.
		/// </summary>
		[DllImport("PACSBio.dll")]
		public static extern int VerifyRAWAgainstTemplates(TemplateType type,
			IntPtr[] pFeatures,
			int[] featureLengths,
			int[] featureScores, 
			int nFeatureCount, 
			byte[] pRAWData, 
			int nRAWHeight, 
			int nRAWWidth, 
			ref CGT_VERIFY pResult);

		#endregion

		/// <summary>
		/// CGT_ENROLL is passed by reference, so native code can read the settings and write back
		/// fields such as mmfLen and pMMF.
		/// </summary>
		[DllImport("PACSBio.dll")]
		public static extern int EnrollFingerFromRaw(ref CGT_ENROLL pEnrollData, byte[] pRAWData, int nRAWHeight, int nRAWWidth);

		/// <summary>
		/// Packs several per-finger MMF templates, given as pointers with matching lengths, into
		/// one byte buffer. UnpackMMF4Person reverses this.
		/// </summary>
		[DllImport("PACSBio.dll")]
		internal static extern int PackMMF4Person(IntPtr[] pMMF4Fingers, int[] nFeatureLength, int numberOfFingers, byte[] pMMF4Person);

		[DllImport("PACSBio.dll")]
		internal static extern int UnpackMMF4Person(byte[] pMMF4Person, int nMMF4PersonLength, IntPtr[] pMMF4Fingers, int[] nFeatureLength);

		[DllImport("PACSBio.dll")]
		internal static extern FingerStatus EvaluateImage(byte[] rawImage, int width, int height, FingerNumber fingerNum, FINGERPRINT_SENSOR_TYPE sensor);

		[DllImport("PACSBio.dll")]
		public static extern int check2Images(byte[] pimg1, byte[] pimg2, int width, int height);

		#region C# FingerprintDB

		/// <summary>
		/// Native code writes the new database handle into pDBBuffer. That handle must be passed to
		/// every later FingerprintDB call and finally to FingerprintDB_Release.
		/// </summary>
		public static int FingerprintDB_Create(ref IntPtr pDBBuffer, int nMaxMMFTemplatesAllowed, int nLengthMMFTemplates, int nCandidateListCount)
		{
		int result;
		lock (pacsBioLocker)
		{
				 result = _FingerprintDB_Create(ref pDBBuffer, nMaxMMFTemplatesAllowed, nLengthMMFTemplates, nCandidateListCount);
				 }
			return result;
		}

		public static int FingerprintDB_Add(IntPtr pDBBuffer, int nIndex, byte[] pFeature, int nFeatureLength)
		{
			int result;
			lock (pacsBioLocker)
				 {
				 result = _FingerprintDB_Add(pDBBuffer, nIndex, pFeature, nFeatureLength);
				 }
			return result;
		}

		public static int FingerprintDB_Remove(IntPtr pDBBuffer, int nIndex)
		{
			int result;
			lock (pacsBioLocker)
			{
				result = _FingerprintDB_Remove(pDBBuffer, nIndex);
			}
			return result;
		}

		public static int FingerprintDB_RemoveAll(IntPtr pDBBuffer)
		{
			int result;
			lock (pacsBioLocker)
			{
				result = _FingerprintDB_RemoveAll(pDBBuffer);
			}
			return result;
		}

		public static int FingerprintDB_ClearCandidateList(IntPtr pDBBuffer)
		{
			int result;
			lock (pacsBioLocker)
			{
				result = _FingerprintDB_ClearCandidateList(pDBBuffer);
			}
			return result;
		}

		public static int FingerprintDB_GetCandidateListCount(IntPtr pDBBuffer)
		{
			int result;
			lock (pacsBioLocker)
			{
				result = _FingerprintDB_GetCandidateListCount(pDBBuffer);
			}
			return result;
		}

		public static int FingerprintDB_GetCandidateList(IntPtr pDBBuffer, int[] nCandIndex, int[] nCandScore)
		{
			int result;
			lock (pacsBioLocker)
			{
				result = _FingerprintDB_GetCandidateList(pDBBuffer, nCandIndex, nCandScore);
			}
			return result;
		}

		/// <summary>
		/// Passes the handle to the native release under the lock. The IntPtr the caller holds is
		/// not cleared by this call.
		/// </summary>
		public static int FingerprintDB_Release(IntPtr pDBBuffer)
		{
			int result;
			lock (pacsBioLocker)
			{
				result = _FingerprintDB_Release(pDBBuffer);
			}
			return result;
		}

		public static int FingerprintDB_GetNumberOfTemplates(System.IntPtr pDBBuffer)
		{
			int result;
			lock (pacsBioLocker)
			{
				result = _FingerprintDB_GetNumberOfTemplates(pDBBuffer);
			}
			return result;
		}

		#endregion C# FingerprintDB

		#region PACSBio definitions

		/// <summary>
		/// Sequential layout matches the native enroll struct. personID and pMMF are raw pointers,
		/// so whoever allocates that memory also owns it.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
		public struct CGT_ENROLL
		{
			public EnrollmentMode enrollType;
			public int maxImpCount;
			public int targetEnrollNum;
			public int maxFeatureLength;
			public FingerNumber fingerID;
			public int timestamp;
			public FINGERPRINT_SENSOR_TYPE sensorID;
			public SecurityLevel securityLevel;
			public int idLen;
			public System.IntPtr personID;
			public int mmfLen;
			public System.IntPtr pMMF;
			}

		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
		public struct CGT_VERIFY
		{
			public VerificationMode verifyType;
			public int maxTryingCount;
			public SecurityLevel securityLevel;
			/// <summary>
			/// Marshaled as a fixed inline block of VerifyBufferSize bytes rather than as a
			/// pointer, which keeps the struct size matching the native definition.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = VerifyBufferSize)]
			public byte[] matchResult; //target candidate index in case of identify
			public int score; //it is normalized to CCP
			public FingerNumber fingerID; // finger number of matched finger
			public int idLen;
			public System.IntPtr personID;
			}

		public enum EnrollmentMode
			{
			EnrollAuto = 0,
			EnrollSelect = 1,
			EnrollUpdate = 2,
			};

		/// <summary>
		/// Values must equal the native sensor codes. UNKNOWN is 8.
		/// </summary>
		public enum FINGERPRINT_SENSOR_TYPE
			{
			CSD200_DRY = 0,
			CSD200_WET = 1,
			CSD330 = 2,
			UPEK_TCS1 = 3,
			UPEK_EIKON = 4,
			SECUGEN_HAMSTERIV = 5,
			FUTRONIC_FS88 = 6,
			CSD500E = 7,
			UNKNOWN = 8
			}

		public delegate int FingerStatusCallback(int fingerStatus);
		
		public enum VerificationMode
			{
			VerifyAuto = 0,
			VerifyUpdate = 1,
			VerifyDebug = 128
			};

	#endregion PACSBio definitions
	
		}
	}
