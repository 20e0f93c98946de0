/*
 * Reads and sets the system clock, the local clock and the time zone through native calls, using
 * coredll entry points on Windows CE and kernel32 otherwise. DateTime values are copied into the
 * native SYSTEMTIME layout with no time-zone conversion, so callers pass UTC to the system-time
 * methods and local time to the local ones. Time zones are listed from the registry Time Zones key
 * by combining each subkey's names and display text with its binary TZI value. An entry from that
 * list can be passed back to SetTimeZone.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Collections.Generic;

namespace TorriBex.Utility
{
    public class TimeUtil
    {
        #region structs
        /// <summary>
        /// Eight 16-bit fields in the native SYSTEMTIME order; a C# struct is laid out sequentially
        /// by default, so this order is what the native calls read and write.
        /// </summary>
        public struct SYSTEMTIME
        {
			[MarshalAs(UnmanagedType.U2)]
            public ushort Year;

			[MarshalAs(UnmanagedType.U2)]
            public ushort Month;

			[MarshalAs(UnmanagedType.U2)]
            public ushort DayOfWeek;

			[MarshalAs(UnmanagedType.U2)]
            public ushort Day;

			[MarshalAs(UnmanagedType.U2)]
            public ushort Hour;

			[MarshalAs(UnmanagedType.U2)]
            public ushort Minute;

			[MarshalAs(UnmanagedType.U2)]
            public ushort Second;

			[MarshalAs(UnmanagedType.U2)]
            public ushort Milliseconds;

            /// <summary>
            /// Initializes a new instance of the <see cref="SYSTEMTIME"/> struct.
            /// </summary>
            /// <param name="dateTime">The date time.</param>
            public SYSTEMTIME(DateTime dateTime)
            {
                // Fields are copied as they stand, with no UTC or local conversion and the
                // DateTimeKind ignored; DayOfWeek keeps the enum's numbering, Sunday 0 to Saturday
                // 6.
                this.Year = (ushort)dateTime.Year;
                this.Month = (ushort)dateTime.Month;
                this.DayOfWeek = (ushort)dateTime.DayOfWeek;
                this.Day = (ushort)dateTime.Day;
                this.Hour = (ushort)dateTime.Hour;
                this.Minute = (ushort)dateTime.Minute;
                this.Second = (ushort)dateTime.Second;
                this.Milliseconds = (ushort)dateTime.Millisecond;
            }
        }

        /// <summary>
        /// Native time-zone layout passed to SetTimeZoneInformation and GetTimeZoneInformation;
        /// both names are inline 32-character Unicode buffers, so longer names are cut when
        /// marshalled.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct TIMEZONEINFORMATION
        {
			[MarshalAs(UnmanagedType.I4)]
            public int Bias;

			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
            public string StandardName;
            
			public SYSTEMTIME StandardDate;

			[MarshalAs(UnmanagedType.I4)]
            public int StandardBias;

			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
            public string DaylightName;

            public SYSTEMTIME DaylightDate;

			[MarshalAs(UnmanagedType.I4)]
            public int DaylightBias;

            /// <summary>
            /// Initializes a new instance of the <see cref="TIMEZONEINFORMATION"/> struct.
            /// </summary>
            /// <param name="bias">The bias.</param>
            /// <param name="standardName">Name of the standard.</param>
            /// <param name="standardDate">The standard date.</param>
            /// <param name="standardBias">The standard bias.</param>
            /// <param name="daylightName">Name of the daylight.</param>
            /// <param name="daylightDate">The daylight date.</param>
            /// <param name="daylightBias">The daylight bias.</param>
            public TIMEZONEINFORMATION(int bias, string standardName, SYSTEMTIME standardDate, 
                                       int standardBias, string daylightName, SYSTEMTIME daylightDate,
                                       int daylightBias)
            {
                this.Bias = bias;
                this.StandardName = standardName;
                this.StandardDate = standardDate;
                this.StandardBias = standardBias;
                this.DaylightName = daylightName;
                this.DaylightDate = daylightDate;
                this.DaylightBias = daylightBias;
            }
        }

        /// <summary>
        /// Same fields plus Display, the registry display text; Display is never marshalled, and
        /// SetTimeZone copies the other fields into a TIMEZONEINFORMATION before the native call.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct TIMEZONEINFORMATION_EXTENDED
        {
			[MarshalAs(UnmanagedType.I4)]
            public int Bias;

			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
            public string StandardName;

			public SYSTEMTIME StandardDate;

			[MarshalAs(UnmanagedType.I4)]
            public int StandardBias;

			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
            public string DaylightName;

            public SYSTEMTIME DaylightDate;

			[MarshalAs(UnmanagedType.I4)]
            public int DaylightBias;

            public string Display;

            /// <summary>
            /// Initializes a new instance of the <see cref="TIMEZONEINFORMATION_EXTENDED"/> struct.
            /// </summary>
            /// <param name="bias">The bias.</param>
            /// <param name="standardName">Name of the standard.</param>
            /// <param name="standardDate">The standard date.</param>
            /// <param name="standardBias">The standard bias.</param>
            /// <param name="daylightName">Name of the daylight.</param>
            /// <param name="daylightDate">The daylight date.</param>
            /// <param name="daylightBias">The daylight bias.</param>
            public TIMEZONEINFORMATION_EXTENDED(int bias, string standardName, DateTime standardDate,
                                       int standardBias, string daylightName, DateTime daylightDate,
                                       int daylightBias, string display)
            {
                this.Bias = bias;
                this.StandardName = standardName;
                this.StandardDate = new SYSTEMTIME(standardDate);
                this.StandardBias = standardBias;
                this.DaylightName = daylightName;
                this.DaylightDate = new SYSTEMTIME(daylightDate);
                this.DaylightBias = daylightBias;
                this.Display = display;
            }
        }

        /// <summary>
        /// Layout of the binary TZI registry value: three ints, then two SYSTEMTIMEs, 3 × 4 + 2 ×
        /// 16 = 44 bytes. The order differs from TIMEZONEINFORMATION, which is why GetTimeZones
        /// copies the fields one by one.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct TZI
        {
			[MarshalAs(UnmanagedType.I4)]
            public int Bias;

			[MarshalAs(UnmanagedType.I4)]
            public int StandardBias;

			[MarshalAs(UnmanagedType.I4)]
            public int DaylightBias;

			public SYSTEMTIME StandardDate;

			public SYSTEMTIME DaylightDate;
        }
        #endregion

        #region import
		/// <summary>
		/// Each clock and zone function is imported from both libraries, and the methods below pick
		/// one by PlatformID.WinCE.
		/// </summary>
		[DllImport("Kernel32.dll")]
        private static extern void SetSystemTime(ref SYSTEMTIME systemTime);

        [DllImport("coredll.dll", EntryPoint = "SetSystemTime")]
        private static extern void SetSystemTimeCE(ref SYSTEMTIME systemTime);

		[DllImport("Kernel32.dll")]
        private static extern void GetSystemTime(ref SYSTEMTIME systemTime);

        [DllImport("coredll.dll", EntryPoint = "GetSystemTime")]
        private static extern void GetSystemTimeCE(ref SYSTEMTIME systemTime);

        [DllImport("coredll.dll", EntryPoint = "SetTimeZoneInformation")]
        private static extern bool SetTimeZoneInformationCE(ref TIMEZONEINFORMATION timeZoneInformation);

        [DllImport("Kernel32.dll")]
        private static extern bool SetTimeZoneInformation(ref TIMEZONEINFORMATION timeZoneInformation);

        [DllImport("coredll.dll", EntryPoint = "GetTimeZoneInformation")]
        private static extern int GetTimeZoneInformationCE(ref TIMEZONEINFORMATION timeZoneInformation);

        [DllImport("Kernel32.dll")]
        private static extern int GetTimeZoneInformation(ref TIMEZONEINFORMATION timeZoneInformation);

        [DllImport("coredll.dll", EntryPoint = "SetLocalTime")]
        private static extern bool SetLocalTimeCE(ref SYSTEMTIME localTime);

        [DllImport("Kernel32.dll")]
        private static extern bool SetLocalTime(ref SYSTEMTIME localTime);

        [DllImport("coredll.dll", EntryPoint = "GetLocalTime")]
        private static extern void GetLocalTimeCE(ref SYSTEMTIME localTime);

        [DllImport("Kernel32.dll")]
        private static extern void GetLocalTime(ref SYSTEMTIME localTime);

        [DllImport("coredll.dll", EntryPoint = "GetTickCount")]
        private static extern uint GetTickCountCE();

        [DllImport("Kernel32.dll", EntryPoint = "GetTickCount")]
        private static extern uint GetTickCountDesktop();

        /// <summary>
        /// Milliseconds since the system started, as an unsigned 32-bit count that wraps to 0 after
        /// about 49.7 days; a difference taken with unsigned subtraction stays correct across one
        /// wrap.
        /// </summary>
        public static uint GetTickCount()
        {
            // Platform specific: PocketPC
            if (Environment.OSVersion.Platform == PlatformID.WinCE)
                return GetTickCountCE();
            return GetTickCountDesktop();
        }
        #endregion

        #region API methods
        /// <summary>
        /// Verifies the system time.
        /// </summary>
        /// <param name="desiredTime">The desired time.</param>
        /// <param name="allowedTimeDifferece">In seconds.</param>
        public static void VerifySystemTime(DateTime desiredTime, int allowedTimeDifferece)
        {
            // Discards whether an adjustment was made.
            TryVerifySystemTime(desiredTime, allowedTimeDifferece);
        }

        /// <summary>
        /// Verifies the system time, returns true if it made an adjustment.
        /// </summary>
        /// <param name="allowedTimeDifferece">In seconds.</param>
        public static bool TryVerifySystemTime(DateTime desiredTime, int allowedTimeDifferece)
        {
            // desiredTime is compared with UtcNow, so it must be UTC. Example: desired 12:00:10,
            // now 12:00:00 and allowed 5 give 10 > 5, so the clock is set; a gap of exactly 5
            // seconds is left alone.
            TimeSpan span = desiredTime - DateTime.UtcNow;
            if (Math.Abs(span.TotalSeconds) > allowedTimeDifferece)
            {
                SYSTEMTIME time = new SYSTEMTIME(desiredTime);
                // Platform specific: PocketPC
                if (Environment.OSVersion.Platform == PlatformID.WinCE)
                    SetSystemTimeCE(ref time);
                else
                    SetSystemTime(ref time);

                // True means a set was attempted; the native call returns no status.
                return true;
            }
            return false;
        }

		/// <summary>
        /// Sets the System Time.
		/// </summary>
		/// <param name="desiredTime">The desired time.</param>
		public static void SetSystemTime(DateTime desiredTime)
		{
            // Sets the clock unconditionally and expects UTC, as TryVerifySystemTime does;
            // SetSystemTime(ref time) resolves to the native import through its ref parameter, not
            // to this method.
            SYSTEMTIME time = new SYSTEMTIME(desiredTime);
            // Platform specific: PocketPC
            if (Environment.OSVersion.Platform == PlatformID.WinCE)
                SetSystemTimeCE(ref time);
            else
                SetSystemTime(ref time);
		}

        /// <summary>
        /// Sets the local time.
        /// </summary>
        /// <param name="desiredTime">The desired time.</param>
        public static bool SetLocalTime(DateTime desiredTime)
        {
            // desiredTime is taken as local time; the method returns the native result, which is
            // false when the call fails.
            SYSTEMTIME localTime = new SYSTEMTIME(desiredTime);

            bool success = true;
            // Platform specific: PocketPC
            if (Environment.OSVersion.Platform == PlatformID.WinCE)
                success = SetLocalTimeCE(ref localTime);
            else
                success = SetLocalTime(ref localTime);

            return success;
        }

        /// <summary>
        /// Gets the today.
        /// </summary>
        public static DateTime GetToday()
        {
            // Drops the time of day, leaving the local date at midnight.
            DateTime dt = TimeUtil.GetLocalTime();
            return new DateTime(dt.Year, dt.Month, dt.Day);
        }

        /// <summary>
        /// Gets the local time.
        /// </summary>
        public static DateTime GetLocalTime()
        {
            SYSTEMTIME st = new SYSTEMTIME();
            // Platform specific: PocketPC
            if (Environment.OSVersion.Platform == PlatformID.WinCE)
                TimeUtil.GetLocalTimeCE(ref st);
            else
                TimeUtil.GetLocalTime(ref st);

            // Milliseconds are dropped, and the result has DateTimeKind.Unspecified.
            return new DateTime(st.Year,st.Month,st.Day,st.Hour,st.Minute,st.Second);
        }

        /// <summary>
        /// Gets the system time.
        /// </summary>
        public static DateTime GetSystemTime()
        {
            SYSTEMTIME st = new SYSTEMTIME();
            // Platform specific: PocketPC
            if (Environment.OSVersion.Platform == PlatformID.WinCE)
                TimeUtil.GetSystemTimeCE(ref st);
            else
                TimeUtil.GetSystemTime(ref st);

            // Same conversion as GetLocalTime, but the fields hold UTC even though the DateTime is
            // not marked as UTC.
            return new DateTime(st.Year, st.Month, st.Day, st.Hour, st.Minute, st.Second);
        }

        /// <summary>
        /// Sets the time zone.
        /// </summary>
        /// <param name="timeZone">The time zone.</param>
        public static bool SetTimeZone(TIMEZONEINFORMATION_EXTENDED timeZone)
        {
            bool success = false;
            // An entry with an empty Display is rejected without a native call and returns false;
            // a null Display throws here, outside the try.
            if (!timeZone.Display.Equals(string.Empty))
            {
                TIMEZONEINFORMATION tz = new TIMEZONEINFORMATION(timeZone.Bias,
                                    timeZone.StandardName, timeZone.StandardDate, timeZone.StandardBias,
                                    timeZone.DaylightName, timeZone.DaylightDate, timeZone.DaylightBias);

                // Platform specific: PocketPC
                try
                {
                    // Any exception is swallowed, and success keeps its last value.
                    if (Environment.OSVersion.Platform == PlatformID.WinCE)
                        success = SetTimeZoneInformationCE(ref tz);
                    else
                        success = SetTimeZoneInformation(ref tz);

                    // Flushes HKLM so pending registry changes are written out.
                    Registry.LocalMachine.Flush();
                }
                catch
                {
                    // ignored
                }
            }
            return success;
        }

        public static TIMEZONEINFORMATION GetCurrentTimeZone()
        {
            // A zeroed struct is returned if the call throws; the native return code is not
            // checked.
            TIMEZONEINFORMATION tz = new TIMEZONEINFORMATION();
            try
            {
                // Platform specific: PocketPC
                if (Environment.OSVersion.Platform == PlatformID.WinCE)
                    TimeUtil.GetTimeZoneInformationCE(ref tz);
                else
                    TimeUtil.GetTimeZoneInformation(ref tz);
            }
            catch
            {
                // ignored
            }
            return tz;
        }

        /// <summary>
        /// On CE the Time Zones key sits directly under HKLM; on the desktop it is under the
        /// Windows NT CurrentVersion path.
        /// </summary>
        private static string TimeZonesKeyPath()
        {
            // Platform specific: PocketPC
            if (Environment.OSVersion.Platform == PlatformID.WinCE)
                return "Time Zones";
            return "SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\Time Zones";
        }

        /// <summary>
        /// Gets the TZI struct from the registry.
        /// </summary>
        private static TZI GetRegistryTZI(string timeZone)
        {
            // Stays zeroed when the subkey is missing or the TZI value is not exactly
            // Marshal.SizeOf(TZI) bytes long.
            TZI tzi = new TZI();
            using (RegistryKey keys = Registry.LocalMachine.OpenSubKey(TimeZonesKeyPath() + "\\" + timeZone))
            {
                if (keys != null)
                {
                    var dataBytes = (byte[])keys.GetValue("TZI");
                    if (dataBytes.Length == Marshal.SizeOf(tzi))
                    {
                        // Pinned so the garbage collector cannot move the array while
                        // PtrToStructure reads from its address; the Free in the finally releases
                        // the pin on every path.
                        GCHandle gchData = GCHandle.Alloc(dataBytes, GCHandleType.Pinned);
                        try
                        {
                            tzi = (TZI)Marshal.PtrToStructure(gchData.AddrOfPinnedObject(), typeof(TZI));
                        }
                        catch
                        {
                            // ignored
                        }
                        finally
                        {
                            gchData.Free();
                        }
                    }
                }
            }
            return tzi;
        }

        public static List<TIMEZONEINFORMATION_EXTENDED> GetTimeZones()
        {
            List<TIMEZONEINFORMATION_EXTENDED> times = new List<TIMEZONEINFORMATION_EXTENDED>();
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(TimeZonesKeyPath()))
            {
                // Each subkey must have Std, Dlt and Display values; calling ToString on a missing
                // one throws and ends the listing.
                foreach (var subKey in key.GetSubKeyNames())
                {
                    using (RegistryKey std = key.OpenSubKey(subKey))
                    {
                        TIMEZONEINFORMATION_EXTENDED time = new TIMEZONEINFORMATION_EXTENDED();
                        time.StandardName = std.GetValue("Std").ToString();
                        time.DaylightName = std.GetValue("Dlt").ToString();
                        time.Display = std.GetValue("Display").ToString();

                        // The TZI is looked up by the subkey name.
                        TZI tzi = GetRegistryTZI(subKey);

                        // Bias values and transition dates come from the binary TZI; a zeroed TZI
                        // leaves all of them at 0.
                        time.Bias = tzi.Bias;
                        time.DaylightBias = tzi.DaylightBias;
                        time.DaylightDate = tzi.DaylightDate;
                        time.StandardBias = tzi.StandardBias;
                        time.StandardDate = tzi.StandardDate;
                        times.Add(time);
                        std.Close();
                    }
                }
                key.Close();
            }

            return times;
        }



        #endregion
    }
}
