using System;

namespace TorriBex.Messaging.RalleTix2
{
    /// <summary>
    /// Active: the client sends a request and reads the reply. Passive: the client waits for the
    /// emulator's commands and answers them.
    /// </summary>
    public enum EmulatorTCPWorkMode
    {
        Active,
        Passive,
    }

    /// <summary>
    /// Message ids of the reader emulator protocol, kept apart from the device ids.
    /// </summary>
    public static class MessageID
    {
        public const UInt32 Success = 0x9000;
        public const UInt32 EmulatorCreateReader = 0x9001;
        public const UInt32 EmulatorOpenReader = 0x9002;
        public const UInt32 EmulatorCloseReader = 0x9003;
        public const UInt32 EmulatorListReaders = 0x9004;
        public const UInt32 EmulatorExchangeAPDU = 0x9005;
        public const UInt32 EmulatorInsertCard = 0x9006;
        public const UInt32 EmulatorRemoveCard = 0x9007;
        public const UInt32 DetectorLongDistance = 0x9008;
    }

    /// <summary>
    /// Data element tags of the reader emulator protocol.
    /// </summary>
    public static class ProtocolDataTag
    {
        public const UInt16 Byte = 0x0001;
    }
}
