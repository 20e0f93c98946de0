using System;
using Evsator.Application.Framework;
using Xunit;

namespace EvsatorApplicationFramework.Tests
{
    public class CardIdentityTests
    {
        private const string Fascn = "70991234000001123456789012340001";
        private const string Uuid = "3f2504e0-4f89-11d3-9a0c-0305e82c3301";

        [Fact]
        public void SanExtractorReadsFascnAndUuidFromTheCardAuthenticationCertificate()
        {
            byte[] fascnBytes = new FascnParser().ConvertToBytes(Fascn);
            var cert = TestCertificates.CardAuthentication(fascnBytes, Uuid);

            Assert.Equal(fascnBytes, SanExtractor.GetFASCN(cert));
            Assert.Equal(Fascn, CardIDParser.Parse(SanExtractor.GetCardID(cert)));
            Assert.Equal(16, SanExtractor.GetUUID(cert).Length);
            Assert.Equal(Uuid.Replace("-", ""), BitConverter.ToString(SanExtractor.GetUUID(cert)).Replace("-", "").ToLower());
            Assert.Equal("URN:UUID:" + Uuid.ToUpper(), SanExtractor.SubjectAltNames(cert)["UNIFORMRESOURCEIDENTIFIER"].ToUpper());
        }

        [Fact]
        public void CardIdWithoutFascnFallsBackToTheUuid()
        {
            var cert = TestCertificates.CardAuthentication(null, Uuid);

            Assert.Null(SanExtractor.GetFASCN(cert));
            Assert.Equal(Uuid, CardIDParser.Parse(SanExtractor.GetCardID(cert)), StringComparer.OrdinalIgnoreCase);
        }

        [Fact]
        public void CardTypeComesFromTheCardAuthenticationCertificate()
        {
            const string pivId = "47001234000001123456789012340001";
            byte[] withFascn = TestCertificates.CardAuthentication(new FascnParser().ConvertToBytes(pivId), Uuid).GetEncoded();
            byte[] uuidOnly = TestCertificates.CardAuthentication(null, Uuid).GetEncoded();

            Assert.Equal(CardType.PIV, CardholderCredentials.GetCardType(pivId, withFascn, null));
            Assert.Equal(CardType.PIVI, CardholderCredentials.GetCardType(pivId, uuidOnly, null));
            Assert.Equal(CardType.PIV, CardholderCredentials.GetCardType(pivId, null, null));
        }

        [Theory]
        [InlineData("99999999999999001234567890123401", CardType.PIVI)]
        [InlineData(Fascn, CardType.TWIC)]
        [InlineData(Uuid, CardType.PIVI)]
        [InlineData("12345678", CardType.PROX)]
        public void CardTypeComesFromTheShapeOfTheCardId(string cardId, CardType expected)
        {
            Assert.Equal(expected, new CardholderCredentials { CardId = cardId }.CardType);
        }
    }
}
