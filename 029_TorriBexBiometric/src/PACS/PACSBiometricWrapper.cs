/*
 * Wraps the PACS native biometric library and turns its codes into the values and localized text
 * the rest of the program uses. Scanner types are mapped to native sensor types, both for setting
 * the sensor and for each image evaluation. Finger status codes are turned into a present flag, a
 * quality verdict or a user message. The pack and unpack helpers copy finger records between
 * managed byte arrays and unmanaged buffers around the native MMF4Person calls, and free every
 * buffer in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace TorriBex.Biometric.PACS
{
    public class PACSBiometricWrapper
    {
        /// <summary>
        /// The scanner type goes through FingerprintScannerTypeToNativeSensorType first, so any
        /// type that has no mapping reaches the native library as UNKNOWN.
        /// </summary>
        public static void SetSensorType(FingerprintScannerType scannerType)
        {
            PACSBiometricNative.SetSensorType(PACSBiometricWrapper.FingerprintScannerTypeToNativeSensorType(scannerType));
        }
        
        /// <summary>
        /// CSI_OK counts as present here, even though GetImageStatusString reports it as not
        /// stable. This means "a finger is on the sensor", not "the image is good".
        /// </summary>
        public static bool IsFingerPresent(FingerStatus status)
        {
            if(status == FingerStatus.CSI_ENROLLMENT || status == FingerStatus.CSI_VERIFICATION || status == FingerStatus.CSI_OK)
                return true;
            return false;
        }
        
        /// <summary>
        /// Passing FingerNumber.Unknown selects the generic no-finger message instead of the one
        /// that names a finger.
        /// </summary>
        public static string GetImageStatusString(FingerStatus status)
        {
            return GetImageStatusString(status, FingerNumber.Unknown);
        }
        
        public static string GetImageStatusString(FingerStatus status, FingerNumber fingerNumber)
        {
            switch(status)
            {
                case FingerStatus.CSI_IMAGE_TOOLIGHT:
                case FingerStatus.CSI_IMAGE_NOOBJECT:
                case FingerStatus.CSI_IMAGE_NOFINGER:
                    // All three no-object statuses share one message. When the finger is known,
                    // its localized name from GetFingerNumberString is placed into the specific
                    // format string.
                    if (fingerNumber == FingerNumber.Unknown)
                        return Properties.Resource.FingerprintStatusNoFinger;
                    return string.Format(Properties.Resource.FingerprintStatusNoFingerSpecific, GetFingerNumberString(fingerNumber));
                case FingerStatus.CSI_IMAGE_TOORIGHT:
                    return Properties.Resource.FingerprintStatusTooRight;
                case FingerStatus.CSI_IMAGE_TOOLEFT:
                    return Properties.Resource.FingerprintStatusTooLeft;
                case FingerStatus.CSI_IMAGE_TOOHIGH:
                    return Properties.Resource.FingerprintStatusTooHigh;
                case FingerStatus.CSI_IMAGE_TOOLOW:
                    return Properties.Resource.FingerprintStatusTooLow;
                case FingerStatus.CSI_IMAGE_TOOSMALL:
                    return Properties.Resource.FingerprintStatusTooSmall;
                case FingerStatus.CSI_IMAGE_NEEDCALIBRATE:
                    return Properties.Resource.FingerprintStatusCalibrationNeeded;
                // The core-position statuses reuse the same too-high and too-low messages as
                // whole-image placement, so the user sees no difference.
                case FingerStatus.CSI_IMAGE_CORE_TOOHIGH:
                    return Properties.Resource.FingerprintStatusTooHigh;
                case FingerStatus.CSI_IMAGE_CORE_TOOLOW:
                    return Properties.Resource.FingerprintStatusTooLow;
                // CSI_OK means a finger is present but the image is not yet accepted, so the user
                // is told it is not stable.
                case FingerStatus.CSI_OK:
                    return Properties.Resource.FingerprintStatusNotStable;
                case FingerStatus.CSI_VERIFICATION:
                case FingerStatus.CSI_ENROLLMENT:
                    return Properties.Resource.FingerprintStatusGood;
                // Any status not listed, including future native codes, falls back to the
                // unknown-status text.
                default:
                    return Properties.Resource.FingerprintStatusUnknown;
            }
        }
        
        /// <summary>
        /// Unknown and any unlisted value give an empty string rather than throwing.
        /// </summary>
        public static string GetFingerNumberString(FingerNumber fingerNumber)
        {
            switch (fingerNumber)
            {
                case FingerNumber.RightThumb:
                    return Properties.Resource.FingerNumberRightThumb;
                case FingerNumber.RightIndex:
                    return Properties.Resource.FingerNumberRightIndex;
                case FingerNumber.RightMiddle:
                    return Properties.Resource.FingerNumberRightMiddle;
                case FingerNumber.RightRing:
                    return Properties.Resource.FingerNumberRightRing;
                case FingerNumber.RightLittle:
                    return Properties.Resource.FingerNumberRightLittle;
                case FingerNumber.LeftThumb:
                    return Properties.Resource.FingerNumberLeftThumb;
                case FingerNumber.LeftIndex:
                    return Properties.Resource.FingerNumberLeftIndex;
                case FingerNumber.LeftMiddle:
                    return Properties.Resource.FingerNumberLeftMiddle;
                case FingerNumber.LeftRing:
                    return Properties.Resource.FingerNumberLeftRing;
                case FingerNumber.LeftLittle:
                    return Properties.Resource.FingerNumberLeftLittle;
                default:
                    return "";
            }
        }
        
        /// <summary>
        /// The scanner type is converted on every call, so this evaluation does not rely on an
        /// earlier SetSensorType call.
        /// </summary>
        public static FingerStatus EvaluateImage(byte[] rawImage, int width, int height, FingerNumber fingerNum, FingerprintScannerType scannerType)
        {
            return PACSBiometricNative.EvaluateImage(rawImage, width, height, fingerNum, FingerprintScannerTypeToNativeSensorType(scannerType));
        }

        /// <summary>
        /// Enrollment quality always passes. Verification quality passes only when highQuality is
        /// false. For example, (CSI_VERIFICATION, true) gives false, (CSI_VERIFICATION, false)
        /// gives true, and CSI_OK gives false either way.
        /// </summary>
        public static bool IsFingerStatusGood(FingerStatus fingerStatus, bool highQuality)
        {
            if (fingerStatus == FingerStatus.CSI_ENROLLMENT)
                return true;
            else if (highQuality == false && fingerStatus == FingerStatus.CSI_VERIFICATION)
                return true;
            return false;
        }

        /// <summary>
        /// Several scanner models fall onto one native sensor type: all three Hamster variants map
        /// to SECUGEN_HAMSTERIV and both UPEK variants map to UPEK_TCS1.
        /// </summary>
        public static PACSBiometricNative.FINGERPRINT_SENSOR_TYPE FingerprintScannerTypeToNativeSensorType(FingerprintScannerType scannerType)
        {
            switch (scannerType)
            {
                case FingerprintScannerType.Cogent_CSD200:
                    return PACSBiometricNative.FINGERPRINT_SENSOR_TYPE.CSD200_WET;
                case FingerprintScannerType.Cogent_CSD330:
                    return PACSBiometricNative.FINGERPRINT_SENSOR_TYPE.CSD330;
                case FingerprintScannerType.Cogent_CSD500E:
                    return PACSBiometricNative.FINGERPRINT_SENSOR_TYPE.CSD500E;
                case FingerprintScannerType.Futronic_FS:
                    return PACSBiometricNative.FINGERPRINT_SENSOR_TYPE.FUTRONIC_FS88;
                case FingerprintScannerType.Hamster_III:
                case FingerprintScannerType.Hamster_IV:
                case FingerprintScannerType.Hamster_Auto:
                    return PACSBiometricNative.FINGERPRINT_SENSOR_TYPE.SECUGEN_HAMSTERIV;
                case FingerprintScannerType.UPEK_TouchChip:
                case FingerprintScannerType.UPEK_PTAPI:
                    return PACSBiometricNative.FINGERPRINT_SENSOR_TYPE.UPEK_TCS1;
                default:
                    return PACSBiometricNative.FINGERPRINT_SENSOR_TYPE.UNKNOWN;
            }
        }

        public static void PackMMF4Person(IEnumerable<byte[]> unpackedFingers, out byte[] packedFingers)
        {
            // The output starts as a fixed 20 * 1024 byte buffer that the native call fills. It is
            // trimmed afterwards to the size the call reports.
            packedFingers = new byte[20 * 1024];
            // The sequence is enumerated twice, once by Count and again by the foreach below, so
            // both passes must yield the same items.
            int numFingers = unpackedFingers.Count();
            IntPtr[] indFingerPrtr = new IntPtr[numFingers];
            try
            {
                int[] indFingerLen = new int[numFingers];
                int count = 0;
                foreach (var finger in unpackedFingers)
                {
                    // Each finger record is copied into its own unmanaged block. The pointer and
                    // length arrays stay index-aligned for the native call.
                    indFingerPrtr[count] = Marshal.AllocHGlobal(finger.Length);
                    Marshal.Copy(finger, 0, indFingerPrtr[count], finger.Length);
                    indFingerLen[count] = finger.Length;
                    ++count;
                }
                int size = PACSBiometricNative.PackMMF4Person(indFingerPrtr, indFingerLen, numFingers, packedFingers);
                // Zero or a negative result is treated as a native error code and raised with the
                // function name. For example, a result of 3500 instead trims the buffer to 3500
                // bytes.
                if (size <= 0)
                    throw new BiometricNativeAPIException("PackMMF4Person", size);
                Array.Resize<byte>(ref packedFingers, size);
            }
            finally
            {
                // If an allocation fails partway, the slots never filled are still IntPtr.Zero,
                // which FreeHGlobal ignores.
                foreach (IntPtr intPtr in indFingerPrtr)
                    Marshal.FreeHGlobal(intPtr);
            }
        }

        public static void UnpackMMF4Person(byte[] packedFingers, out IEnumerable<byte[]> unpackedFingers)
        {
            // Null and empty input are rejected before any unmanaged memory is allocated.
            if (packedFingers == null)
                throw new ArgumentNullException("packedFingers");
            if (packedFingers.Length == 0)
                throw new ArgumentException("packedFingers");
            unpackedFingers = null;
            // Twenty unmanaged slots of 4000 bytes each are allocated up front. Each length entry
            // starts at 4000.
            IntPtr[] mmfFingerPrtr = new IntPtr[20];
            try
            {
                int[] mmfFingerLen = new int[20];
                for (int index = 0; index < 20; ++index)
                {
                    mmfFingerPrtr[index] = Marshal.AllocHGlobal(4000);
                    mmfFingerLen[index] = 4000;
                }
                int num = PACSBiometricNative.UnpackMMF4Person(packedFingers, packedFingers.Length, mmfFingerPrtr, mmfFingerLen);
                // A negative result is a native error code. Zero produces an empty list.
                if (num < 0)
                    throw new BiometricNativeAPIException("UnpackMMF4Person", num);
                unpackedFingers = new List<byte[]>();
                for (int index = 0; index < num; ++index)
                {
                    // Each output array takes its size from mmfFingerLen as read after the native
                    // call, not from the 4000-byte slot size.
                    byte[] numArray = new byte[mmfFingerLen[index]];
                    Marshal.Copy(mmfFingerPrtr[index], numArray, 0, numArray.Length);
                    ((List<byte[]>)unpackedFingers).Add(numArray);
                }
            }
            finally
            {
                // All twenty slots are freed whether unpacking succeeded or threw.
                foreach (IntPtr pointer in mmfFingerPrtr)
                    Marshal.FreeHGlobal(pointer);
            }
        }
    }
}
