/*
 * P/Invoke declarations for the PC/SC functions in winscard.dll. Each one returns the native
 * status as SCardReturnCodes and passes contexts and card handles as nint. The class only declares
 * the calls, and callers such as CardContext check the codes and then log or throw.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Evsator.Commons.SmartCards.Interop {

#pragma warning disable

    internal class SCardLibrary {

        /// <summary>
        /// Starting a transaction gives this connection exclusive use of the card until the
        /// matching end or cancel call.
        /// </summary>
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardBeginTransaction(nint hCard);
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardCancel(nint hContext);
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardCancelTransaction(nint hCard);
        /// <summary>
        /// On success, phCard holds the new card handle and pdwActiveProtocol holds the negotiated
        /// protocol.
        /// </summary>
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardConnect(nint hContext, string szReader, SCardShareTypes dwShareMode, SCardProtocols dwPreferredProtocols, out nint phCard, out SCardProtocols pdwActiveProtocol);
        /// <summary>
        /// Sends a control code to the reader driver rather than to the card. lpBytesReturned tells
        /// how much of lpOutBuffer was filled.
        /// </summary>
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardControl(nint hCard, SCardControlCodes dwControlCode, byte[] lpInBuffer, uint nInBufferSize, byte[] lpOutBuffer, uint nOutBufferSize, out uint lpBytesReturned);
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardDisconnect(nint hCard, SCardDispositions dwDisposition);
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardEndTransaction(nint hCard, SCardDispositions dwDisposition);
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardEstablishContext(SCardScopes dwScope, nint pvReserved1, nint pvReserved2, out nint phContext);
        /// <summary>
        /// pcbAttrLen goes in as the buffer size and comes back as the attribute length.
        /// </summary>
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardGetAttrib(nint hCard, SCardAttributes dwAttrId, byte[] pbAttr, ref uint pcbAttrLen);
        /// <summary>
        /// The state array is marshalled in and out, with its length taken from cReaders, so the
        /// native dwEventState updates reach the caller's array. PollOnce reads its changes from
        /// this.
        /// </summary>
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardGetStatusChange(nint hContext, uint dwTimeout, [In, Out, MarshalAs(UnmanagedType.LPArray, SizeParamIndex=3)] SCardReaderState[] rgReaderStates, uint cReaders);
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardIsValidContext(nint hContext);
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardListReaderGroups(nint hContext, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex=2)] char[] mszGroups, out uint pcchGroups);
        /// <summary>
        /// Pass a null buffer to get only the required length in chars, terminators included.
        /// </summary>
        // Unicode, as Auto is on Windows: Mono marshals an Auto char[] as ANSI and copies nothing back.
        [DllImport("winscard.dll", CharSet = CharSet.Unicode)]
        internal static extern SCardReturnCodes SCardListReaders(nint hContext, string mszGroups, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex=3)] char[] mszReaders, out uint pcchReaders);
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardForgetReader(nint hContext, [MarshalAs(UnmanagedType.LPArray)] char[] szReaderName);
        /// <summary>
        /// Reconnects an open card handle with a new share mode and protocol and applies the
        /// initialization action to the card. The protocol now in effect comes back in
        /// pdwActiveProtocol.
        /// </summary>
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardReconnect(nint hCard, SCardShareTypes dwShareMode, SCardProtocols dwPreferredProtocols, SCardInitializationTypes dwInitialization, out SCardProtocols pdwActiveProtocol);
        [DllImport("winscard.dll", CharSet=CharSet.Auto)]
        internal static extern SCardReturnCodes SCardReleaseContext(nint hContext);
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardSetAttrib(nint hCard, uint dwAttrId, byte[] pbAttr, uint cbAttrLen);
        /// <summary>
        /// The reader names, state, protocol and ATR come back through the out parameters, and
        /// pcbAtrLen reports how many bytes of pbAtr were filled.
        /// </summary>
        [DllImport("winscard.dll", CharSet = CharSet.Auto)]
        internal static extern SCardReturnCodes SCardStatus(nint hCard, StringBuilder mszReaderNames, out uint pcchReaderLen, out uint pdwState, out SCardProtocols pdwProtocol, byte[] pbAtr, out uint pcbAtrLen);
        /// <summary>
        /// pcbRecvLength goes in as the receive buffer's capacity and comes back as the number of
        /// bytes received. SizeParamIndex=6 ties the marshalled array length to it.
        /// </summary>
        [DllImport("winscard.dll", CharSet=CharSet.Auto)]
        internal static extern SCardReturnCodes SCardTransmit(nint hCard, ref SCardIORequest pioSendPci, byte[] pbSendBuffer, uint cbSendLength, ref SCardIORequest pioRecvPci, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex=6)] byte[] pbRecvBuffer, ref uint pcbRecvLength);

    }
}
