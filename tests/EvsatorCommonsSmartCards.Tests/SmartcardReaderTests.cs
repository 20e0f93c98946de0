using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Evsator.Application.Framework;
using Evsator.Commons.SmartCards;
using Xunit;

namespace EvsatorCommonsSmartCards.Tests
{
    /// <summary>
    /// The jobs of "Smartcard Library" as 005 loads it: SmartcardReader over the stand-in reader.
    /// One class, since the stand-in holds one reader and one card.
    /// </summary>
    public class SmartcardReaderTests
    {
        const string Reader = "Stand-in Reader 0";

        static SmartcardReader Load(TestCard card)
        {
            var assembly = System.Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Smartcard Library.dll"));
            var reader = (ISmartcardReader)Activator.CreateInstance(assembly.GetType("Evsator.Commons.SmartCards.SmartcardReader"));
            reader.Name = Reader;
            return (SmartcardReader)reader;
        }

        [Fact]
        public void ReaderIsListedAndCardInsertionAndRemovalAreSeen()
        {
            var card = new TestCard();
            card.WritePiv();
            using (var reader = Load(card))
            {
                var inserted = new ManualResetEvent(false);
                var removed = new ManualResetEvent(false);
                reader.CardInserted += (s, e) => inserted.Set();
                reader.CardRemoved += (s, e) => removed.Set();

                Assert.Contains(Reader, reader.GetReaders());
                card.Insert();
                Assert.True(inserted.WaitOne(5000));
                card.Remove();
                Assert.True(removed.WaitOne(5000));
            }
        }

        [Fact]
        public void AContextWhoseWaitIsCancelledStillSeesTheNextCardInserted()
        {
            var card = new TestCard();
            card.WritePiv();
            using (var context = new CardContextFactory().EstablishContext())
            {
                var inserted = new ManualResetEvent(false);
                context.CardInserted += (s, e) => inserted.Set();

                Thread.Sleep(300);
                context.Cancel();
                Thread.Sleep(300);
                card.Insert();
                Assert.True(inserted.WaitOne(5000));
            }
        }

        [Fact]
        public void AcquireWithThePinReturnsTheVerifiedCredentials()
        {
            var card = new TestCard();
            card.WritePiv();
            card.Insert();
            using (var reader = Load(card))
            {
                var session = new Session();
                var credentials = reader.Acquire(TestCard.Pin, true, false, session, new Progress());

                Assert.Equal(TestCard.Fascn, credentials.CardId);
                Assert.Equal(TestCard.Fascn, session.Fascn);
                Assert.Equal(DateTime.Today.AddYears(2), credentials.ExpirationDate);
                Assert.Equal("JANE Q DOE", credentials.CardholderName);
                Assert.Equal(CardType.PIV, credentials.CardType);
                Assert.Contains(credentials.Certificates, c => c.Name == "X.509 Certificate for PIV Authentication");
                Assert.Contains(credentials.Certificates, c => c.Name == "CHUID Signature");
                Assert.Equal(ChuidResults.None, session.ValidChuid);
            }
        }

        [Fact]
        public void AcquireReturnsThePhotoAndFingerprintsOfTheSignedBiometricContainers()
        {
            var card = new TestCard();
            card.WritePiv();
            card.Insert();
            using (var reader = Load(card))
            {
                var session = new Session();
                var credentials = reader.Acquire(TestCard.Pin, true, false, session, new Progress());

                Assert.Equal(new System.Drawing.Size(8, 6), credentials.Photo.Size);
                Assert.StartsWith("FMR", System.Text.Encoding.ASCII.GetString(credentials.FingerprintTemplates.Single(), 88, 3));
                Assert.Equal(ChuidResults.None, session.ValidChuid);
            }
        }

        [Fact]
        public void TheExpirationDateIsReadAlikeInACultureWithAnotherCalendar()
        {
            var card = new TestCard();
            card.WritePiv();
            card.Insert();
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("th-TH");
            try
            {
                using (var reader = Load(card))
                {
                    var credentials = reader.Acquire(TestCard.Pin, true, false, new Session(), new Progress());

                    Assert.Equal(DateTime.Today.AddYears(2), credentials.ExpirationDate);
                }
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [Fact]
        public void AWrongPinRaisesInvalidPinExceptionWithTheTriesLeft()
        {
            var card = new TestCard();
            card.WritePiv();
            card.Insert();
            using (var reader = Load(card))
            {
                var session = new Session();
                var e = Assert.Throws<InvalidPinException>(() => reader.Acquire("999999", true, false, session, new Progress()));
                Assert.Equal(2, e.RemainingTries);
                Assert.Equal(TestCard.Fascn, session.Fascn);
            }
        }

        [Theory]
        [InlineData(true, false, 0, "CHUID Signature")]
        [InlineData(false, true, 0, "Unable to verify response data")]
        [InlineData(false, false, 0x3000, "Security object hash of container 3000")]
        [InlineData(false, false, 0x6030, "Security object hash of container 6030")]
        public void ACardThatFailsAnAuthenticityCheckIsNotAuthentic(bool badChuid, bool wrongKey, int badHashOfContainer, string reason)
        {
            var card = new TestCard();
            card.WritePiv(badChuid, wrongKey, badHashOfContainer);
            card.Insert();
            using (var reader = Load(card))
            {
                var session = new Session();
                Assert.ThrowsAny<Exception>(() => reader.Acquire(TestCard.Pin, true, false, session, new Progress()));
                Assert.StartsWith("Non-authentic card: ", session.Description);
                Assert.Contains(reason, session.Description);
            }
        }

        [Fact]
        public void AcquireReadsACacCardThroughTheGscisVmDataModel()
        {
            var card = new TestCard();
            card.WriteCac();
            card.Insert();
            using (var reader = Load(card))
            {
                var session = new Session();
                var credentials = reader.Acquire(TestCard.Pin, true, false, session, new Progress());

                // the credentials' type is derived from the ID, a DoD EDI number here
                Assert.Equal(CardType.PROX, credentials.CardType);
                Assert.Equal("1234567890", credentials.Get<string>("Person Instance.DoD EDI Person Identifier"));
                Assert.Equal("JOHN SMITH", credentials.CardholderName);
                Assert.Equal("1234567890", session.Fascn);
                Assert.Equal(new DateTime(2030, 12, 31), credentials.ExpirationDate);
            }
        }

        [Fact]
        public void ReadCardReturnsTheNamedElementsOfADesFireCard()
        {
            var card = new TestCard();
            card.WriteDesFire();
            card.Insert();
            using (var reader = Load(card))
            {
                var data = reader.ReadCard(Reader, new List<string> {
                    "DESFire.Lenel.General Information.First Name", "DESFire.Lenel.General Information.Last Name",
                    "DESFire.Lenel.CHUID Buffer.FASC-N" });

                Assert.Equal(3, data.Count);
                Assert.Equal("JANE", data["DESFire.Lenel.General Information.First Name"]);
                Assert.Equal("DOE", data["DESFire.Lenel.General Information.Last Name"]);
                Assert.Equal(TestCard.Fascn, data["DESFire.Lenel.CHUID Buffer.FASC-N"]);
            }
        }
    }
}
