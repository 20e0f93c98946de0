/*
 * Enumerations shared across the API: the kind of value a card element holds, finger positions,
 * user field kinds, PIV key slots and logging levels.
 */
using System;

namespace Evsator.PIVCheckAPI {
    public enum ElementType {
        String,
        DateTime,
        Bytes,
        Image,
        Empty
    }
    public enum FingerType {
        LeftIndex,
        LeftLittle,
        LeftMiddle,
        LeftRing,
        LeftThumb,
        RightIndex,
        RightLittle,
        RightMiddle,
        RightRing,
        RightThumb,
        /// <summary>
        /// AnyFinger follows the ten specific fingers, so its underlying value is 10.
        /// </summary>
        AnyFinger
    }
    public enum UserFieldType {
        Text,
        Choice,
        /// <summary>
        /// String and Dropdown reuse the values of Text and Choice, so each alias compares equal to
        /// the member it names.
        /// </summary>
        String = Text,
        Dropdown = Choice
    }
    public enum KeyIdentifier {
        PIVAuthentication,
        KeyManagement,
        DigitalSignature,
        CardAuthentication
    }
    public enum LogLevel {
        Off,
        Info,
        Debug
    }

}
