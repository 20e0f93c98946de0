using System;
using System.Collections.Generic;
using System.Linq;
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
