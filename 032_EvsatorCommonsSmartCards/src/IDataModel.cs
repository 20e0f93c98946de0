/*
 * Ties card services, options and a container to the card's TLV data and layout, with value lookup
 * per element, unlocking and authentication.
 */
using System.Collections.Generic;
using Evsator.Application.Framework;

#pragma warning disable

namespace Evsator.Commons.SmartCards {

    public interface IDataModel {

        Container Container { get; set; }
        ICardOptions CardOptions { get; set; }
        ICardServices CardServices { get; }
        IList<Tlv> Tlvs { get; }
        CardLayout CardLayout { get; }
        object GetValue(Element element);
        int Unlock(string key);
        void Authenticate();
        IDictionary<string, byte[]> ExtraCertificates { get; }
    }
}
