using System;
using System.Linq;
using TorriBex.SmartCard;
using TorriBex.SmartCard.Container.CAC;
using TorriBex.SmartCard.Container.PIV;
using TorriBex.SmartCard.Parser.FASCN;
using Xunit;
using static TorriBexSmartCard.Tests.FakeCardTests;

namespace TorriBexSmartCard.Tests
{
    public class ContainerTests
    {
        // FASC-N of agency 9999, system 9999, credential 999999, series 0, issue 1, person
        // 0000000000, category 3, organization 0000, association 1.
        static readonly byte[] Fascn = Hex("D4E739DA739CED39CE739D836858210842108421C84210C3EB");
        static readonly byte[] Guid = Hex("00112233445566778899AABBCCDDEEFF");

        static byte[] ChuidTlv()
        {
            var inner = Concat(new byte[] { 0x30, 0x19 }, Fascn, new byte[] { 0x34, 0x10 }, Guid, new byte[] { 0x35, 0x08 }, Ascii("20301231"));
            return Concat(new byte[] { 0x53, (byte)inner.Length }, inner);
        }

        [Fact]
        public void ChuidIsReadWithGetDataAndGetResponse()
        {
            var data = ChuidTlv();
            var card = new FakeCardTests(apdu =>
            {
                // GET DATA 5FC102 answers with the first 20 bytes and 61 xx; GET RESPONSE gives the rest.
                if (apdu.SequenceEqual(Hex("00CB3FFF055C035FC102")))
                    return Concat(data.Take(20).ToArray(), new byte[] { 0x61, (byte)(data.Length - 20) });
                if (apdu.SequenceEqual(new byte[] { 0, 0xC0, 0, 0, (byte)(data.Length - 20) }))
                    return Concat(data.Skip(20).ToArray(), new byte[] { 0x90, 0x00 });
                return new byte[] { 0x6A, 0x82 };
            });
            var chuid = new PivChuid();

            chuid.Read(card);

            Assert.Equal(Fascn, chuid.FASCN);
            Assert.Equal(Guid, chuid.GUID);
            Assert.Equal(new DateTime(2030, 12, 31), chuid.Expiration);
        }

        [Fact]
        public void FacialImageOfTheNextCardReplacesTheFirst()
        {
            var image = new PivImage();
            byte[] signature = { 0x30, 0x03, 0x02, 0x01, 0x05 };
            foreach (var photo in new[] { new byte[] { 0xFF, 0xD8, 0x01, 0xFF, 0xD9 }, new byte[] { 0xFF, 0xD8, 0x02, 0xFF, 0xD9 } })
            {
                var face = CbeffTests.FaceBlock(photo);
                var cbeff = Concat(CbeffTests.Header(face, signature), face, signature);
                var tlv = Concat(new byte[] { 0x53, 0x81, (byte)(cbeff.Length + 3), 0xBC, 0x81, (byte)cbeff.Length }, cbeff);
                var card = new FakeCardTests(apdu => apdu.SequenceEqual(Hex("00CB3FFF055C035FC108")) ? Concat(tlv, new byte[] { 0x90, 0x00 }) : new byte[] { 0x6A, 0x82 });

                image.Read(card);

                Assert.Equal(photo, image.Image);
            }
        }

        [Fact]
        public void GetDataErrorStatusThrowsSmartCardException()
        {
            var chuid = new PivChuid();

            var error = Assert.Throws<SmartCardException>(() => chuid.Read(new FakeCardTests(apdu => new byte[] { 0x69, 0x82 })));
            Assert.Equal(0x69, error.SW1);
            Assert.Equal(0x82, error.SW2);
        }

        [Fact]
        public void FascnIsParsedFromBcdPlusSymbols()
        {
            var fascn = FascnParser.Parse(Fascn);

            Assert.Equal("9999", fascn.AgencyIdentifier);
            Assert.Equal("9999", fascn.SystemCode);
            Assert.Equal("999999", fascn.CredentialNumber);
            Assert.Equal("0", fascn.CredentialSeries);
            Assert.Equal("1", fascn.IndividualCredentialIssue);
            Assert.Equal("0000000000", fascn.PersonIdentifier);
            Assert.Equal(3, (int)fascn.OrganizationCategory);
            Assert.Equal("0000", fascn.OrganizationalIdentifier);
            Assert.Equal(1, (int)fascn.PersonOrgAssociation);
        }

        [Fact]
        public void FascnShorterThan25BytesIsRejected()
        {
            Assert.Throws<ParserException>(() => FascnParser.Parse(new byte[24]));
        }

        [Fact]
        public void CacPersonIsReadFromTagAndValueBuffers()
        {
            // Tag buffer: length 6, then tag/length pairs; value buffer: length 15, then the values.
            var tags = Hex("0006 0104 0303 6208");
            var values = Concat(Hex("000F"), Ascii("JOHNDOE20200115"));
            var card = new FakeCardTests(apdu =>
            {
                if (apdu[0] == 0x00 && apdu[1] == 0xA4)
                    return new byte[] { 0x90, 0x00 };
                if (apdu[0] == 0x80 && apdu[1] == 0x52)
                {
                    var buffer = apdu[5] == 0x01 ? tags : values;
                    int offset = (apdu[2] << 8) | apdu[3];
                    return Concat(buffer.Skip(offset).Take(apdu[6]).ToArray(), new byte[] { 0x90, 0x00 });
                }
                return new byte[] { 0x6D, 0x00 };
            });
            var person = new CacPerson();

            person.Read(card);

            Assert.Equal("JOHN", person.FirstName);
            Assert.Equal("DOE", person.LastName);
            Assert.Equal(new DateTime(2020, 1, 15), person.CardIssueDate);
        }
    }
}
