/*
 * Wraps four native fingerprint-verification calls from IdxBioEngine6.dll. Each public method
 * calls its import and passes the returned code to IdxException.CheckIdxReturnCode, so a failing
 * code becomes an IdxException with a fixed message instead of a return value. VerifyFinger takes
 * a verify handle from CreateFingerVerifyHandle and an image handle of the IdxMedia type. The
 * verify handle is released through DestroyFingerVerifyHandle.
 */
using System.Runtime.InteropServices;

namespace Evsator.Application.Framework.IdxBioEngine6
{
    public class IdxBioEngine6
    {
        [DllImport("IdxBioEngine6.dll")]
        private static extern IdxCommon.IdxReturnCode IdxCreateFingerVerifyHandle([Out] out IdxFingerVerifyHandle phVerify, [In] int lNumThreads);
        [DllImport("IdxBioEngine6.dll")]
        private static extern IdxCommon.IdxReturnCode IdxDestroyFingerVerifyHandle([In] IdxFingerVerifyHandle hVerify);
        [DllImport("IdxBioEngine6.dll", CharSet = CharSet.Ansi)]
        private static extern IdxCommon.IdxReturnCode IdxSetBioEngineLicense([In, MarshalAs(UnmanagedType.LPStr)] string pszCustomerID, [In, MarshalAs(UnmanagedType.LPStr)] string pszLicenseString);
        [DllImport("IdxBioEngine6.dll")]
        private static extern IdxCommon.IdxReturnCode IdxVerifyFinger([In] IdxFingerVerifyHandle hVerify, [In] IdxTemplateType lTemplateType, [In, MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.U1)] byte[] pRegisteredFingerTemplate, [In] IdxMedia.IdxImageHandle hImage, [In] int ulDPI, [In] IdxFingerPosition idxFingerPosition, [In] IdxFingerImpression idxFingerImpression, out float pfScore);

        public static void CreateFingerVerifyHandle(out IdxFingerVerifyHandle handle, int numberOfThreads)
        {
            IdxCommon.IdxReturnCode result = IdxCreateFingerVerifyHandle(out handle, numberOfThreads);
            IdxCommon.IdxException.CheckIdxReturnCode("An Identix fingerprint verification handle could not be obtained.", result);
        }

        /// <summary>
        /// Releases a handle obtained from CreateFingerVerifyHandle; a failing code throws like the
        /// other wrappers.
        /// </summary>
        public static void DestroyFingerVerifyHandle(IdxFingerVerifyHandle handle)
        {
            IdxCommon.IdxReturnCode result = IdxDestroyFingerVerifyHandle(handle);
            IdxCommon.IdxException.CheckIdxReturnCode("The Identix fingerprint verification handle could not be destroyed.", result);
        }

        /// <summary>
        /// Sends the customer ID and license string as ANSI strings; a rejected license surfaces as
        /// an IdxException.
        /// </summary>
        public static void SetBioEngineLicense(string customerID, string licenseString)
        {
            IdxCommon.IdxReturnCode result = IdxSetBioEngineLicense(customerID, licenseString);
            IdxCommon.IdxException.CheckIdxReturnCode("The Identix BioEngine license is not valid.", result);
        }

        /// <summary>
        /// Passes the registered template as an array of unsigned bytes, together with the image
        /// handle, the resolution and the finger details. The native call writes the comparison
        /// score into score, and the return-code check runs after that write.
        /// </summary>
        public static void VerifyFinger(IdxFingerVerifyHandle verifyHandle, IdxTemplateType templateType, byte[] fingerTemplate, IdxMedia.IdxImageHandle imageHandle, int dotsPerInch, IdxFingerPosition fingerPosition, IdxFingerImpression fingerImpression, out float score)
        {
            IdxCommon.IdxReturnCode result = IdxVerifyFinger(verifyHandle, templateType, fingerTemplate, imageHandle, dotsPerInch, fingerPosition, fingerImpression, out score);
            IdxCommon.IdxException.CheckIdxReturnCode("A failure occurred while the Identix BioEngine was attempting to verify the fingerprint.", result);
        }
    }
}
