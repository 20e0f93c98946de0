using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using TorriBex.Messaging;
using TorriBex.SmartCard.ContactlessCard;
using TorriBex.Data;
using TorriBex.SmartCard.Reader;
using TorriBex.Utility;
using TorriBex.Properties;
using TorriBex.Biometric;

namespace TorriBex.SmartCard.Local
{

	/// <summary>
	/// Provides support for local card operations.
	/// </summary>
	public class LocalCard
	{
		/// <summary>
		/// Default fingerprint template size.
		/// </summary>
		public const int DefaultFingerprintTemplateSize = 752;

		/// <summary>
		/// Writes the card local.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="layout">The layout.</param>
		/// <param name="userData">The user data.</param>
		/// <param name="prints">The prints.</param>
		/// <param name="cardIssueDate">The card issue date.</param>
		/// <param name="cardExpirationDate">The card expiration date.</param>
		/// <param name="siteID">The site id.</param>
		/// <param name="securityFlags">The security flags.</param>
		/// <param name="cardSerialNumber">The card serial number.</param>
		public void WriteCardLocal(IReader reader, 
			CardLayoutLocal layout, 
			User userData, 
			List<PrintLocal> prints,
			DateTime cardIssueDate,
			DateTime cardExpirationDate,
			string siteID,
			byte securityFlags, 
			out string cardSerialNumber)
		{
			List<byte[]> templateData = new List<byte[]>();
			// 0xFF means no duress finger. If several prints are flagged, the last flagged index
			// wins.
			byte duressFingerTemplateNumber = 0xFF;
			if (prints != null && prints.Count > 0)
			{
				// A duress finger needs at least one other print, so a single print flagged as
				// duress is rejected before the card is powered.
				if (prints.Any(x => x.DuressFinger) && prints.Count < 2)
					throw new ArgumentException(Resource.FingerPrintTemplateDuressNotAllowed);

				templateData = prints.Select(x => x.Template).ToList();
				for(int i=0;i<prints.Count;i++)
				{
					if (prints[i].DuressFinger)
					{
						// The index is cast to byte, so it only keeps its meaning for up to 255
						// prints.
						duressFingerTemplateNumber = (byte)i;
					}
				}
			}

			// The card is powered off in finally on every path, including a failed format, so the
			// reader is never left powered.
			try
			{
				byte[] power = reader.PowerOnCard();
				var cogentCard = new CogentCard(power);
				byte[] cardFormatData;
				// With no layout, the format follows the card's reported Make. Otherwise the given
				// layout decides it.
				if (layout == null)
				{
					cardFormatData = CogentCard.CreateCardFormatData(cogentCard.Make,
					userData, templateData, cardIssueDate, cardExpirationDate, siteID,
					securityFlags, duressFingerTemplateNumber);
				} else
				{
					cardFormatData = CogentCard.CreateCardFormatData(layout,
						userData, templateData, cardIssueDate, cardExpirationDate, siteID,
						securityFlags, duressFingerTemplateNumber);
				}
				cogentCard.FormatCard(reader, cardFormatData);
				// The serial number is read only after FormatCard returns, so a failed format
				// leaves the out value unassigned by this path.
				cardSerialNumber = cogentCard.SerialNumber;
			} finally
			{
				reader.PowerOffCard();
			}
		}

		/// <summary>
		/// Writes the card local2.
		/// A refined version of WriteCardLocal which uses BioTemplate rather than byte[] for template storage.
		/// Includes a version number for improved internal messaging.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="layout">The layout.</param>
		/// <param name="userData">The user data.</param>
		/// <param name="prints">The prints.</param>
		/// <param name="cardIssueDate">The card issue date.</param>
		/// <param name="cardExpirationDate">The card expiration date.</param>
		/// <param name="siteID">The site id.</param>
		/// <param name="securityFlags">The security flags.</param>
		/// <param name="versionNumber">The version number.</param>
		/// <param name="cardSerialNumber">The card serial number.</param>
		public void WriteCardLocal2(IReader reader, 
			CardLayoutLocal layout, 
			User userData, 
			IEnumerable<PrintLocal> prints,
			DateTime cardIssueDate,
			DateTime cardExpirationDate,
			string siteID,
			byte securityFlags, 
			byte versionNumber,
			out string cardSerialNumber)
		{
			byte duressFingerTemplateNumber;
			// The duress index comes from the position in prints, so the order of the enumeration
			// fixes which template is the duress one.
			var templateData = CreateBioTemplateFromPrintLocal(prints, out duressFingerTemplateNumber);

			WriteCardLocal2(reader, layout, userData, templateData,
				cardIssueDate, cardExpirationDate, siteID,
				securityFlags, duressFingerTemplateNumber, versionNumber, 
				out cardSerialNumber);
		}

