/*
 * Wraps the native image-handle calls of IdxMedia.dll: create a handle, read an image file into
 * it, and destroy it. Each wrapper checks the return code with IdxException.CheckIdxReturnCode, so
 * failures throw instead of returning codes. The handle type is the one IdxBioEngine6.VerifyFinger
 * takes.
 */
using System.Runtime.InteropServices;

namespace Evsator.Application.Framework.IdxMedia
{
    public class IdxMedia
    {

        [DllImport("IdxMedia.dll")]
        private static extern IdxCommon.IdxReturnCode IdxCreateImageHandle([Out] out IdxImageHandle phImage);
        [DllImport("IdxMedia.dll")]
        private static extern IdxCommon.IdxReturnCode IdxDestroyImageHandle([In] IdxImageHandle hImage);
        [DllImport("IdxMedia.dll", CharSet = CharSet.Ansi)]
        private static extern IdxCommon.IdxReturnCode IdxReadImageFile([In] IdxImageHandle hImage, [In, MarshalAs(UnmanagedType.LPStr)] string pszSourceFileName);

        public static void CreateImageHandle(out IdxImageHandle imageHandle)
        {
            IdxCommon.IdxReturnCode result = IdxCreateImageHandle(out imageHandle);
            IdxCommon.IdxException.CheckIdxReturnCode("An Identix image handle could not be obtained.", result);
        }

        public static void DestroyImageHandle(IdxImageHandle imageHandle)
        {
            IdxCommon.IdxReturnCode result = IdxDestroyImageHandle(imageHandle);
            IdxCommon.IdxException.CheckIdxReturnCode("The Identix image handle could not be destroyed.", result);
        }

        /// <summary>
        /// The file name is marshaled as an ANSI string, so characters outside the system code page
        /// may not survive the conversion.
        /// </summary>
        public static void ReadImageFile(IdxImageHandle imageHandle, string filename)
        {
            IdxCommon.IdxReturnCode result = IdxReadImageFile(imageHandle, filename);
            IdxCommon.IdxException.CheckIdxReturnCode("The image file could not be read into the Identix image handle.", result);
        }
    }
}
