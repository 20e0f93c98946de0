using System;
using System.Collections.Generic;
using System.Linq;
using TorriBex.Data;
using TorriBex.Messaging;
using TorriBex.Messaging.RalleTix2;
using TorriBex.Net;
using Xunit;

namespace TorriBex.Tests
{
    public class TorriBexJobsTests
    {
        private class Metadata : IMetadata
        {
            public Guid UserId { get; set; }
            public string Value { get; set; }
            public string MetadataName { get; set; }
            public Guid UserMetaId { get; set; }
            public DateTime CreatedOn { get; set; }
            public DateTime ModifiedOn { get; set; }
        }

        private class Request : ISendUserMetadataRequest
        {
            public IEnumerable<IMetadata> UserMetadata { get; set; }
        }

        [Fact]
        public void UserMetadataGoesThroughAFrameAndBack()
        {
            var user = Guid.NewGuid();
            var sent = new Metadata
            {
                UserId = user, MetadataName = "Badge", Value = "A-17", UserMetaId = Guid.NewGuid(),
                CreatedOn = new DateTime(2024, 1, 2, 3, 4, 5, DateTimeKind.Utc), ModifiedOn = new DateTime(2024, 2, 3, 4, 5, 6, DateTimeKind.Utc),
            };
            ProtocolMessage message = MessageBuilder.SendUserMetadata(new Request { UserMetadata = new IMetadata[] { sent } });
            message.SenderId = new MacAddress(new byte[] { 2, 0, 0, 0, 0, 1 });

            ProtocolMessage parsed = RalleTix2Parser.Parse(RalleTix2Writer.Write(message));
            IMetadata received = MessageBuilder.ParseSendUserMetadata(parsed).UserMetadata.Single();

            Assert.Equal(user, received.UserId);
            Assert.Equal("Badge", received.MetadataName);
            Assert.Equal("A-17", received.Value);
            Assert.Equal(sent.UserMetaId, received.UserMetaId);
            Assert.Equal(sent.ModifiedOn, received.ModifiedOn);
        }

        private static ProtocolMessage ThroughAFrame(ProtocolMessage message)
        {
            message.SenderId = new MacAddress(new byte[] { 2, 0, 0, 0, 0, 1 });
            return RalleTix2Parser.Parse(RalleTix2Writer.Write(message));
        }

        [Fact]
        public void MatchedUserGoesThroughAFrameAndBack()
        {
            var id = Guid.NewGuid();
            ProtocolMessage parsed = ThroughAFrame(MessageBuilder.ReplyServerMatch(true, id, "P-42", "Jane", "Doe", true, 7));

            int? matchResult;
            User user;
            bool? isDuress;
            int? fingerNumber;
            MessageBuilder.ParseReplyServerMatch(parsed, out matchResult, out user, out isDuress, out fingerNumber);

            Assert.Equal(1, matchResult);
            Assert.Equal(id, user.Id);
            Assert.Equal(new[] { "P-42", "Jane", "Doe" }, new[] { user.PanelUserID, user.FirstName, user.LastName });
            Assert.Equal(true, isDuress);
            Assert.Equal(7, fingerNumber);
        }

        [Fact]
        public void OperatorPrintSetGoesThroughAFrameAndBack()
        {
            var print = new PrintSet { FingerNumber = 2, Template = new byte[] { 0x46, 0x4D, 0x52, 0x00, 9 }, ModifiedOn = new DateTime(2024, 5, 6, 7, 8, 9, DateTimeKind.Utc) };
            var sent = new OperatorSet { UserId = Guid.NewGuid(), Username = "admin", Status = 1, PasswordHash = "h", PasswordSalt = "s", Prints = new[] { print } };

            ProtocolMessage parsed = ThroughAFrame(MessageBuilder.SendOperators(new[] { sent }));

            OperatorSet received = MessageBuilder.ParseSendOperator(parsed).Single();
            Assert.Equal(sent.UserId, received.UserId);
            Assert.Equal(new object[] { "admin", 1, "h", "s" }, new object[] { received.Username, received.Status, received.PasswordHash, received.PasswordSalt });
            // ParseSendOperator leaves the prints out, so the print group is read by its tags.
            var printData = parsed.DataElements.Single(x => x.Tag == 0x8000).AsProtocolData()
                .Single(x => x.Tag == (ushort)ReservedTagsEnum.OperatorPrints).AsProtocolData();
            Assert.Equal(new byte[] { 2 }, printData.Single(x => x.Tag == (ushort)ReservedTagsEnum.FingerNumber).Value);
            Assert.Equal(print.Template, printData.Single(x => x.Tag == (ushort)ReservedTagsEnum.PrintTemplate).Value);
            Assert.Equal(print.ModifiedOn, printData.Single(x => x.Tag == (ushort)ReservedTagsEnum.DateModified).AsDateTime());
        }

        [Fact]
        public void SiteKeyIsCreatedBesideTheAssemblyAndReadBack()
        {
#pragma warning disable 612
            byte[] first = SiteKey.GetSiteKey();
            byte[] second = SiteKey.GetSiteKey();
#pragma warning restore 612

            Assert.Equal(16, first.Length);
            Assert.Equal(first, second);
            Assert.True(System.IO.File.Exists(System.IO.Path.Combine(
                System.IO.Path.GetDirectoryName(new Uri(typeof(SiteKey).Assembly.CodeBase).LocalPath), "sitekey")));
        }

        [Fact]
        public void SiteKeyEncryptedWithASeedDecryptsOnlyWithIt()
        {
            byte[] siteKey = SiteKey.CreateSiteKey();
            byte[] seed = { 1, 2, 3, 4, 5, 6 };

            byte[] encrypted = SiteKey.EncryptSiteKey(siteKey, seed);

            Assert.NotEqual(siteKey, encrypted.Take(16).ToArray());
            Assert.Equal(siteKey, SiteKey.DecryptSiteKey(encrypted, seed));
            Assert.Throws<ArgumentOutOfRangeException>(() => SiteKey.EncryptSiteKey(siteKey, new byte[5]));
        }
    }
}