		/// <summary>
		/// Takes templates that are already built, plus an explicit duress index where 0xFF means
		/// none. The card is powered off in finally.
		/// </summary>
		public void WriteCardLocal2(IReader reader, 
			CardLayoutLocal layout, 
			User userData, 
			List<BioTemplate> bioTemplateList,
			DateTime cardIssueDate,
			DateTime cardExpirationDate,
			string siteID,
			byte securityFlags, 
			byte duressFingerNumber,
			byte versionNumber,
			out string cardSerialNumber)
		{
			try
			{
				byte[] power = reader.PowerOnCard();
				var cogentCard = new CogentCard(power);
				byte[] cardFormatData;
				if (layout == null)
				{
					cardFormatData = CogentCard.CreateCardFormatData(cogentCard.Make,
					userData, bioTemplateList, cardIssueDate, cardExpirationDate, siteID,
					securityFlags, duressFingerNumber, versionNumber);
				} else
				{
					cardFormatData = CogentCard.CreateCardFormatData(layout,
						userData, bioTemplateList, cardIssueDate, cardExpirationDate, siteID,
						securityFlags, duressFingerNumber, versionNumber);
				}
				cogentCard.FormatCard(reader, cardFormatData);
				cardSerialNumber = cogentCard.SerialNumber;
			} finally
			{
				reader.PowerOffCard();
			}
		}

		public static List<BioTemplate> CreateBioTemplateFromPrintLocal(IEnumerable<PrintLocal> prints)
		{
			// The duress index is discarded, but the duress check still throws when there is only
			// one print.
			byte ignore;
			return CreateBioTemplateFromPrintLocal(prints, out ignore);
		}

		/// <summary>
		/// Creates the bio template from print local.
		/// </summary>
		/// <param name="prints">The prints.</param>
		/// <param name="duressFingerNumber">The duress finger number.</param>
		/// <returns>A list of bio templates.</returns>
		public static List<BioTemplate> CreateBioTemplateFromPrintLocal(IEnumerable<PrintLocal> prints, out byte duressFingerNumber)
		{
			var list = new List<BioTemplate>();
			duressFingerNumber = 0xFF;

			// Null or empty input yields an empty list and leaves the duress index at 0xFF.
			if (prints == null || prints.Any() == false)
				return list;

			// prints is enumerated several times here, so a lazy sequence must give the same items
			// each time.
			if (prints.Any(x => x.DuressFinger) && prints.Count() < 2)
				throw new ArgumentException(Resource.FingerPrintTemplateDuressNotAllowed);

			foreach (var print in prints.Select((x, i) => new
			{
				Print = x,
				Index = (byte)i,
			}))
			{
				var bioTemplate = new BioTemplate();
				bioTemplate.Data = print.Print.Template;
				bioTemplate.Position = print.Print.Finger;
				bioTemplate.Format = print.Print.TemplateType;
				
				list.Add(bioTemplate);
				if (print.Print.DuressFinger)
				{
					// The last flagged print wins, and indexes above 255 wrap in the byte cast.
					duressFingerNumber = print.Index;
				}
			}

			return list;
		}

