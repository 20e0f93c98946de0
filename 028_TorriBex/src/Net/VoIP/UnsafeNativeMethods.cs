/*
 * Declares the voipext.dll entry points behind VoIPClient: starting and stopping the engine,
 * placing, answering and ending calls, and registering callbacks. VoIPClient treats any nonzero
 * Int32 result as failure and throws VoIPException carrying that code.
 */
using System;
using System.Runtime.InteropServices;

namespace TorriBex.Net.VoIP
{
    internal class UnsafeNativeMethods
    {
        [DllImport("voipext.dll")]
        internal static extern Int32 Initialize();

        [DllImport("voipext.dll")]
        internal static extern Int32 Shutdown();

        [DllImport("voipext.dll")]
        internal static extern Int32 AnswerCall(Int32 handle);

        [DllImport("voipext.dll")]
        internal static extern Int32 TerminateCall(Int32 handle, TermintateCallReason reason);
        
        /// <summary>
        /// Takes a pointer made by Marshal.GetFunctionPointerForDelegate, so the delegate must stay
        /// referenced while native code can still invoke it.
        /// </summary>
        [DllImport("voipext.dll")]
        internal static extern void SetIncomingCallCallback(System.IntPtr callback);

        [DllImport("voipext.dll")]
        internal static extern void SetCallEndedCallback(System.IntPtr callback);

        /// <summary>
        /// The handle is passed by reference so native code can write back the session handle that
        /// VoIPClient stores.
        /// </summary>
        [DllImport("voipext.dll")]
        internal static extern int MakeCall(string address, string caller, ref int handle);


        /// <summary>
        /// VoIPClient passes Reject when refusing a call and Normal when hanging up.
        /// </summary>
        internal enum TermintateCallReason : int
        {
            Normal = 0,
            DND = 1,
            Busy = 2,
            Reject = 3,
            Timeout = 4,
            Shutdown = 5,
            InsuffecientSecurityLevel = 6,
            NotSupported = 7,
        }

        internal delegate void IncomingCallCallback(int handle, string caller);
        
        internal delegate void CallEndedCallback(int handle, uint reason);
    }
}
