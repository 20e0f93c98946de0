using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using TorriBex.Biometric;
using TorriBex.Data;
using TorriBex.Data.LocalCard;
using TorriBex.Messaging;
using TorriBex.SmartCard.ContactlessCard;
using TorriBex.SmartCard.Reader;

namespace TorriBex.SmartCard.Local
{
    /// <summary>
    /// The local card format on a Mifare Classic card. The card image starts after the
    /// manufacturer block: an admin block (48 bytes), person data (96 bytes, with the contactless
    /// serial length at 147 and its bytes from 148), then up to two templates placed by the admin
    /// block. Sectors are opened with the transport key.
    /// </summary>
    public class CogentCard
    {
        private const uint ImageOffset = 16;
        private const int AdminSize = 48;
        private const int PersonLocation = 48;
        private const int TemplateLocation = 164;
        private const byte KeyA = 1;
        private static readonly byte[] TransportKey = { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };
        private static readonly byte[] DefaultAdminKey = { 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF };
        private static readonly Guid LegacyCardType = new Guid("8FD11C66-FB5B-4276-867A-FB9891D9AB1D");
        private static readonly Guid PatronCardType = new Guid("04DFD1DD-0A1D-4CFC-8382-85A19A3473C9");

        private readonly MifareCard mifare = new MifareCard();
        private readonly Dictionary<DeviceCardType, List<DeviceCardLayout>> layouts;

        public CogentCard(byte[] power)
            : this(power, null)
        {
        }

        public CogentCard(byte[] power, Dictionary<DeviceCardType, List<DeviceCardLayout>> layouts)
        {
            if (power == null || power.Length == 0)
                throw new ArgumentException(TorriBex.Properties.Resource.ATRNoDataException, "power");

            this.layouts = layouts;
            // PC/SC contactless ATR: bytes 13-14 name the card, 00 01 Mifare 1K and 00 02 Mifare 4K.
            this.Make = KeyscanCard.CardMake.Unknown;
            if (power.Length >= 15 && power[13] == 0x00 && power[14] == 0x01)
                this.Make = KeyscanCard.CardMake.MIFARE_Standard_1K;
            else if (power.Length >= 15 && power[13] == 0x00 && power[14] == 0x02)
                this.Make = KeyscanCard.CardMake.MIFARE_Standard_4K;
        }

        public KeyscanCard.CardMake Make { get; private set; }
        public string SerialNumber { get; private set; }
        public string IccId { get { return this.SerialNumber; } }
        public Guid? CardType { get; private set; }
        public Guid? UserID { get; private set; }
        public string FirstName { get; private set; }
        public string LastName { get; private set; }
        public string UserPIN { get; private set; }
        public string PanelUserID { get; private set; }
        public DateTime? CardIssueDate { get; private set; }
        public DateTime? CardExpirationDate { get; private set; }
        public string SiteID { get; private set; }
        public byte SecurityFlags { get; private set; }
        public byte DuressFingerTemplateNumber { get; private set; }
        public List<byte[]> TemplateData { get; private set; }
        public List<BioTemplate> BioTemplateData { get; private set; }

        public static byte[] CreateCardFormatData(KeyscanCard.CardMake make, User userData, List<byte[]> templateData,
            DateTime cardIssueDate, DateTime cardExpirationDate, string siteID, byte securityFlags, byte duressFingerTemplateNumber)
        {
            return BuildImage(0, DefaultAdminKey, 1, userData, templateData, cardIssueDate, cardExpirationDate, siteID, securityFlags, duressFingerTemplateNumber);
        }

        public static byte[] CreateCardFormatData(KeyscanCard.CardMake make, User userData, List<BioTemplate> templateData,
            DateTime cardIssueDate, DateTime cardExpirationDate, string siteID, byte securityFlags, byte duressFingerTemplateNumber, byte versionNumber)
        {
            return BuildImage(0, DefaultAdminKey, versionNumber, userData, Serialize(templateData, versionNumber),
                cardIssueDate, cardExpirationDate, siteID, securityFlags, duressFingerTemplateNumber);
        }

        public static byte[] CreateCardFormatData(CardLayoutLocal layout, User userData, List<byte[]> templateData,
            DateTime cardIssueDate, DateTime cardExpirationDate, string siteID, byte securityFlags, byte duressFingerTemplateNumber)
        {
            return BuildImage(CardTypeByte(layout.CardTypeId), AdminKey(layout), 1, userData, templateData,
                cardIssueDate, cardExpirationDate, siteID, securityFlags, duressFingerTemplateNumber);
        }

