using System;

namespace Evsator.Application.Framework {
    public interface IManipulateCardNumberOptions {
        string Replacement { get; set; }
        string SearchPattern { get; set; }

        /// <summary>
        /// Implements the functionality required for performing special reformatting of card numbers.
        /// For example, converting 40 bit hexadecimal card IDs to 2 ASCII words for 58 bit cards; Additionally,
        /// it can be used for masking certain fields.
        /// </summary>
        String Process(String cardId);
    }
}
