using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Net;

namespace TorriBex.Net.VoIP
{
    /// <summary>
    /// Provides VoIP client encrypted communication
    /// </summary>
    public class VoIPClient
    {
        /// <summary>
        /// Zero means no current call; incoming calls and MakeCall set it, and the call-ended
        /// callback clears it.
        /// </summary>
        int sessionHandle;
      
        /// <summary>
        /// Static fields keep the callback delegates reachable so the garbage collector cannot
        /// collect them while native code holds pointers to them.
        /// </summary>
        static UnsafeNativeMethods.IncomingCallCallback incomingCall;
        static UnsafeNativeMethods.CallEndedCallback callEnded;

        /// <summary>
        /// The delegates last handed to native code, kept reachable until they are replaced by
        /// the next registration.
        /// </summary>
        static UnsafeNativeMethods.IncomingCallCallback registeredIncomingCall;
        static UnsafeNativeMethods.CallEndedCallback registeredCallEnded;

        /// <summary>
        /// Initializes a new instance of the <see cref="VoIPClient"/> class
        /// </summary>
        public VoIPClient()
        {

            // Each new client overwrites these shared delegates, so the next Initialize registers the
            // instance created most recently.
            callEnded = CallEndedCallback;            
            incomingCall = IncomingCallCallback;

        }

        /// <summary>
        /// Occurs when there is an incoming call
        /// </summary>
        public event EventHandler<IncomingCallEventArgs> IncomingCall;

        /// <summary>
        /// Occurs when call is ended
        /// </summary>
        public event EventHandler<CallEndedEventArgs> CallEnded;


        /// <summary>
        /// True while a call handle is held, whether for an outgoing call or an incoming one.
        /// </summary>
        public bool IsConnected
        {
            get
            {
                return sessionHandle != 0;
            }
        }

        /// <summary>
        /// Initializes the VoIP engine
        /// </summary>
        public void Initialize()
        {
            int errorCode = UnsafeNativeMethods.Initialize();
            if (errorCode != 0)
            {
                throw new VoIPException("Failed to initialize the VoIP library", errorCode);
            }
            // Callbacks are registered only after the engine initializes successfully; a failed
            // Initialize throws before any callback is registered.
            registeredCallEnded = callEnded;
            registeredIncomingCall = incomingCall;
            UnsafeNativeMethods.SetCallEndedCallback(Marshal.GetFunctionPointerForDelegate(registeredCallEnded));
            UnsafeNativeMethods.SetIncomingCallCallback(Marshal.GetFunctionPointerForDelegate(registeredIncomingCall));

        }

        /// <summary>
        /// Shuts down the VoIP engine
        /// </summary>
        public void Shutdown()
        {
            UnsafeNativeMethods.Shutdown();
        }

        /// <summary>
        /// Places an outgoing call to the specified address
        /// </summary>
        /// <param name="address">the IP address of the callee</param>
        /// <param name="caller">the identifier of the caller</param>
        public void Call(IPAddress address, string caller)
        {
            Call(address.ToString(), caller);
        }

        /// <summary>
        /// Places an outgoing call to the specified address
        /// </summary>
        /// <param name="address">the IP address of the callee</param>
        /// <param name="caller">the identifier of the caller</param>
        public void Call(string address, string caller)
        {
            // On success the engine writes the new call handle directly into sessionHandle.
            int errorCode = UnsafeNativeMethods.MakeCall(address, caller, ref sessionHandle);
            if (errorCode != 0)
            {
                throw new VoIPException("Failed to make a call", errorCode);
            }
        }

        /// <summary>
        /// Accepts the current incoming call
        /// </summary>
        public void AcceptCall()
        {                    
            int errorCode = UnsafeNativeMethods.AnswerCall(sessionHandle);
            if (errorCode != 0)
            {
                throw new VoIPException("Failed to accept a call", errorCode);
            }
        }

        /// <summary>
        /// Ends the current incoming call
        /// </summary>
        public void RejectCall()
        {
            int errorCode = UnsafeNativeMethods.TerminateCall(sessionHandle, UnsafeNativeMethods.TermintateCallReason.Reject);
            if (errorCode != 0)
            {
                throw new VoIPException("Failed to reject a call", errorCode);
            }
        }
        
        /// <summary>
        /// Ends the current call
        /// </summary>
        public void Hangup()
        {
            int errorCode = UnsafeNativeMethods.TerminateCall(sessionHandle, UnsafeNativeMethods.TermintateCallReason.Normal);
            if (errorCode != 0)
            {
                throw new VoIPException("Failed to hang up a call", errorCode);
            }
        }

        private void IncomingCallCallback(int handle, string caller)
        {
            // The handle is stored before subscribers run, so AcceptCall or RejectCall called from
            // within the event act on this call.
            this.sessionHandle = handle;

            var callback = IncomingCall;
            if (callback != null)
            {
                var invocations = callback.GetInvocationList();
                // An incoming call is answered only through subscribers; with none, it is ended
                // immediately by Hangup.
                if (invocations != null && invocations.Count() > 0)
                {
                    callback(this, new IncomingCallEventArgs() { Caller = caller });
                    return;
                }
            }

            // If Hangup fails here, the VoIPException is caught so it does not leave the native callback.
            try
            {
                Hangup();
            }
            catch (VoIPException)
            {
            }
        }

        private void CallEndedCallback(int handle, uint reason)
        {
            var callback = CallEnded;
            if (callback != null)
            {
                var invocations = callback.GetInvocationList();
                if (invocations != null && invocations.Count() > 0)
                {                    
                    callback(this, new CallEndedEventArgs() { Reason = (int)reason });
                }
            }

            // The handle is cleared after subscribers run, so they still see IsConnected as true
            // while the event is handled.
            this.sessionHandle = 0;            
        }
    }
}