		/// <summary>
		/// Writes the refugee card local.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="layout">The layout.</param>
		/// <param name="userData">The user data.</param>
		/// <param name="prints">The prints.</param>
		/// <param name="cardIssueDate">The card issue date.</param>
		/// <param name="cardExpirationDate">The card expiration date.</param>
		/// <param name="siteID">The site id.</param>
		/// <param name="securityFlags">The security flags.</param>
		/// <param name="contactlessCardSerialNumber">The contactless card serial number.</param>
		/// <param name="cardDemographicData">The card demographic data.</param>
		/// <param name="cardPhotoData">The card photo data.</param>
		/// <param name="iccId">The icc id.</param>
		public void WriteRefugeeCardLocal(IReader reader, 
			CardLayoutLocal layout,
			User userData,
			List<PrintLocal> prints,
			DateTime cardIssueDate, 
			DateTime cardExpirationDate,
			string siteID,
			byte securityFlags,
			string contactlessCardSerialNumber,
			byte[] cardDemographicData,
			byte[] cardPhotoData,
			out string iccId)
		{
			List<byte[]> templateData = new List<byte[]>();
			byte duressFingerTemplateNumber = 0xFF;
			if (prints != null && prints.Count > 0)
			{
				if (prints.Any(x => x.DuressFinger) && prints.Count < 2)
					throw new ArgumentException(Resource.FingerPrintTemplateDuressNotAllowed);

				templateData = prints.Select(x => x.Template).ToList();
				for (int i = 0; i < prints.Count; i++)
				{
					if (prints[i].DuressFinger)
					{
						duressFingerTemplateNumber = (byte)i;
					}
				}
			}

			// iccId is set up front because the out parameter must be assigned even when an
			// exception leaves the try block.
			iccId = string.Empty;

			try
			{
				byte[] power = reader.PowerOnCard();
				var cogentCard = new CogentCard(power);
				byte[] cardFormatData;
				if (layout == null)
				{
					cardFormatData = CogentCard.CreateCardFormatData(cogentCard.Make,
					userData, templateData, cardIssueDate, cardExpirationDate, siteID,
					securityFlags, duressFingerTemplateNumber);
				}
				else
				{
					cardFormatData = CogentCard.CreateCardFormatData(layout,
						userData, templateData, cardIssueDate, cardExpirationDate, siteID,
						securityFlags, duressFingerTemplateNumber);
				}
				if (string.IsNullOrEmpty(contactlessCardSerialNumber) == false)
				{
					byte[] serial = contactlessCardSerialNumber.FromHexString();
					
					// The serial's byte length goes at offset 147 and the serial bytes follow from
					// 148, patched into the already built format data so that both write paths
					// carry it. Example: "0A1B2C3D" gives length 4 and four bytes at 148 to 151.
					cardFormatData[147] = (byte)serial.Length;
					Buffer.BlockCopy(serial, 0, 
						cardFormatData, 148, 
						serial.Length);
				}
				cogentCard.FormatCard(reader, cardFormatData);

				var refugeeCard = new RefugeeCard();
				if (cardDemographicData != null && cardDemographicData.Length > 0)
				{
					// Verify runs again before each file write, so the photo write does not depend
					// on the demographic write having happened first.
					refugeeCard.Verify(reader, 4, new byte[] { 0x33, 0x33, 0x33, 0x33, 0x33, 0x33, 0x33, 0x33 });
					refugeeCard.SelectFile(reader, new byte[] { 0x2F, 0xD7 });
					// The length is cast to ushort, so the data must fit in 65535 bytes to be
					// written whole.
					refugeeCard.WriteData(reader, 0, cardDemographicData, 0, (ushort)cardDemographicData.Length);
				}

				if (cardPhotoData != null && cardPhotoData.Length > 0)
				{
					refugeeCard.Verify(reader, 4, new byte[] { 0x33, 0x33, 0x33, 0x33, 0x33, 0x33, 0x33, 0x33 });
					refugeeCard.SelectFile(reader, new byte[] { 0x2F, 0xDA });
					refugeeCard.WriteData(reader, 0, cardPhotoData, 0, (ushort)cardPhotoData.Length);
				}

				// The ICC id is read only after every write has succeeded. If any write throws,
				// iccId stays empty.
				iccId = cogentCard.IccId;
			}
			finally
			{
				reader.PowerOffCard();
			}

		}

		//  Card types
		//	Card Type     	    GUID "FORM"         CardTypeId
		// Legacy             {8FD11C66-FB5B-4276-867A-FB9891D9AB1D}      1
		// Patron             {04DFD1DD-0A1D-4CFC-8382-85A19A3473C9}      2
		// Unknown            {00000000-0000-0000-0000-000000000000}      3

		/// <summary>
		/// Reads the card local.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="cardLayouts">The card layouts.</param>
		/// <param name="userData">The user data.</param>
		/// <param name="templateData">The template data.</param>
		/// <param name="cardIssueDate">The card issue date.</param>
		/// <param name="cardExpirationDate">The card expiration date.</param>
		/// <param name="siteID">The site id.</param>
		/// <param name="cardSerialNumber">The card serial number.</param>
		/// <param name="securityFlags">The security flags.</param>
		public void ReadCardLocal(IReader reader, 
			Dictionary<TorriBex.Data.LocalCard.CardTypeLocal, List<CardLayoutLocal>> cardLayouts, 
			out User userData, 
			out List<byte[]> templateData,
			out DateTime? cardIssueDate,
			out DateTime? cardExpirationDate,
			out string siteID,
			out string cardSerialNumber,
			out byte securityFlags)
		{
			byte ignore;
			ReadCardLocal(reader, cardLayouts, out userData,
				out templateData, out cardIssueDate, out cardExpirationDate,
				out siteID, out cardSerialNumber, out securityFlags, out ignore);
		}

