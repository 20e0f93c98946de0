/*
 * Wraps native calls for process lookup, process termination and memory accounting, plus small
 * helpers for buffers, digit checks and the calling assembly's directory. IsProcessRunning and
 * KillProcessByName use the coredll/toolhelp entry points when Environment.OSVersion reports WinCE
 * and the kernel32 ones otherwise. Each takes a Toolhelp32 snapshot, walks it with the First/Next
 * pair and closes it in a finally block with the close call of the same platform. IsProcessRunning
 * is serialized through a shared lock object that WaitForLock enters and the caller releases.
 * KillProcessByName hands every matching entry to KillProcessById, which repeats the kill a set
 * number of times.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Globalization;

namespace TorriBex.Utility
{
    public static class MiscUtility
    {
        /// <summary>
        /// Receives one region description from VirtualQuery; the fields are sequential and in the
        /// native order, so reordering them would shift what the call writes into each field.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        private struct MEMORY_BASIC_INFORMATION
        {
            internal IntPtr BaseAddress;
            internal IntPtr AllocationBase;
            internal int AllocationProtect;
            internal int RegionSize;
            internal int State;
            internal int Protect;
            internal int Type;
        };

        /// <summary>
        /// Region state a VirtualQuery result must have for GetProcessCommittedMemory to count it.
        /// </summary>
        private const int MEM_COMMIT = 0x1000;
        private const int MEM_RESERVE = 0x2000;
        private const int MEM_RESET = 0x80000;
        /// <summary>
        /// Allocation protections whose regions GetProcessCommittedMemory leaves out of its sum.
        /// </summary>
        private const int PAGE_EXECUTE_READ = 0x20;
        private const int PAGE_EXECUTE_READWRITE = 0x40;
        private const int PAGE_EXECUTE_WRITECOPY = 0x80;
        /// <summary>
        /// Same length as the SizeConst of szExeFile in both process entry structs.
        /// </summary>
        public const int MAX_PATH = 260;

        #region P/Invoke enums and structs
        [Flags]
        private enum ProcessAccessFlags : uint
        {
            All = 0x001F0FFF,
            Terminate = 0x00000001,
            CreateThread = 0x00000002,
            VMOperation = 0x00000008,
            VMRead = 0x00000010,
            VMWrite = 0x00000020,
            DupHandle = 0x00000040,
            SetInformation = 0x00000200,
            QueryInformation = 0x00000400,
            Synchronize = 0x00100000
        }

        /// <summary>
        /// Desktop process entry filled by Process32First and Process32Next; dwSize must hold this
        /// struct's marshalled size before the first call, and szExeFile is read from an inline
        /// 260-character buffer.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        public struct PROCESSENTRY32
        {
            public uint dwSize;
            public uint cntUsage;
            public uint th32ProcessID;
            public uint th32DefaultHeapID;
            public uint th32ModuleID;
            public uint cntThreads;
            public uint th32ParentProcessID;
            public uint pcPriClassBase;
            public uint dwFlags;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string szExeFile;
        };

        /// <summary>
        /// CE variant with two trailing uint fields, used only with the toolhelp.dll entry points;
        /// its own marshalled size goes into dwSize, so the two entry structs are not
        /// interchangeable.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        public struct PROCESSENTRY32CE
        {
            public uint dwSize;
            public uint cntUsage;
            public uint th32ProcessID;
            public uint th32DefaultHeapID;
            public uint th32ModuleID;
            public uint cntThreads;
            public uint th32ParentProcessID;
            public uint pcPriClassBase;
            public uint dwFlags;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string szExeFile;
            public uint th32MemoryBase;
            public uint th32AccessKey;
        };

        /// <summary>
        /// Only Process is passed here, which asks CreateToolhelp32Snapshot for the process list;
        /// with that flag the process ID argument of 0 is ignored.
        /// </summary>
        [Flags]
        private enum SnapshotFlags : uint
        {
            HeapList = 0x00000001,
            Process = 0x00000002,
            Thread = 0x00000004,
            Module = 0x00000008,
            Module32 = 0x00000010,
            Inherit = 0x80000000,
            All = 0x0000001F
        } 
        #endregion

        [DllImport("kernel32.dll")]
        static extern IntPtr OpenProcess(ProcessAccessFlags desiredAccess, [MarshalAs(UnmanagedType.Bool)] bool inheritHandle, int processId); 
        [DllImport("coredll.dll", EntryPoint = "OpenProcess", SetLastError = true)]
        static extern IntPtr OpenProcessCE(ProcessAccessFlags desiredAccess, [MarshalAs(UnmanagedType.Bool)] bool inheritHandle, int processId);
        [DllImport("kernel32.dll", SetLastError = true)]
        static extern bool TerminateProcess(IntPtr process, uint exitCode);
        [DllImport("coredll.dll", EntryPoint = "TerminateProcess", SetLastError = true)]
        static extern bool TerminateProcessCE(IntPtr process, uint exitCode);

        /// <summary>
        /// Each native function is bound twice, once from the desktop library and once from the CE
        /// library under an entry-point alias. Callers choose by PlatformID.WinCE, because each DLL
        /// exists only on its own platform.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        static extern IntPtr CreateToolhelp32Snapshot([In]SnapshotFlags flags, [In]uint toolhelp32ProcessID);
        [DllImport("toolhelp.dll", EntryPoint = "CreateToolhelp32Snapshot", SetLastError = true)]
        static extern IntPtr CreateToolhelp32SnapshotCE([In]SnapshotFlags flags, [In]uint toolhelp32ProcessID);
        /// <summary>
        /// On CE a snapshot is released with this call rather than CloseHandle, matching the CE
        /// call that created it.
        /// </summary>
        [DllImport("toolhelp.dll", SetLastError = true)]
        static extern bool CloseToolhelp32Snapshot(IntPtr handle);
        [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        static extern bool Process32First([In]IntPtr snapshot, ref PROCESSENTRY32 lppe);
        [DllImport("toolhelp.dll", EntryPoint = "Process32First", CharSet = CharSet.Auto, SetLastError = true)]
        static extern bool Process32FirstCE([In]IntPtr snapshot, ref PROCESSENTRY32CE lppe);
        [DllImport("kernel32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        static extern bool Process32Next([In]IntPtr snapshot, ref PROCESSENTRY32 lppe);
        [DllImport("toolhelp.dll", EntryPoint = "Process32Next", CharSet = CharSet.Auto, SetLastError = true)]
        static extern bool Process32NextCE([In]IntPtr snapshot, ref PROCESSENTRY32CE lppe);

        [DllImport("kernel32.dll", SetLastError = true)]
        static extern bool CloseHandle([In] IntPtr objectHandle);
        [DllImport("coredll.dll", EntryPoint = "CloseHandle", SetLastError = true)]
        static extern bool CloseHandleCE([In] IntPtr objectHandle);

        /// <summary>
        /// Bound only to coredll, with no desktop counterpart; the return is the number of bytes
        /// written to lpBuffer, and 0 ends the scan in GetProcessCommittedMemory.
        /// </summary>
        [DllImport("coredll")]
        private static extern int VirtualQuery(IntPtr lpAddress, ref MEMORY_BASIC_INFORMATION lpBuffer, int dwLength);

        /// <summary>
        /// Shared by all IsProcessRunning calls so that only one of them walks a snapshot at a
        /// time; it is entered through WaitForLock instead of a lock statement so the wait is
        /// bounded.
        /// </summary>
        private static object processCheckLocker = new object();

        /// <summary>
        /// Wait for lock with retry
        /// </summary>
        /// <param name="timeout">Timeout in milliseconds</param>
        /// <param name="sleep">Thread sleep in milliseconds</param>
        private static void WaitForLock(object locker, int timeout, int sleep)
        {
            // UTC start time, so daylight-saving shifts of local time do not stretch or cut the
            // timeout.
            DateTime startTime = DateTime.UtcNow;

            // Polls with non-blocking TryEnter; on success the monitor stays held and the caller
            // must call Monitor.Exit. Example: with a timeout of 15000 and a sleep of 500, the
            // lock is retried about 30 times before the exception.
            while (!Monitor.TryEnter(locker))
            {
                // still waiting, check timeout
                if ((startTime.AddMilliseconds(timeout)) > DateTime.UtcNow)
                {
                    // check again after sleeping
                    Thread.Sleep(sleep);
                }
                else
                {
                    // timeout
                    throw new Exception("Unable to obtain lock.");
                }
            }

            // lock obtained
        }

        /// <summary>
        /// Checks to see if the process is running
        /// </summary>
        /// <param name="processName">File name of the process executable.</param>
        public static bool IsProcessRunning(string processName)
        {
            // Taken outside the try, so a timeout exception never reaches the finally and
            // Monitor.Exit is not called on a lock this thread does not hold.
            WaitForLock(processCheckLocker, 15000, 500);

            try
            {
                bool found = false;
                IntPtr snapshot = IntPtr.Zero;

                // Any exception in the native walk is swallowed, and the result is whatever found
                // held at that point; the finally still closes the snapshot.
                try
                {
                    // Create snapshot of the processes
                    // Platform specific: PocketPC
                    if (Environment.OSVersion.Platform == PlatformID.WinCE)
                        snapshot = CreateToolhelp32SnapshotCE(SnapshotFlags.Process, 0);
                    else
                        snapshot = CreateToolhelp32Snapshot(SnapshotFlags.Process, 0);

                    // Only a nonzero handle is walked or closed.
                    if (snapshot != IntPtr.Zero)
                    {
                        // Platform specific: PocketPC
                        if (Environment.OSVersion.Platform == PlatformID.WinCE)
                        {
                            PROCESSENTRY32CE procEntry = new PROCESSENTRY32CE();
                            // Must be set before Process32FirstCE, which uses it to check the size
                            // of the struct it was given.
                            procEntry.dwSize = (uint)Marshal.SizeOf(typeof(PROCESSENTRY32CE));

                            if (Process32FirstCE(snapshot, ref procEntry))
                            {
                                do
                                {
                                    string currentName = procEntry.szExeFile;
                                    // Whole-name comparison ignoring case: with processName
                                    // "notepad.exe" an entry "NOTEPAD.EXE" matches, but "notepad"
                                    // alone does not, unlike the substring match in
                                    // KillProcessByName.
                                    if (string.Compare(currentName, processName, true) == 0)
                                    {
                                        found = true;
                                        break;
                                    }
                                } while (Process32NextCE(snapshot, ref procEntry));
                            }
                        }
                        else
                        {
                            PROCESSENTRY32 procEntry = new PROCESSENTRY32();
                            procEntry.dwSize = (uint)Marshal.SizeOf(typeof(PROCESSENTRY32));

                            if (Process32First(snapshot, ref procEntry))
                            {
                                do
                                {
                                    string currentName = procEntry.szExeFile;
                                    if (string.Compare(currentName, processName, true) == 0)
                                    {
                                        found = true;
                                        break;
                                    }
                                } while (Process32Next(snapshot, ref procEntry));
                            }
                        }
                    }
                }
                catch
                {
                    // ignored
                }
                finally
                {
                    // release snapshot
                    if (snapshot != IntPtr.Zero)
                    {
                        // Platform specific: PocketPC
                        if (Environment.OSVersion.Platform == PlatformID.WinCE)
                            CloseToolhelp32Snapshot(snapshot);
                        else
                            CloseHandle(snapshot);
                    }
                }

                // Stays false when no snapshot was taken, the list was empty, or an exception was
                // swallowed before a match.
                return found;
            }
            finally
            {
                // Releases the monitor that WaitForLock left held, both on return and on any
                // exception.
                Monitor.Exit(processCheckLocker);
            }
        }

        /// <summary>
        /// Kills all processes with the specified name
        /// </summary>
        /// <param name="processName">Name of the process without the file extension.</param>
        public static void KillProcessByName(string processName)
        {
            // Defaults: up to 5 kill attempts for each match, each waiting up to 2000 ms for the
            // exit.
            KillProcessByName(processName, 5, 2000);
        }

        /// <summary>
        /// Kills all processes with the specified name
        /// </summary>
        /// <param name="processName">Name of the process without the file extension.</param>
        /// <param name="killAttempts">Number of attemps to kill the process.</param>
        public static void KillProcessByName(string processName, int killAttempts, int killWaitTime)
        {
            IntPtr snapshot = IntPtr.Zero;

            // Exceptions from the walk or from KillProcessById are swallowed, which also stops the
            // walk at that entry, so later matches are not killed.
            try
            {
                // Create snapshot of the processes
                // Platform specific: PocketPC
                if (Environment.OSVersion.Platform == PlatformID.WinCE)
                    snapshot = CreateToolhelp32SnapshotCE(SnapshotFlags.Process, 0);
                else
                    snapshot = CreateToolhelp32Snapshot(SnapshotFlags.Process, 0);

                if (snapshot != IntPtr.Zero)
                {
                    // Platform specific: PocketPC
                    if (Environment.OSVersion.Platform == PlatformID.WinCE)
                    {
                        PROCESSENTRY32CE procEntry = new PROCESSENTRY32CE();
                        procEntry.dwSize = (uint)Marshal.SizeOf(typeof(PROCESSENTRY32CE));

                        if (Process32FirstCE(snapshot, ref procEntry))
                        {
                            do
                            {
                                // Substring match ignoring case, using invariant upper-casing so
                                // the result does not depend on the current culture: "note"
                                // matches both "NOTEPAD.EXE" and "MYNOTES.EXE". Every matching
                                // entry is killed, not only the first.
                                if (procEntry.szExeFile.ToUpper(CultureInfo.InvariantCulture).Contains(processName.ToUpper(CultureInfo.InvariantCulture)))
                                    KillProcessById((int)procEntry.th32ProcessID, killAttempts, killWaitTime);
                            } while (Process32NextCE(snapshot, ref procEntry));
                        }
                    }
                    else
                    {
                        PROCESSENTRY32 procEntry = new PROCESSENTRY32();
                        procEntry.dwSize = (uint)Marshal.SizeOf(typeof(PROCESSENTRY32));

                        if (Process32First(snapshot, ref procEntry))
                        {
                            do
                            {
                                if (procEntry.szExeFile.ToUpper(CultureInfo.InvariantCulture).Contains(processName.ToUpper(CultureInfo.InvariantCulture)))
                                    KillProcessById((int)procEntry.th32ProcessID, killAttempts, killWaitTime);
                            } while (Process32Next(snapshot, ref procEntry));
                        }
                    }
                }
            }
            catch
            {
                // ignored
            }
            finally
            {
                // release snapshot
                if (snapshot != IntPtr.Zero)
                {
                    // Platform specific: PocketPC
                    if (Environment.OSVersion.Platform == PlatformID.WinCE)
                        CloseToolhelp32Snapshot(snapshot);
                    else
                        CloseHandle(snapshot);
                }
            }
        }

        /// <summary>
        /// Kills a specific process id.
        /// </summary>
        /// <param name="processId">Process id of the process to kill.</param>
        /// <param name="killAttempts">Number of attemps to kill the process.</param>
        private static void KillProcessById(int processId, int killAttempts, int killWaitTime)
        {
            // GetProcessById throws if the process has already gone. That process is skipped so
            // the caller's walk goes on.
            Process process;
            try
            {
                process = Process.GetProcessById(processId);
            }
            catch (ArgumentException)
            {
                return;
            }
            // Disposing the Process object releases its handle once the attempts are finished.
            using (process)
            {
                // The loop always runs killAttempts times; once the process has exited, later
                // rounds only refresh and skip the kill. With the defaults 5 and 2000, a process
                // that never exits gets five Kill calls and up to 10 seconds of waiting in total.
                // A count of zero or less does nothing.
                for (int i = 0; i < killAttempts; i++)
                {
                    // Refresh discards cached process information before HasExited is read.
                    process.Refresh();
                    if (process.HasExited == false)
                    {
                        process.Kill();
                        // Returns after killWaitTime milliseconds even if the process is still
                        // alive; the next round then tries again.
                        process.WaitForExit(killWaitTime);
                    }
                }
            }
        }

        /// <summary>
        /// Sets all the values in the buffer to the value specified.
        /// </summary>
        /// <param name="buffer">Buffer to set.</param>
        /// <param name="value">Value to set in the buffer.</param>
        public static void MemSet(byte[] buffer, byte value)
        {
            // A null buffer throws NullReferenceException; an empty one is left unchanged.
            for (int i = 0; i < buffer.Length; i++)
            {
                buffer[i] = value;
            }
        }

		/// <summary>
		///  Checks whether the string contains only the digits 0 to 9.
		/// </summary>
		public static bool IsNumeric(string data)
        {
            // An empty string counts as numeric because the loop never runs; signs, decimal
            // points, spaces and non-ASCII digits all fail. A null string throws.
            for (int i = 0; i < data.Length; i++)
            {
                if ((((data[i] < '0') || (data[i] > '9'))))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Returns the directory of the calling assembly.
        /// </summary>
        public static string GetRunningDirectory()
        {
            try
            {
                // Gets the assembly whose method called GetRunningDirectory, not this utility
                // assembly.
                Assembly assembly = Assembly.GetCallingAssembly();
                string directory = assembly.GetName().CodeBase;
                if (!string.IsNullOrEmpty(directory))
                {
                    if (directory.StartsWith("file:///"))
                    {
                        directory = directory.Substring(8, directory.Length - 8);
                    }
                    // The cut is made at the last backslash or forward slash.
                    int lastSlash = directory.LastIndexOfAny(new char[] { '\\', '/' });
                    // In the example the cut leaves "C:/App"; a string with no slash at all is
                    // returned unchanged.
                    if (lastSlash >= 0)
                    {
                        directory = directory.Substring(0, lastSlash);
                    }
                    return directory;
                }

                return string.Empty;
            }
            catch(Exception)
            {
                // Any failure gives an empty string, the same result as an empty CodeBase.
                return string.Empty;
            }
        }

        /// <summary>
        /// Collects every process entry into a list using only the CE toolhelp entry points,
        /// whatever the platform. Each Add stores a copy of the struct, so reusing procEntry for
        /// the next call leaves earlier items unchanged. A failed snapshot or a swallowed exception
        /// gives an empty or partial list.
        /// </summary>
        internal static IEnumerable<PROCESSENTRY32CE> GetProcessInformation()
        {
            var procs = new List<PROCESSENTRY32CE>();

            IntPtr snapshot = IntPtr.Zero;

            try
            {
                snapshot = CreateToolhelp32SnapshotCE(SnapshotFlags.Process, 0);
                if (snapshot != IntPtr.Zero)
                {
                    PROCESSENTRY32CE procEntry = new PROCESSENTRY32CE();
                    procEntry.dwSize = (uint)Marshal.SizeOf(typeof(PROCESSENTRY32CE));

                    if (Process32FirstCE(snapshot, ref procEntry))
                    {
                        do
                        {
                            procs.Add(procEntry);
                        } while (Process32NextCE(snapshot, ref procEntry));
                    }
                }
            }
            catch
            {
                // ignored
            }
            finally
            {
                // release snapshot
                if (snapshot != IntPtr.Zero)
                    CloseToolhelp32Snapshot(snapshot);
            }

            return procs;
        }

        /// <summary>
        /// Sums the sizes of committed regions whose allocation protection is not one of the three
        /// executable values, from baseAddress up to baseAddress + 0x40000000. VirtualQuery
        /// describes the region that contains the address, and the loop moves on by its RegionSize.
        /// Example: starting at 0x10000, a committed read-write region of 0x1000, a reserved region
        /// of 0x2000 and a committed execute-read region of 0x3000 give 0x1000.
        /// </summary>
        internal static int GetProcessCommittedMemory(int baseAddress)
        {
            int mem = 0, region = baseAddress, baseAddressMax = baseAddress + 0x40000000;

            while (region < baseAddressMax)
            {
                MEMORY_BASIC_INFORMATION memInfo = new MEMORY_BASIC_INFORMATION();
                int bytesReturned = VirtualQuery((IntPtr)region, ref memInfo, Marshal.SizeOf(memInfo));
                if (bytesReturned == 0)
                {
                    // end of valid memory region
                    break;
                }

                // The test uses AllocationProtect, the protection given when the region was
                // allocated, not the current Protect value.
                if (memInfo.State == MEM_COMMIT &&
                    memInfo.AllocationProtect != PAGE_EXECUTE_READ &&
                    memInfo.AllocationProtect != PAGE_EXECUTE_READWRITE &&
                    memInfo.AllocationProtect != PAGE_EXECUTE_WRITECOPY)
                {
                    mem += memInfo.RegionSize;
                }

                region += memInfo.RegionSize;
            }

            return mem;
        }
    }
}
