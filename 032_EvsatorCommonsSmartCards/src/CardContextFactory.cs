/*
 * Creates card contexts. Each call establishes a new native context with its own polling thread,
 * and each returned context holds its handle until it is disposed.
 */
using Evsator.Commons.SmartCards.Interop;

namespace Evsator.Commons.SmartCards {
    public class CardContextFactory {

        private static readonly log4net.ILog logger = log4net.LogManager.GetLogger("Evsator.Commons.SmartCards.CardContextFactory");

        /// <summary>
        /// Uses the user scope by default.
        /// </summary>
        public ICardContext EstablishContext() {
            return this.EstablishContext(CardScopes.User);
        }

        public ICardContext EstablishContext(CardScopes scope) {
            if (Logger.IsDebugEnabled) {
                Logger.DebugFormat("Establishing context with scope {0}.", scope);
            }
            return new CardContext(scope);
        }

        public static log4net.ILog Logger {
            get {
                return logger;
            }
        }
    }
}