		/// <summary>
		/// Reads the card local.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="cardLayouts">The card layouts.</param>
		/// <param name="userData">The user data.</param>
		/// <param name="templateData">The template data.</param>
		/// <param name="cardIssueDate">The card issue date.</param>
		/// <param name="cardExpirationDate">The card expiration date.</param>
		/// <param name="siteID">The site id.</param>
		/// <param name="cardSerialNumber">The card serial number.</param>
		/// <param name="securityFlags">The security flags.</param>
		/// <param name="duressFingerTemplateNumber">The duress finger template number.</param>
		public void ReadCardLocal(IReader reader, 
			Dictionary<TorriBex.Data.LocalCard.CardTypeLocal, List<CardLayoutLocal>> cardLayouts, 
			out User userData,
			out List<byte[]> templateData,
			out DateTime? cardIssueDate,
			out DateTime? cardExpirationDate,
			out string siteID,
			out string cardSerialNumber,
			out byte securityFlags,
			out byte duressFingerTemplateNumber)
		{
			// This is assigned before anything can throw, but the other out values are only set if
			// the card read succeeds.
			securityFlags = 0;

			Dictionary<DeviceCardType, List<DeviceCardLayout>> myLayouts = null;
			if (cardLayouts != null)
			{
				// A null cardLayouts leaves myLayouts null, and CogentCard gets null layouts.
				myLayouts = CreateCardLayouts(cardLayouts);
			}

			try
			{
				byte[] power = reader.PowerOnCard();
				CogentCard cogentCard = null;
				try
				{
					cogentCard = new CogentCard(power, myLayouts);
					cogentCard.Read(reader);
					userData = new User();
					userData.LastName = cogentCard.LastName;
					userData.FirstName = cogentCard.FirstName;
					userData.Id = cogentCard.UserID ?? Guid.Empty;
					userData.PIN = cogentCard.UserPIN;
					userData.PanelUserID = cogentCard.PanelUserID;
					templateData = cogentCard.TemplateData;
					cardIssueDate = cogentCard.CardIssueDate;
					cardExpirationDate = cogentCard.CardExpirationDate;
					siteID = cogentCard.SiteID;
					securityFlags = cogentCard.SecurityFlags;
					duressFingerTemplateNumber = cogentCard.DuressFingerTemplateNumber;
				}
				finally
				{
					// This runs in finally so that the serial is recorded even when Read fails, as
					// long as the card object was built. If construction fails, it is empty.
					cardSerialNumber = cogentCard != null ? cogentCard.SerialNumber : string.Empty;
				}
				// The card holds no eye colour, gender, hair colour or height, so these fields are
				// set to empty or zero values rather than left unset.
				userData.EyeColor = string.Empty;
				userData.Gender = string.Empty;
				userData.HairColor = string.Empty;
				userData.Height = 0.0;
			}
			finally
			{
				reader.PowerOffCard();
			}
		}

		/// <summary>
		/// Creates the card layouts.
		/// </summary>
		/// <param name="cardLayouts">The card layouts.</param>
		/// <returns></returns>
		private static Dictionary<DeviceCardType, List<DeviceCardLayout>> CreateCardLayouts(
			Dictionary<TorriBex.Data.LocalCard.CardTypeLocal, List<CardLayoutLocal>> cardLayouts)
		{
			var layouts = new Dictionary<DeviceCardType, List<DeviceCardLayout>>();
			foreach (var type in cardLayouts.Keys)
			{
				List<DeviceCardLayout> list = new List<DeviceCardLayout>();
				var deviceType = new DeviceCardType();
				deviceType.BlockSize = type.BlockSize;
				deviceType.CardTypeId = type.CardTypeId;
				deviceType.Name = type.Name;
				deviceType.Size = type.Size;

				foreach (var layout in cardLayouts[type])
				{
					// First throws if a layout has no Admin file, so that null check never sees
					// null.
					var cardFile = layout.CardFiles.First(file => file.FileType == CardFileLocal.CardFileType.Admin);

					if (cardFile != null)
					{
						var deviceLayout = new DeviceCardLayout();

						deviceLayout.AdminBlockKey = null;
						if (cardFile.Keys != null)
						{
							// Only key A is used for the admin block. With no key A, AdminBlockKey
							// stays null.
							var key = cardFile.Keys.Where(k => k.KeyDesignation == CardFileKeyLocal.CardFileKeyDesignation.A).FirstOrDefault();
							if (key != null)
								deviceLayout.AdminBlockKey = key.KeyValue;
						}
						deviceLayout.AdminBlockStart = cardFile.FileStart;

						deviceLayout.CardLayoutID = layout.FileCardLayoutId;
						deviceLayout.CardTypeID = deviceType.CardTypeId;
						deviceLayout.CreatedOn = layout.CreatedOn;
						deviceLayout.ExpiresOn = null;
						deviceLayout.SiteCode = string.Empty;

						list.Add(deviceLayout);
					}
				}
				// Card types whose layouts produced no entries are left out of the result
				// entirely.
				if (list.Count > 0)
					layouts.Add(deviceType, list);
			}
			return layouts;
		}

