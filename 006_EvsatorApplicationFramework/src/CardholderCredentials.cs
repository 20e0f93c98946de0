/*
 * Holds three types. CardholderCredentials stores arbitrary key/value pairs for the typed getters
 * of AbstractRegistration, alongside fixed cardholder properties, and works out its CardType
 * lazily from the card ID and its certificates; that cached result is cleared whenever CardId or
 * RawCardId is assigned. Cbeff reads a biometric record from a byte array, using small struct
 * readers that each consume a fixed number of big-endian bytes from one shared stream in
 * declaration order. CbeffParser splits the same kind of record into an 88-byte header, a data
 * block and a signature, sized by lengths read from the header.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using log4net;
using Org.BouncyCastle.X509;

namespace Evsator.Application.Framework
{
	[Obfuscation]
	public class CardholderCredentials : AbstractRegistration, ICardholderCredentials
	{
		/// <summary>
		/// Entries keep insertion order. Set guarantees that each key appears only once, and every
		/// lookup is a linear scan.
		/// </summary>
		private readonly List<Pair> data = new List<Pair>();
		private string cardId;
		private string rawCardId;
		private DateTime expirationDate;
		private readonly List<ICertificate> certificates = new List<ICertificate>();
		private readonly List<byte[]> fingerprints = new List<byte[]>();
		private readonly List<IUserField> userFields = new List<IUserField>();
		private readonly List<IAccessRightAssignment> accessRightAssignments = new List<IAccessRightAssignment>();
		private readonly List<ICustomField> customFields = new List<ICustomField>();
		private string cardholderName;
		private DateTime dateOfBirth;
		private DateTime nextUpdate;
		private Image photo;
		private Status status;
		/// <summary>
		/// ANY is the initial value. It is replaced by the derived type the first time CardType is
		/// read after a successful derivation.
		/// </summary>
		private CardType cardType = Framework.CardType.ANY;
		/// <summary>
		/// Null means not yet derived, or derivation produced no result. The CardId and RawCardId
		/// setters reset it to null.
		/// </summary>
		private CardType? derivedCardType;
		private static readonly ILog log = LogManager.GetLogger(typeof (CardholderCredentials));

		public override int Count
		{
			get { return data.Count; }
		}

		public override ICollection<string> Keys
		{
			// A new list is built on each call, so changing the returned collection does not
			// change the stored pairs.
			get { return data.Select(x => x.Key).ToList(); }
		}

		public override object Get(string key, object defaultValue)
		{
			var pair = FindPair(key);
			return pair == null ? defaultValue : pair.Value;
		}

		/// <summary>
		/// Finds or adds the entry: an existing key keeps its position and only its value is
		/// replaced.
		/// </summary>
		public void Set(string name, object value)
		{
			var pair = FindPair(name);
			if (pair == null)
			{
				pair = new Pair();
				pair.Key = name;
				data.Add(pair);
			}
			pair.Value = value;
		}

		public T Get<T>(string name)
		{
			var val = default (T);
			var pair = FindPair(name);
			if (pair != null)
				val = pair.Value == null ? default (T) : (T) pair.Value;
			return val;
		}

		public ICollection<string> GetAllNames()
		{
			return Keys;
		}

		public CardType CardType
		{
			get
			{
				// When derivation yields nothing (null or empty card ID), it is tried again on
				// every read and the current cardType is returned. A value assigned through the
				// setter is therefore overwritten by the next successful derivation, and it sticks
				// only once a derived type is already cached.
				if (!derivedCardType.HasValue)
				{
					DeriveCardType();
					if (derivedCardType.HasValue)
						cardType = derivedCardType.Value;
				}
				return cardType;
			}
			set { cardType = value; }
		}

		/// <summary>
		/// Builds throwaway credentials. The certificate names are chosen so that DeriveCardType's
		/// name matching on "Signature" and "Card Authentication" picks each one up.
		/// </summary>
		public static CardType GetCardType(string cardId, byte[] cardAuthCert, byte[] signingCert)
		{
			var creds = new CardholderCredentials();
			creds.CardId = cardId;
			if (cardAuthCert != null && cardAuthCert.Length != 0)
				creds.Certificates.Add(new Certificate("X.509 Certificate for Card Authentication", cardAuthCert, true, DateTime.MinValue));
			if (signingCert != null && signingCert.Length != 0)
				creds.Certificates.Add(new Certificate("CHUID Signature", signingCert, true, DateTime.MinValue));
			return creds.CardType;
		}

		/// <summary>
		/// Only 32-character IDs examine certificates. A 36-character ID containing a hyphen gives
		/// PIVI, any other non-empty ID gives PROX, and a null or empty ID leaves the type unset.
		/// </summary>
		public void DeriveCardType()
		{
			if (cardId == null) return;
			if (cardId.Length == 32)
			{
				// The prefix checks come before any certificate parsing, so a matching prefix
				// decides the type even if certificates would say otherwise.
				if (cardId.StartsWith("99999999999999"))
					derivedCardType = Framework.CardType.PIVI;
				else if (cardId.StartsWith("7099"))
					derivedCardType = Framework.CardType.TWIC;
				else
				{
					try
					{
						var certificateParser = new X509CertificateParser();
						// The loop visits every certificate, and each match overwrites the
						// previous result. For example, a signature certificate that sets PIVI
						// followed by a card-authentication certificate ends as PIV or PUIV. The
						// inner breaks stop only the scan of key usages.
						foreach (var certificate in Certificates)
						{
							if (certificate.Name.Contains("Signature"))
							{
								var keyUsage = certificateParser.ReadCertificate(certificate.Content).GetExtendedKeyUsage();
								if (keyUsage != null)
								{
									foreach (string usage in keyUsage)
									{
										// These two extended-key-usage identifiers are the only
										// ones that map to a type here; a certificate with neither
										// leaves the current result unchanged.
										if (usage == "2.16.840.1.101.3.6.7")
										{
											derivedCardType = Framework.CardType.PIV;
											break;
										}
										if (usage == "2.16.840.1.101.3.8.7")
										{
											derivedCardType = Framework.CardType.PIVI;
											break;
										}
									}
								}
							}
							else if (certificate.Name.Contains("Card Authentication"))
							{
								var cert = certificateParser.ReadCertificate(certificate.Content);
								// PUIV requires the subject alternative name to carry a UUID and
								// no FASCN; every other combination gives PIV.
								derivedCardType = SanExtractor.GetUUID(cert) != null && SanExtractor.GetFASCN(cert) == null ? Framework.CardType.PUIV : Framework.CardType.PIV;
							}
						}
					}
					catch (Exception ex)
					{
						// A parse failure keeps whatever type earlier certificates already set,
						// and the method then falls through to the PIV fallback below.
						log.DebugFormat("Couldn't determine card type from certificate data: {0}", ex.Message);
					}

					if (derivedCardType == null)
						derivedCardType = Framework.CardType.PIV;
				}
			}
			else if (cardId.Length == 36 && cardId.Contains("-"))
				derivedCardType = Framework.CardType.PIVI;
			else if (cardId.Length > 0)
				derivedCardType = Framework.CardType.PROX;
			// This also logs when the type is still null, for example for an empty card ID.
			log.DebugFormat("Derived card type: {0}.", derivedCardType);
		}

		public string CardId
		{
			get { return cardId; }
			set
			{
				cardId = value;
				derivedCardType = null;
			}
		}

		public string RawCardId
		{
			get { return rawCardId; }
			set
			{
				rawCardId = value;
				derivedCardType = null;
			}
		}

		public DateTime ExpirationDate
		{
			get { return expirationDate; }
			set { expirationDate = value; }
		}

		public Image Photo
		{
			get { return photo; }
			set { photo = value; }
		}

		public string CardholderName
		{
			get { return cardholderName; }
			set { cardholderName = value; }
		}

		public DateTime DateOfBirth
		{
			get { return dateOfBirth; }
			set { dateOfBirth = value; }
		}

		public ICollection<ICertificate> Certificates
		{
			get { return certificates; }
		}

		public ICollection<byte[]> FingerprintTemplates
		{
			get { return fingerprints; }
		}

		public ICollection<IUserField> UserFields
		{
			get { return userFields; }
		}

		public ICollection<IAccessRightAssignment> AccessRights
		{
			get { return accessRightAssignments; }
		}

		public ICollection<ICustomField> CustomFields
		{
			get { return customFields; }
		}

		public DateTime NextUpdate
		{
			get { return nextUpdate; }
			set { nextUpdate = value; }
		}

		public Status Status
		{
			get { return status; }
			set { status = value; }
		}

		private Pair FindPair(string name)
		{
			// Keys are matched with ==, which is an ordinal, case-sensitive comparison, so "Name"
			// and "name" are separate entries.
			return data.FirstOrDefault(pair => pair.Key == name);
		}
	}

	/// <summary>
	/// Decodes a fixed-layout big-endian biometric record: an 88-byte header, then a format block,
	/// a feature block and an image block. The record is read once in the constructor, and each
	/// field is exposed read-only.
	/// </summary>
	[Obfuscation]
	public class Cbeff
	{
		/// <summary>
		/// Each reader wraps the shared stream in a new BinaryReader and never disposes it, which
		/// keeps the stream open. Every read advances the stream's position, so the order of
		/// FromStream calls defines the record layout.
		/// </summary>
		private struct SingleByteInteger
		{
			public byte Value;
			private const int readCount = 1;

			public static SingleByteInteger FromStream(Stream stream)
			{
				var reader = new BinaryReader(stream);
				return new SingleByteInteger {Value = (byte) Endian.ReadInt(reader, readCount, Endian.ByteOrder.BigEndian)};
			}
		}

		private struct TwoByteInteger
		{
			public ushort Value;
			private const int readCount = 2;

			public static TwoByteInteger FromStream(Stream stream)
			{
				var reader = new BinaryReader(stream);
				return new TwoByteInteger {Value = (ushort) Endian.ReadInt(reader, readCount, Endian.ByteOrder.BigEndian)};
			}
		}

		private struct FourByteInteger
		{
			public uint Value;
			private const int readCount = 4;

			public static FourByteInteger FromStream(Stream stream)
			{
				var reader = new BinaryReader(stream);
				return new FourByteInteger {Value = (uint) Endian.ReadInt(reader, readCount, Endian.ByteOrder.BigEndian)};
			}
		}

		private struct FormatIdentifierString
		{
			public string Identifier;
			private const int readCount = 4;

			public static FormatIdentifierString FromStream(Stream stream)
			{
				var reader = new BinaryReader(stream);
				// Near the end of the data, ReadBytes can return fewer than four bytes, and
				// GetString then throws because it still asks for four.
				return new FormatIdentifierString {Identifier = Encoding.ASCII.GetString(reader.ReadBytes(readCount), 0, readCount)};
			}
		}

		private struct HeaderVersionString
		{
			public string Version;
			private const int readCount = 4;

			public static HeaderVersionString FromStream(Stream stream)
			{
				var reader = new BinaryReader(stream);
				return new HeaderVersionString {Version = Encoding.ASCII.GetString(reader.ReadBytes(readCount), 0, readCount)};
			}
		}

		private struct Blob
		{
			public byte[] Value;

			public static Blob FromStream(Stream stream, int count)
			{
				var reader = new BinaryReader(stream);
				return new Blob {Value = reader.ReadBytes(count)};
			}
		}

		private class Endian
		{
			public enum ByteOrder
			{
				LittleEndian,
				BigEndian,
			};

			private static byte[] ReadBytes(BinaryReader reader, int fieldSize, ByteOrder byteOrder)
			{
				// The array always has four bytes (fieldSize plus 4 minus fieldSize), so
				// BitConverter.ToInt32 has enough input even for a 2-byte field.
				var bytes = new byte[fieldSize + (sizeof (int) - fieldSize)];

				if (byteOrder == ByteOrder.LittleEndian)
					return reader.ReadBytes(fieldSize);
				// Bytes are stored in reverse order, so that on a little-endian host BitConverter
				// reads them as big-endian. For example, input 01 02 becomes [02,01,0,0], and
				// ToInt16 gives 0x0102, which is 258.
				for (var index = fieldSize - 1; index > -1; index--)
					bytes[index] = reader.ReadByte();
				return bytes;
			}

			public static int ReadInt(BinaryReader reader, int byteCount, ByteOrder byteOrder)
			{
				if (reader == null) throw new ArgumentNullException("reader");
				switch (byteCount)
				{
					case 1:
						return reader.ReadByte();
					case 2:
						// Results are signed here. A field with its top bit set comes back
						// negative, and the caller's (ushort) or (uint) cast restores the original
						// bits.
						return byteOrder == ByteOrder.LittleEndian
							       ? reader.ReadInt16()
							       : BitConverter.ToInt16(ReadBytes(reader, byteCount, ByteOrder.BigEndian), 0);
					case 4:
						return byteOrder == ByteOrder.LittleEndian
							       ? reader.ReadInt32()
							       : BitConverter.ToInt32(ReadBytes(reader, byteCount, ByteOrder.BigEndian), 0);
					default:
						throw new ArgumentNullException("byteCount");
				}
			}
		}

		private readonly string headerVersion;
		private readonly string formatIdentifier;
		private readonly uint recordLength;
		private readonly ushort numImages;
		private readonly uint bdbLength;
		private readonly uint sbLength;
		private readonly DateTime notBefore;
		private readonly DateTime notAfter;
		private readonly byte patronHeaderVersion;
		private readonly byte securityOptions;
		private readonly uint fibBlockLength;
		private readonly byte[] fibFeatureBlock;
		private readonly ushort fibNumFeaturePoints;
		private readonly byte fibGender;
		private readonly byte fibEyeColor;
		private readonly byte fibHairColor;
		private readonly uint fibFeatureMask;
		private readonly ushort fibExpression;
		private readonly byte iibFacialImageType;
		private readonly byte iibImageDataType;
		private readonly ushort iibWidth;
		private readonly ushort iibHeight;
		private readonly byte iibImageColorSpace;
		private readonly byte iibSourceType;
		private readonly ushort iibDeviceType;
		private readonly ushort iibQuality;
		private readonly byte[] imageData;
		private readonly uint imageDataLength;
		private readonly byte[] rawData;

		public byte[] RawData
		{
			get { return rawData; }
		}

		/// <summary>
		/// Leaves every field at its default; RawData is null.
		/// </summary>
		public Cbeff()
		{
		}

		public Cbeff(byte[] data)
		{
			// The caller's array itself is kept, not a copy.
			rawData = data;
			var stream = new MemoryStream(data);

			// The first eight bytes are two single-byte fields, a 4-byte data-block length and a
			// 2-byte signature length.
			patronHeaderVersion = SingleByteInteger.FromStream(stream).Value;
			securityOptions = SingleByteInteger.FromStream(stream).Value;
			bdbLength = FourByteInteger.FromStream(stream).Value;
			sbLength = TwoByteInteger.FromStream(stream).Value;

			// These 80 bytes complete the 88-byte header. Only the two dates at offsets 12 and 20
			// inside this block are kept.
			var blob = Blob.FromStream(stream, 80);
			notBefore = ToDateTime(blob.Value, 12);
			notAfter = ToDateTime(blob.Value, 20);

			formatIdentifier = FormatIdentifierString.FromStream(stream).Identifier;
			headerVersion = HeaderVersionString.FromStream(stream).Version;

			recordLength = FourByteInteger.FromStream(stream).Value;
			numImages = TwoByteInteger.FromStream(stream).Value;

			fibBlockLength = FourByteInteger.FromStream(stream).Value;
			fibNumFeaturePoints = TwoByteInteger.FromStream(stream).Value;
			fibGender = SingleByteInteger.FromStream(stream).Value;
			fibEyeColor = SingleByteInteger.FromStream(stream).Value;
			fibHairColor = SingleByteInteger.FromStream(stream).Value;
			// Three bytes are assembled high byte first; bytes 01 02 03 give 0x010203.
			fibFeatureMask = 0;
			fibFeatureMask |= (uint) SingleByteInteger.FromStream(stream).Value << 16;
			fibFeatureMask |= (uint) SingleByteInteger.FromStream(stream).Value << 8;
			fibFeatureMask |= SingleByteInteger.FromStream(stream).Value;
			fibExpression = TwoByteInteger.FromStream(stream).Value;
			// These six bytes are read and discarded, which moves the stream to the feature
			// points.
			Blob.FromStream(stream, 6);
			if (FibNumFeaturePoints > 0)
			{
				// Each feature point takes 8 bytes, so 3 points need 24 bytes. With zero points
				// nothing is read and FibFeatureBlock stays null.
				fibFeatureBlock = new byte[FibNumFeaturePoints*8];
				Blob.FromStream(stream, FibFeatureBlock.Length).Value.CopyTo(fibFeatureBlock, 0);
			}

			iibFacialImageType = SingleByteInteger.FromStream(stream).Value;
			iibImageDataType = SingleByteInteger.FromStream(stream).Value;
			iibWidth = TwoByteInteger.FromStream(stream).Value;
			iibHeight = TwoByteInteger.FromStream(stream).Value;
			iibImageColorSpace = SingleByteInteger.FromStream(stream).Value;
			iibSourceType = SingleByteInteger.FromStream(stream).Value;
			iibDeviceType = TwoByteInteger.FromStream(stream).Value;
			iibQuality = TwoByteInteger.FromStream(stream).Value;

			// The block's fixed part is 32 bytes plus 8 per feature point. For example,
			// fibBlockLength 1000 with 2 points gives a header of 48 and an imageDataLength of
			// 952.
			var fibHeaderLength = 32 + FibNumFeaturePoints*8;
			if (fibBlockLength < fibHeaderLength)
				throw new InvalidDataException("FIB block length is smaller than its header");
			imageDataLength = (uint) (fibBlockLength - fibHeaderLength);
			var remaining = stream.Length - stream.Position;
			// Image bytes are capped at what remains in the stream, so ImageData can be shorter
			// than ImageDataLength, which keeps the declared size.
			imageData = Blob.FromStream(stream, (int) Math.Min(ImageDataLength, remaining)).Value;
		}

		public static DateTime ToDateTime(byte[] data, int offset)
		{
			// Eight bytes must be available from offset, although only seven are read.
			if (offset + 8 > data.Length)
				throw new Exception("Not enough data to extract date");
			// The year is the first byte times 100 plus the second byte. A month, day or time byte
			// that is out of range makes the DateTime constructor throw.
			var year = data[offset]*100 + data[offset + 1];
			var month = data[offset + 2];
			var day = data[offset + 3];
			var hour = data[offset + 4];
			var minute = data[offset + 5];
			var second = data[offset + 6];
			return new DateTime(year, month, day, hour, minute, second, DateTimeKind.Utc);
		}

		public ushort IibQuality
		{
			get { return iibQuality; }
		}

		public ushort IibDeviceType
		{
			get { return iibDeviceType; }
		}

		public byte IibSourceType
		{
			get { return iibSourceType; }
		}

		public byte IibImageColorSpace
		{
			get { return iibImageColorSpace; }
		}

		public ushort IibHeight
		{
			get { return iibHeight; }
		}

		public ushort IibWidth
		{
			get { return iibWidth; }
		}

		public byte IibImageDataType
		{
			get { return iibImageDataType; }
		}

		public byte IibFacialImageType
		{
			get { return iibFacialImageType; }
		}

		public ushort FibExpression
		{
			get { return fibExpression; }
		}

		public byte FibHairColor
		{
			get { return fibHairColor; }
		}

		public byte FibEyeColor
		{
			get { return fibEyeColor; }
		}

		public byte FibGender
		{
			get { return fibGender; }
		}

		public uint FibFeatureMask
		{
			get { return fibFeatureMask; }
		}

		public string FormatIdentifier
		{
			get { return formatIdentifier; }
		}

		public uint RecordLength
		{
			get { return recordLength; }
		}

		public byte PatronHeaderVersion
		{
			get { return patronHeaderVersion; }
		}

		public byte SecurityOptions
		{
			get { return securityOptions; }
		}

		public uint BDBLength
		{
			get { return bdbLength; }
		}

		public uint SbLength
		{
			get { return sbLength; }
		}

		public string HeaderVersion
		{
			get { return headerVersion; }
		}

		public ushort NumImages
		{
			get { return numImages; }
		}

		public uint FibBlockLength
		{
			get { return fibBlockLength; }
		}

		public byte[] ImageData
		{
			get { return imageData; }
		}

		public DateTime NotBefore
		{
			get { return notBefore; }
		}

		public DateTime NotAfter
		{
			get { return notAfter; }
		}

		public byte[] FibFeatureBlock
		{
			get { return fibFeatureBlock; }
		}

		public ushort FibNumFeaturePoints
		{
			get { return fibNumFeaturePoints; }
		}

		public uint ImageDataLength
		{
			get { return imageDataLength; }
		}
	}

	/// <summary>
	/// CBEFF Structure is as follows:
	/// (Section A)(Section B)(Section C)
	/// Section A is the header section
	/// Section B is the data section
	/// Section C is the signature section
	/// 
	/// Section B contains:
	/// Patron Header(variable length)
	/// FIB 
	///	IIB (variable length)
	/// All fields contain the bytes in HIGH BYTE first order
	/// </summary>
	public class CbeffParser
	{
		private readonly byte[] header;
		private readonly byte[] dataBlock;
		private readonly byte[] signature;

		public CbeffParser(byte[] data)
			: this(new MemoryStream(data))
		{
		}

		public CbeffParser(Stream data)
		{
			// The first 88 bytes are copied as the header, matching the header size that Cbeff
			// consumes.
			header = new byte[88];
			data.Read(header, 0, header.Length);

			// The stream is rewound into the header, so it must be seekable. The data-block length
			// is read from bytes 2 to 5 and the signature length from bytes 6 and 7, high byte
			// first; for example, 00 00 01 00 gives 256.
			data.Position = 2;
			var dataLength = ((byte) data.ReadByte() << 24) + ((byte) data.ReadByte() << 16) + ((byte) data.ReadByte() << 8) + (byte) data.ReadByte();
			var signatureLength = ((byte) data.ReadByte() << 8) + (byte) data.ReadByte();

			// Position moves from 8 to 88, where the data block starts.
			data.Position += 80;

			// A length whose top bit is set comes out negative and is rejected here, as is any
			// length larger than the bytes left after the header.
			if (dataLength < 0 || dataLength > data.Length - data.Position)
				throw new InvalidDataException("CBEFF data length is out of range");
			dataBlock = new byte[dataLength];
			data.Read(dataBlock, 0, dataBlock.Length);
			// The signature starts immediately after the data block.
			signature = new byte[signatureLength];
			data.Read(signature, 0, signature.Length);
		}

		public byte[] Header
		{
			// The properties return the internal arrays themselves, so changes made by callers
			// show through.
			get { return header; }
		}

		public byte[] Data
		{
			get { return dataBlock; }
		}

		public byte[] Signature
		{
			get { return signature; }
		}
	}
}
