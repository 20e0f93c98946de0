/*
 * Picks a reader class from a reader's name and lists the reader names that are available.
 * CreateReader tests the name against fixed substrings in a set order, and the first branch that
 * matches decides the class, with PCSCReader used when nothing matches. GetAvailableReaders
 * gathers the PC/SC reader names and, on Windows CE, can add the "HID SE35xx" name that
 * CreateReader turns into an SE32xxReader.
 */
using System.Collections.Generic;
using TorriBex.SmartCard.Reader.HID;
using TorriBex.SmartCard.Reader.Microsoft;
using TorriBex.SmartCard.Reader.PCSC;
using TorriBex.SmartCard.Reader.SCM;
using System.Diagnostics.CodeAnalysis;
using System.IO.Ports;
using System.Linq;

namespace TorriBex.SmartCard.Reader
{
    public static class ReaderFactory
    {
        /// <summary>
        /// Matching uses string.Contains, which is case-sensitive, and many patterns end with a
        /// space. For example, "OMNIKEY 6321-CL 0" matches the contactless branch and goes to
        /// Omnikey5x21Reader, while it fails the "OMNIKEY 6321 " test because of the hyphen. A null
        /// name throws on the first Contains.
        /// </summary>
        public static IReader CreateReader(string readerName)
        {
            IReader reader = null;

            if (readerName.Contains("SCM Microsystems Inc. SDI010 Contactless Reader ") || readerName.Contains("SCR331DI [2]"))
            {
                reader = new SDI010ContactlessReader(readerName);
            }
            else if (readerName.Contains("SCM Microsystems Inc. SDI010 Smart Card Reader ") || readerName.Contains("SCM Microsystems Inc. SCR33x USB Smart Card Reader ") || readerName.Contains("SCR331DI [1]") || readerName.Contains("SCR33xx ") || readerName.Contains("INID Contact "))
            {
                reader = new SCMContactReader(readerName);
            }
            else if (readerName.Contains("SCL010 ") || readerName.Contains("SCL010Gen ") || readerName.Contains("SCM Microsystems Inc. SCL010 Contactless Reader ") || readerName.Contains("INID Contactless "))
            {
                reader = new SCL010Reader(readerName);
            }
            else if (readerName.Contains("OMNIKEY CardMan 5x21-CL ") || readerName.Contains("OMNIKEY 6321-CL "))
            {
                reader = new Omnikey5x21Reader(readerName);
            }
            else if (readerName.Contains("5127 CK"))
            {
                reader = new Omnikey5127Reader(readerName);
            }
            else if (readerName.Contains("OMNIKEY CardMan 5x21 ") || readerName.Contains("OMNIKEY 6321 "))
            {
                reader = new OmnikeyContactReader(readerName);
            }
            else if (readerName.Contains("OMNIKEY CardMan 3"))
            {
                reader = new Omnikey3x21Reader(readerName);
            }
            else
            {
                // Only reached when no vendor branch matched; these two cases return at once
                // instead of falling through to the assignment below.
                if (readerName.Contains("USB CCID "))
                {
                    return new CCIDReader(readerName);
                }
                if (readerName.Contains("HID SE35xx"))
                {
                    return new SE32xxReader(readerName);
                }
                reader = new PCSCReader(readerName);
            }
            return reader;
        }

        /// <summary>
        /// Any exception is swallowed, so the result can be empty. If ListReaders throws, nothing
        /// is added, and the SE35xx name is skipped as well because that check runs after it.
        /// </summary>
        public static IEnumerable<string> GetAvailableReaders()
        {
            var readers = new List<string>();
            try
            {
                string[] tempReaders;
                // The returned status is not checked; only the names in tempReaders are used.
                var status = PCSCReader.ListReaders(out tempReaders);
                readers.AddRange(tempReaders);
                if (System.Environment.OSVersion.Platform == System.PlatformID.WinCE)
                {
                    // This adds the exact name that CreateReader maps to SE32xxReader, but only
                    // when a COM8 port exists and PlatformDetection.IsMI3() is false.
                    if (SerialPort.GetPortNames().Contains("COM8") && !PlatformDetection.IsMI3()) readers.Add("HID SE35xx");
                }
            }
            catch { }
            return readers;
        }
    }
}