		/// <summary>
		/// Reads the card local.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="cardLayouts">The card layouts.</param>
		/// <param name="userData">The user data.</param>
		/// <param name="templateData">The template data.</param>
		/// <param name="cardIssueDate">The card issue date.</param>
		/// <param name="cardExpirationDate">The card expiration date.</param>
		/// <param name="siteID">The site id.</param>
		/// <param name="cardSerialNumber">The card serial number.</param>
		/// <param name="securityFlags">The security flags.</param>
		/// <exception cref="System.ArgumentNullException">reader</exception>
		public void ReadCardLocal(IReader reader, 
			Dictionary<TorriBex.Data.LocalCard.CardTypeLocal, List<CardLayoutLocal>> cardLayouts, 
			out User userData, 
			out List<BioTemplate> templateData,
			out DateTime? cardIssueDate,
			out DateTime? cardExpirationDate,
			out string siteID,
			out string cardSerialNumber, 
			out byte securityFlags)
		{
			if (reader == null)
				throw new ArgumentNullException("reader");

			// All ReadCardLocal overloads that return BioTemplate lists funnel through this single
			// read. The duress index is dropped here.
			var results = ReadCardLocal(reader, cardLayouts);

			userData = results.User;
			templateData = results.Templates;
			cardExpirationDate = results.ExpirationDate;
			cardIssueDate = results.IssueDate;
			siteID = results.SiteId;
			cardSerialNumber = results.SerialNumber;
			securityFlags = results.SecurityFlags;

		}

		/// <summary>
		/// Reads the card local.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="cardLayouts">The card layouts.</param>
		/// <param name="userData">The user data.</param>
		/// <param name="templateData">The template data.</param>
		/// <param name="cardIssueDate">The card issue date.</param>
		/// <param name="cardExpirationDate">The card expiration date.</param>
		/// <param name="siteID">The site id.</param>
		/// <param name="cardSerialNumber">The card serial number.</param>
		/// <param name="securityFlags">The security flags.</param>
		/// <param name="duressFingerTemplateNumber">The duress finger template number.</param>
		/// <exception cref="System.ArgumentNullException">reader</exception>
		public void ReadCardLocal(IReader reader, 
			Dictionary<TorriBex.Data.LocalCard.CardTypeLocal, List<CardLayoutLocal>> cardLayouts, 
			out User userData, 
			out List<BioTemplate> templateData,
			out DateTime? cardIssueDate,
			out DateTime? cardExpirationDate,
			out string siteID,
			out string cardSerialNumber, 
			out byte securityFlags,
			out byte duressFingerTemplateNumber)
		{
			if (reader == null)
				throw new ArgumentNullException("reader");

			var results = ReadCardLocal(reader, cardLayouts);

			userData = results.User;
			templateData = results.Templates;
			cardExpirationDate = results.ExpirationDate;
			cardIssueDate = results.IssueDate;
			siteID = results.SiteId;
			cardSerialNumber = results.SerialNumber;
			securityFlags = results.SecurityFlags;
			duressFingerTemplateNumber = results.DuressTemplateIndex;
		}

