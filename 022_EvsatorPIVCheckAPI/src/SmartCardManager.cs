/*
 * Owns one smart-card context: it lists readers, opens cards and relays the context's insertion
 * and removal notifications as CardEvent calls carrying the reader name. Failures of the
 * underlying calls are rethrown as this API's exceptions with the original message.
 */
using System;
using System.Collections.Generic;
using Evsator.Commons.SmartCards;

namespace Evsator.PIVCheckAPI
{
    internal class SmartCardManager : ISmartCardManager
    {
        private ICardContext context;

        internal SmartCardManager()
        {
            try
            {
                context = new CardContextFactory().EstablishContext();

                // The handlers read CardInserted and CardRemoved when a notification fires, so
                // subscribers added after construction are reached; with no subscribers, nothing
                // happens.
                context.CardInserted += (sender, e) =>
                {
                    if (CardInserted != null)
                        CardInserted(e.ReaderName);
                };

                context.CardRemoved += (sender, e) =>
                {
                    if (CardRemoved != null)
                        CardRemoved(e.ReaderName);
                };
            }
            catch (Exception e)
            {
                throw new SmartCardException("Could not initialize smart card manager: " + e.Message);
            }
        }

        #region ISmartCardManager Members

        public string[] Readers
        {
            get
            {
                try
                {
                    return new List<string>(context.Readers).ToArray();
                }
                catch (Exception e)
                {
                    throw new SmartCardException("Could not get readers: " + e.Message);
                }
            }
        }

        /// <summary>
        /// Opens a short-lived direct T1 connection only to ask about a pin pad; the using block
        /// releases it.
        /// </summary>
        public bool DoesReaderProvidePin(string readerName)
        {
			try
			{
				using (ICard card = context.Connect(readerName, CardShareTypes.Direct, CardProtocols.T1))
				{
					return card.ProvidesPinPad;
				}
			}
			catch (Exception e)
			{
				throw new PIVCheckAPIException(e.Message);
			}
        }

        /// <summary>
        /// Opens a shared connection; the returned SmartCard starts a transaction and owns the card
        /// until it is disposed.
        /// </summary>
        public ISmartCard Connect(string name)
        {
            try
            {
                return new SmartCard(context.Connect(name, CardShareTypes.Shared, CardProtocols.Tx));
            }
            catch (Exception e)
            {
                throw new SmartCardException(e.Message);
            }
        }

        public event CardEvent CardInserted;

        public event CardEvent CardRemoved;

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Releases the context; repeated calls do nothing.
        /// </summary>
        public void Dispose()
        {
            if (context != null)
            {
                context.Dispose();
                context = null;
            }
        }

        #endregion
    }
}
