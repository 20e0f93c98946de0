/*
 * Holds the settings for an enrollment and the progress reports it sends back. EnrollmentInfo
 * carries the finger, user, attempt limits and an image-return flag, with defaults of 6 attempts
 * and 2 good images. EnrollStatusInfo pairs a message and a step with a percentage.
 */
using System;
using TorriBex;
using TorriBex.Biometric.ISO19794_2;
using TorriBex.Biometric.Templates;
using System.Drawing.Imaging;
using TorriBex.Biometric.PACS;
using TorriBex.Biometric.Properties;

namespace TorriBex.Biometric
{
    public class EnrollmentInfo
    {
        public EnrollmentInfo()
        {
            FingerNumber = FingerNumber.Unknown;
            UserID = null;
            MaxEnrollAttempts = 6;
            GoodEnrollImagesRequired = 2;
            ReturnCapturedImage = false;
        }

        public FingerprintScannerType? FingerprintScannerType { get; set; }
        /// <summary>
        /// This is a typed view of BiometricPosition, and both read and write the same int. Setting
        /// BiometricPosition to a number outside FingerNumber's members casts without error and
        /// returns an undefined enum value.
        /// </summary>
        public FingerNumber FingerNumber
        {
            get
            {
                return (FingerNumber)BiometricPosition;

            }
            set
            {
                BiometricPosition = (int)value;
            }
        }
        public int BiometricPosition { get; set; }
        public string UserID { get; set; }
        public int MaxEnrollAttempts { get; set; }
        public int GoodEnrollImagesRequired { get; set; }
        public bool ReturnCapturedImage { get; set; }
    }

    public class EnrollStatusInfo
    {
        public EnrollStatusInfo(String message, EnrollStep step, int percentComplete)
        {
            Message = message;
            Step = step;
            PercentComplete = percentComplete;
        }

        /// <summary>
        /// Used for steps with no progress figure, so PercentComplete is 0.
        /// </summary>
        public EnrollStatusInfo(String message, EnrollStep step)
        {
            Message = message;
            Step = step;
            PercentComplete = 0;
        }

        public String Message { get; set; }
        public EnrollStep Step { get; set; }
        public int PercentComplete { get; set; }
    }
}
