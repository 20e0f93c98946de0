/*
 * Smart card contracts: a manager lists readers, raises insert and remove events, and connects by
 * reader name to an ISmartCard. That card can be unlocked with a PIN, read element by element,
 * verified and used to sign data.
 */
using System;

namespace Evsator.PIVCheckAPI {
    public interface ISmartCardManager {
        string[] Readers { get; }
        event CardEvent CardInserted;
        event CardEvent CardRemoved;
        ISmartCard Connect(string name);
        bool DoesReaderProvidePin(string name);
    }
    /// <summary>
    /// Extends IDisposable, so callers should dispose a connected card when they are done with it.
    /// </summary>
    public interface ISmartCard : IDisposable {
        Applet Applet { get; set; }
        void Unlock(string pin);
        string[] Elements { get; }
        ICardElement Read(string elementName);
        CredentialData GetCredential();
        void Verify();
        void VerifyChuid();
        void VerifyCard(bool cardAuthenticationKey);
        byte[] SignData(KeyIdentifier keyIdentifier, byte[] data);
        byte[] ConvertFascn(string fascn);
    }
    public interface ICardElement {
        string Name { get; }
        /// <summary>
        /// Value is typed as object; Type indicates which ElementType it holds.
        /// </summary>
        object Value { get; }
        ElementType Type { get; }
    }

}
