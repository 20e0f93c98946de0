/*
 * Contract for a connected card: transactions, reconnect, disconnect and APDU exchange through
 * Transmit, plus details such as the answer-to-reset and PIN pad support.
 */
namespace Evsator.Commons.SmartCards
{
    using System;

    public interface ICard : IDisposable
    {
        void BeginTransaction();
        void CancelTransaction();
        void Disconnect(CardDispositions disposition);
        void EndTransaction(CardDispositions disposition);
        void Reconnect(CardShareTypes shareType, CardProtocols protocol);
        TransmitResult Transmit(TransmitParameters parameters);

        /// <summary>
        /// Native card handle of the connection.
        /// </summary>
        nint Handle { get; }

        CardProtocols Protocol { get; }

        CardShareTypes ShareType { get; }
        bool UsingContactInterface { get; }
        byte[] AnswerToReset { get; }
        bool ProvidesPinPad { get; }
        int VerifyPin(bool byteMarker);
    }
}