        public static byte[] CreateCardFormatData(CardLayoutLocal layout, User userData, List<BioTemplate> templateData,
            DateTime cardIssueDate, DateTime cardExpirationDate, string siteID, byte securityFlags, byte duressFingerTemplateNumber, byte versionNumber)
        {
            return BuildImage(CardTypeByte(layout.CardTypeId), AdminKey(layout), versionNumber, userData, Serialize(templateData, versionNumber),
                cardIssueDate, cardExpirationDate, siteID, securityFlags, duressFingerTemplateNumber);
        }

        /// <summary>
        /// Writes a card image made by CreateCardFormatData.
        /// </summary>
        public void FormatCard(IReader reader, byte[] cardFormatData)
        {
            if (cardFormatData == null)
                throw new ArgumentNullException("cardFormatData");

            this.SerialNumber = this.mifare.ReadSerialNumber(reader);
            this.mifare.WriteMifare(reader, cardFormatData, cardFormatData.Length, ImageOffset, KeyA, TransportKey);
        }

        /// <summary>
        /// Reads the admin block, the person data and the templates.
        /// </summary>
        public void Read(IReader reader)
        {
            this.SerialNumber = this.mifare.ReadSerialNumber(reader);
            byte[] head = this.mifare.ReadMifare(reader, TemplateLocation, ImageOffset, KeyA, TransportKey);
            var admin = new AdminBlock(DefaultAdminKey, head.Take(AdminSize).ToArray());
            this.SecurityFlags = admin.SecurityFlags;
            this.UserPIN = admin.PIN;
            this.DuressFingerTemplateNumber = admin.DuressTemplateNumber;
            this.SiteID = this.MatchSiteId(head);

            int person = admin.PersonInfoLocation;
            this.UserID = new Guid(head.Skip(person).Take(16).ToArray());
            this.FirstName = Text(head, person + 16, 16);
            this.LastName = Text(head, person + 32, 16);
            this.PanelUserID = Text(head, person + 48, 16);
            this.CardIssueDate = Date(head, person + 64);
            this.CardExpirationDate = Date(head, person + 72);
            this.CardType = TypeGuid(head[person + 80]);

            this.TemplateData = new List<byte[]>();
            if (admin.PrimaryTemplateLength > 0)
                this.TemplateData.Add(this.mifare.ReadMifare(reader, admin.PrimaryTemplateLength, ImageOffset + admin.PrimaryTemplateLocation, KeyA, TransportKey));
            if (admin.SecondaryTemplateLength > 0)
                this.TemplateData.Add(this.mifare.ReadMifare(reader, admin.SecondaryTemplateLength, ImageOffset + admin.SecondaryTemplateLocation, KeyA, TransportKey));
            this.BioTemplateData = admin.VersionNumber > 1
                ? this.TemplateData.Select(x => x.DeserializeAsBioTemplate(admin.VersionNumber)).ToList()
                : new List<BioTemplate>();
        }

        /// <summary>
        /// Clears the card image so the card can be formatted again.
        /// </summary>
        public void Recycle(IReader reader, Dictionary<CardTypeLocal, List<CardLayoutLocal>> cardLayouts)
        {
            this.SerialNumber = this.mifare.ReadSerialNumber(reader);
            this.mifare.WriteMifare(reader, new byte[ImageSize(this.Make)], ImageSize(this.Make), ImageOffset, KeyA, TransportKey);
        }

        /// <summary>
        /// Lists the sectors the transport key does not open.
        /// </summary>
        public void Discover(IReader reader, out List<int> exclusions)
        {
            this.SerialNumber = this.mifare.ReadSerialNumber(reader);
            exclusions = new List<int>();
            int sectors = this.Make == KeyscanCard.CardMake.MIFARE_Standard_4K ? 40 : 16;
            for (int sector = 0; sector < sectors; sector++)
            {
                int block = sector < 32 ? sector * 4 : 128 + ((sector - 32) * 16);
                if (!this.mifare.VerifyKey(reader, KeyA, TransportKey, block))
                    exclusions.Add(sector);
            }
        }

        public string GetCardSerialNumber(IReader reader)
        {
            this.SerialNumber = this.mifare.ReadSerialNumber(reader);
            return this.SerialNumber;
        }