		/// <summary>
		/// This is the core read. Every output goes into one results object, and the serial number
		/// is filled even when reading fails after construction.
		/// </summary>
		public ReadCardLocalResults ReadCardLocal(IReader reader, Dictionary<TorriBex.Data.LocalCard.CardTypeLocal, List<CardLayoutLocal>> cardLayouts)
		{
			if (reader == null)
				throw new ArgumentNullException("reader");

			ReadCardLocalResults results = new ReadCardLocalResults();
			results.SecurityFlags = 0;

			Dictionary<DeviceCardType, List<DeviceCardLayout>> myLayouts = null;
			if (cardLayouts != null)
			{
				myLayouts = CreateCardLayouts(cardLayouts);
			}

			try
			{
				byte[] power = reader.PowerOnCard();
				CogentCard cogentCard = null;
				try
				{
					cogentCard = new CogentCard(power, myLayouts);
					cogentCard.Read(reader);
					results.User = new User();
					results.User.LastName = cogentCard.LastName;
					results.User.FirstName = cogentCard.FirstName;
					results.User.Id = cogentCard.UserID ?? Guid.Empty;
					results.User.PIN = cogentCard.UserPIN;
					results.User.PanelUserID = cogentCard.PanelUserID;
					results.Templates = cogentCard.BioTemplateData;
					results.IssueDate = cogentCard.CardIssueDate;
					results.ExpirationDate = cogentCard.CardExpirationDate;
					results.SiteId = cogentCard.SiteID;
					results.SecurityFlags = cogentCard.SecurityFlags;
					results.DuressTemplateIndex = cogentCard.DuressFingerTemplateNumber;
				}
				finally
				{
					// As above, the serial is captured in finally so that a failed read can still
					// report which card it was.
					results.SerialNumber = cogentCard != null ? cogentCard.SerialNumber : string.Empty;
				}
				results.User.EyeColor = string.Empty;
				results.User.Gender = string.Empty;
				results.User.HairColor = string.Empty;
				results.User.Height = 0.0;
			}
			finally
			{
				reader.PowerOffCard();
			}

			return results;
		}

		// Used by CreateCardDataLocal.
		/// <summary>
		/// Structure to hold card types.
		/// </summary>
		public struct CardType
		{
			public byte Id;
			public byte[] adminData;
			public int adminDataSize;
			public byte adminUpperOffset;
			public byte adminLowerOffset;
		}


		/// <summary>
		/// Creates the card data local.
		/// </summary>
		/// <param name="layout">The layout.</param>
		/// <param name="userData">The user data.</param>
		/// <param name="prints">The prints.</param>
		/// <returns></returns>
		/// <exception cref="System.Exception">Fingerprint template size exceeds maximum memory size</exception>
		public byte[] CreateCardDataLocal(CardLayoutLocal layout, User userData, List<PrintLocal> prints)
		{
			CardType cardType = new CardType();
			// The layout must contain an Admin file, or First throws.
			var adminData = layout.CardFiles.First(file => file.FileType.Equals(CardFileLocal.CardFileType.Admin));

			cardType.adminData = new byte[adminData.FileSize];
			// The card type id byte comes from the layout's type Guid. Unrecognised Guids map to
			// 0x00.
			cardType.Id = ConvertCardTypeGuid(layout.CardTypeId);

			cardType.adminDataSize = 48;
			const int PERSONAL_DATA_SIZE = 96;
			const int TEMPLATE_DATA_SIZE = 48;

			// The admin file start is split big-endian into two bytes. Example: 0x0130 gives upper
			// 0x01 and lower 0x30.
			cardType.adminUpperOffset = (byte)((adminData.FileStart & 0xff00) >> 8);
			cardType.adminLowerOffset = (byte)(adminData.FileStart & 0xff);

			byte[] cardData = new byte[1699];

			//        AdminData{0}=HexId of card type{1byte}
			//        AdminData{1}=Upper byte of the admin file start.
			//        AdminData{2}=Lower byte of the admin file start.

			int offset = 0;

			Buffer.BlockCopy(BuildAdminData(cardType), 0, cardData, offset, cardType.adminDataSize + 3);
			offset += cardType.adminDataSize;

			Buffer.BlockCopy(BuildPersonalData(userData, PERSONAL_DATA_SIZE, cardType.Id), 0, cardData, offset, PERSONAL_DATA_SIZE);
			offset += PERSONAL_DATA_SIZE;
			// A template-sized gap is skipped here and left zero in cardData before the template
			// files.
			offset += TEMPLATE_DATA_SIZE;

			// Find CardFileLocals of type Template.
			var templateFiles = layout.CardFiles.Where(file => file.FileType.Equals(CardFileLocal.CardFileType.Template)).ToList();

			foreach (var file in templateFiles)
			{
				// IndexOf finds the first equal file, so templates are matched to prints by their
				// order among Template files.
				var index = templateFiles.IndexOf(file);
				byte[] printData = new byte[file.FileSize];

				// Template files with no matching print are written as all zero bytes.
				if (prints.Count < (index + 1))
				{
					for (int i = 0; i < file.FileSize; i++)
					{
						printData[i] = 0;
					}
				}
				else
				{
					// A print larger than its file throws, and a smaller one is zero-padded to the
					// file size.
					GetPrintData(printData, file.FileSize, prints[index]);
				}
				Buffer.BlockCopy(printData, 0, cardData, offset, file.FileSize);
				offset += file.FileSize;
			}


			return cardData;
		}

