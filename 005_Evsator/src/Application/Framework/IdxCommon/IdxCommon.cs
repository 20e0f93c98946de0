/*
 * Reads a computer ID from IdxCommon.dll into a 16-byte buffer and returns it as ASCII text with
 * trailing NUL bytes removed. A failing return code throws IdxException.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Evsator.Application.Framework.IdxCommon
{
    public class IdxCommon
    {
        [DllImport("IdxCommon.dll", CharSet = CharSet.Ansi)]
        private static extern IdxReturnCode IdxGetComputerID([Out, MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.U1, SizeConst = 16)] byte[] pszComputerID);

        public static string GetComputerID()
        {
            // This size must match the SizeConst of 16 in the import.
            byte[] computerID = new byte[16];
            IdxReturnCode result = IdxGetComputerID(computerID);
            IdxException.CheckIdxReturnCode("An Identix computer ID for this computer could not be determined.", result);
            return Encoding.ASCII.GetString(computerID).TrimEnd('\0');
        }
    }
}