        private static byte[] BuildImage(byte cardType, byte[] adminKey, byte versionNumber, User userData, List<byte[]> templates,
            DateTime issue, DateTime expiration, string siteID, byte securityFlags, byte duress)
        {
            if (userData == null)
                throw new ArgumentNullException("userData");
            templates = templates ?? new List<byte[]>();
            if (templates.Count > 2)
                throw new ArgumentException(TorriBex.Properties.Resource.FingerprintTemplateSizeExceededException, "templates");

            var admin = new AdminBlock(adminKey, versionNumber);
            admin.SecurityFlags = securityFlags;
            admin.PIN = userData.PIN;
            admin.SiteID = siteID;
            admin.DuressTemplateNumber = duress;
            admin.PersonInfoLocation = PersonLocation;
            int location = TemplateLocation;
            if (templates.Count > 0)
            {
                admin.PrimaryTemplateLocation = (ushort)location;
                admin.PrimaryTemplateLength = (ushort)templates[0].Length;
                location += templates[0].Length;
            }
            if (templates.Count > 1)
            {
                admin.SecondaryTemplateLocation = (ushort)location;
                admin.SecondaryTemplateLength = (ushort)templates[1].Length;
                location += templates[1].Length;
            }

            byte[] image = new byte[location];
            Buffer.BlockCopy(admin.GetBytes(), 0, image, 0, AdminSize);
            Buffer.BlockCopy(userData.Id.ToByteArray(), 0, image, PersonLocation, 16);
            PutText(image, PersonLocation + 16, userData.FirstName);
            PutText(image, PersonLocation + 32, userData.LastName);
            PutText(image, PersonLocation + 48, userData.PanelUserID);
            PutText(image, PersonLocation + 64, issue.ToString("yyyyMMdd", CultureInfo.InvariantCulture));
            PutText(image, PersonLocation + 72, expiration.ToString("yyyyMMdd", CultureInfo.InvariantCulture));
            image[PersonLocation + 80] = cardType;
            location = TemplateLocation;
            foreach (byte[] template in templates)
            {
                Buffer.BlockCopy(template, 0, image, location, template.Length);
                location += template.Length;
            }

            return image;
        }

        /// <summary>
        /// The admin block holds the site id encrypted; it is found by encrypting each layout's site code.
        /// </summary>
        private string MatchSiteId(byte[] head)
        {
            if (this.layouts == null)
                return string.Empty;
            foreach (DeviceCardLayout layout in this.layouts.Values.SelectMany(x => x))
            {
                var probe = new AdminBlock(layout.AdminBlockKey ?? DefaultAdminKey);
                probe.SiteID = layout.SiteCode;
                if (probe.GetBytes().Skip(16).Take(16).SequenceEqual(head.Skip(16).Take(16)))
                    return layout.SiteCode;
            }

            return string.Empty;
        }

        private static List<byte[]> Serialize(List<BioTemplate> templates, byte versionNumber)
        {
            return templates == null ? null : templates.Select(x => x.Serialize(versionNumber)).ToList();
        }

        private static byte[] AdminKey(CardLayoutLocal layout)
        {
            var admin = layout.CardFiles == null ? null : layout.CardFiles.FirstOrDefault(x => x.FileType == CardFileLocal.CardFileType.Admin);
            var key = admin == null || admin.Keys == null ? null : admin.Keys.FirstOrDefault();
            return key == null || key.KeyValue == null ? DefaultAdminKey : key.KeyValue.Take(8).ToArray();
        }

        private static byte CardTypeByte(Guid cardTypeId)
        {
            return cardTypeId == PatronCardType ? (byte)2 : cardTypeId == LegacyCardType ? (byte)1 : (byte)0;
        }

        private static Guid? TypeGuid(byte value)
        {
            return value == 2 ? PatronCardType : value == 1 ? LegacyCardType : (Guid?)null;
        }

        private static int ImageSize(KeyscanCard.CardMake make)
        {
            return make == KeyscanCard.CardMake.MIFARE_Standard_4K ? (96 * 16) + (8 * 15 * 16) - 16 : (16 * 3 * 16) - 16;
        }

        private static void PutText(byte[] image, int offset, string value)
        {
            byte[] text = Encoding.ASCII.GetBytes(value ?? string.Empty);
            Buffer.BlockCopy(text, 0, image, offset, Math.Min(text.Length, 16));
        }

        private static string Text(byte[] image, int offset, int length)
        {
            return Encoding.ASCII.GetString(image, offset, length).TrimEnd('\0');
        }

        private static DateTime? Date(byte[] image, int offset)
        {
            DateTime value;
            return DateTime.TryParseExact(Text(image, offset, 8), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out value)
                ? value : (DateTime?)null;
        }
    }
}
