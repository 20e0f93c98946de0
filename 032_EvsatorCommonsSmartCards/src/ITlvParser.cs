/*
 * Parses lists of Tlv from one buffer or from separate tag and value buffers.
 */
using System.Collections.Generic;

namespace Evsator.Commons.SmartCards
{
    public interface ITlvParser
    {
        List<Tlv> Parse(byte[] tBuffer, byte[] vBuffer);
        List<Tlv> Parse(byte[] buffer);
    }
}
