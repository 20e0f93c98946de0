/*
 * Event data for CardInserted and CardRemoved, carrying only the name of the reader whose card
 * state changed.
 */
using System;

namespace Evsator.Commons.SmartCards {

    public class CardEventArgs : EventArgs {

        private readonly string readerName;

        public CardEventArgs(string readerName) {
            this.readerName = readerName;
        }

        public string ReaderName {
            get {
                return this.readerName;
            }
        }
    }
}
