/*
 * Contract that CardContext fulfils: reader listing, card connection, cancellation, and insert and
 * remove events. Dispose releases the native context.
 */
namespace Evsator.Commons.SmartCards
{
    using System;
    using System.Collections.Generic;

    public interface ICardContext : IDisposable
    {
        event EventHandler<CardEventArgs> CardInserted;
        event EventHandler<CardEventArgs> CardRemoved;
        void Cancel();
        ICard Connect(string readerName, CardShareTypes shareType, CardProtocols protocol);

        IList<ICard> Cards { get; }

        IList<string> Readers { get; }

        CardScopes Scope { get; }

        bool IsValid { get; }
    }
}