		/// <summary>
		/// Recycles the card.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="cardLayouts">The card layouts.</param>
		/// <param name="cardSerialNumber">The card serial number.</param>
		public void RecycleCardLocal(IReader reader, Dictionary<TorriBex.Data.LocalCard.CardTypeLocal, List<CardLayoutLocal>> cardLayouts, out string cardSerialNumber)
		{
			cardSerialNumber = string.Empty;
			try
			{
				byte[] power = reader.PowerOnCard();
				var cogent = new CogentCard(power);
				// Recycling needs the layouts so it can locate the card's files. The serial is
				// taken only after recycle succeeds.
				cogent.Recycle(reader, cardLayouts);
				cardSerialNumber = cogent.SerialNumber;
			}
			finally
			{
				reader.PowerOffCard();
			}
		}

		/// <summary>
		/// Discovers the card exclusions.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="exclusions">The exclusions.</param>
		/// <param name="cardSerialNumber">The card serial number.</param>
		public void DiscoverCardLocal(IReader reader, out List<int> exclusions, out string cardSerialNumber)
		{
			cardSerialNumber = string.Empty;
			try
			{
				byte[] power = reader.PowerOnCard();
				var cogent = new CogentCard(power);
				// Exclusions is assigned only by Discover. If Discover throws, the exception
				// propagates after power-off.
				cogent.Discover(reader, out exclusions);
				cardSerialNumber = cogent.SerialNumber;
			}
			finally
			{
				reader.PowerOffCard();
			}
		}

		/// <summary>
		/// Gets the local card type.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="cardType">Type of the card.</param>
		public void GetCardTypeLocal(IReader reader, out Guid? cardType)
		{
			cardType = null;
			try
			{
				byte[] power = reader.PowerOnCard();
				var cogent = new CogentCard(power);
				// CardType comes from the power-on response alone, with no further reader
				// commands.
				cardType = cogent.CardType;
			}
			finally
			{
				reader.PowerOffCard();
			}
		}

		/// <summary>
		/// Gets the local card serial number.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <returns></returns>
		public string GetCardSerialNumberLocal(IReader reader)
		{
			try
			{
				byte[] power = reader.PowerOnCard();
				var cogent = new CogentCard(power);
				// The return happens inside try, and power-off in finally still runs after the
				// serial is read.
				return cogent.GetCardSerialNumber(reader);
			}
			finally
			{
				reader.PowerOffCard();
			}
		}

		/// <summary>
		/// Builds the admin data.
		/// </summary>
		/// <param name="cardType">Type of the card.</param>
		/// <returns></returns>
		private byte[] BuildAdminData(CardType cardType)
		{
			// Layout: byte 0 is the type id, bytes 1 and 2 are the big-endian admin start, and the
			// admin data follows from byte 3.
			byte[] adminData = new byte[cardType.adminData.Length + 3];
			adminData[0] = cardType.Id;
			adminData[1] = cardType.adminUpperOffset;
			adminData[2] = cardType.adminLowerOffset;
			Buffer.BlockCopy(cardType.adminData, 0, adminData, 3, cardType.adminData.Length);

			return adminData;
		}

		private byte[] BuildPersonalData(User userData, int personalBlockSize, int cardTypeId)
		{
			byte[] personalData = new byte[personalBlockSize];
			byte[] cardExpDate = new byte[] { 0x12, 0x34, 0x56, 0x78, 0x90, 0x12, 0x34, 0x56, 0x78, 0x90, 0x12, 0x34, 0x56, 0x78, 0x90 };
			byte[] cardHolderStartDate = new byte[] { 0x30, 0x33, 0x31, 0x06, 0x32, 0x30, 0x31, 0x30 };
			byte[] cardIssuerDate = new byte[] { 0x30, 0x33, 0x31, 0x06, 0x32, 0x30, 0x31, 0x31 };

			string firstName = userData.FirstName;
			string lastName = userData.LastName;

			// Names are padded to 16, and only the first 16 ASCII bytes are copied, so longer
			// names are truncated. Non-ASCII characters become '?'.
			if (firstName.Length < 16)
				firstName = firstName.PadRight(16);
			if (lastName.Length < 16)
				lastName = lastName.PadRight(16);

			Guid guid = userData.Id;

			// The 16-byte Guid fills offsets 0 to 15. First name then goes at 16, last name at 32,
			// the date bytes at 48 to 62 and the type id at 63.
			Array.Copy(guid.ToByteArray(), personalData, userData.Id.ToByteArray().Length);
			Buffer.BlockCopy(Encoding.ASCII.GetBytes(firstName), 0, personalData, 16, 16);
			Buffer.BlockCopy(Encoding.ASCII.GetBytes(lastName), 0, personalData, 32, 16);
			Buffer.BlockCopy(cardExpDate, 0, personalData, 48, 15); 
			personalData[63] = (byte)cardTypeId;

			// Only the first ASCII byte of gender, hair colour and eye colour is stored.
			personalData[64] = (byte)Encoding.ASCII.GetBytes(userData.Gender).FirstOrDefault();
			// Height is truncated to a byte, so values above 255 wrap.
			personalData[65] = (byte)userData.Height;

			personalData[66] = (byte)Encoding.ASCII.GetBytes(userData.HairColor).FirstOrDefault();
			personalData[67] = (byte)Encoding.ASCII.GetBytes(userData.EyeColor).FirstOrDefault();
			Buffer.BlockCopy(cardHolderStartDate, 0, personalData, 68, 8);
			Buffer.BlockCopy(cardIssuerDate, 0, personalData, 76, 8);

			// Padding Section
			personalData[84] = 0x02;
			personalData[85] = 0x01;
			personalData[86] = 0xff;
			personalData[87] = 0xff;
			personalData[88] = 0xff;
			personalData[89] = 0xff;
			personalData[90] = 0xff;
			personalData[91] = 0xff;
			personalData[92] = 0xff;
			personalData[93] = 0xff;
			personalData[94] = 0xff;
			personalData[95] = 0xff;



			return personalData;
		}

		private byte[] BuildSplitData(CardLayoutLocal layout, int templateSplitDataSize)
		{
			byte[] splitData = new byte[templateSplitDataSize];
			int index = 0;
			foreach (CardFileSplitLocal info in layout.CardFileSplits)
			{
				// Each split takes 4 bytes, start then size, both big-endian. Example: start
				// 0x0200 and size 0x0100 give 02 00 01 00.
				splitData[index] = (byte)((info.SplitStart & 0xFF00) >> 8);
				index++;

				splitData[index] = (byte)(info.SplitStart & 0xFF);
				index++;

				splitData[index] = (byte)((info.SplitSize & 0xFF00) >> 8);
				index++;

				splitData[index] = (byte)(info.SplitSize & 0xFF);
				index++;
			}

			return splitData;
		}

		private byte ConvertCardTypeGuid(Guid guid)
		{
			//PATRON
			Guid patronGuid = new Guid("04DFD1DD-0A1D-4CFC-8382-85A19A3473C9");
			//LEGACY
			Guid legacyGuid = new Guid("8FD11C66-FB5B-4276-867A-FB9891D9AB1D");
			//UNKNOWN
			Guid unknownGuid = new Guid("00000000-0000-0000-0000-000000000000");

			// These return values match the CardTypeId column in the card types table above.
			if (guid.Equals(patronGuid))
				return 0x02;
			if (guid.Equals(legacyGuid))
				return 0x01;
			if (guid.Equals(unknownGuid))
				return 0x03;

			return 0x00;
		}

		private void GetPrintData(byte[] printData, int templateSize, PrintLocal print)
		{
			int printSize = print.Template.Length;

			if (printSize > templateSize)
				throw new Exception(Resource.FingerprintTemplateSizeExceededException);

			// Template bytes are copied, and the rest of printData up to templateSize is
			// zero-filled.
			for (int i = 0; i < templateSize; i++)
			{
				if (i < printSize)
				{
					printData[i] = print.Template[i];
				}
				else
				{
					printData[i] = 0;
				}
			}
		}


	}
}
