/*
 * Describes, as fixed tables, where named data items sit on several kinds of card and how their
 * raw bytes become usable values. Each static method in CardLayouts builds a CardLayout from a
 * name and an ordered list of Container objects. Each container has a name, a byte-array
 * identifier, a boolean flag and a list of Element entries. Each element pairs a name with a
 * one-byte tag, and may add a converter and an Element.Types marker. The converter classes at the
 * end implement IDataConverter.Convert and turn an element's bytes into trimmed ASCII text, a
 * dashed lowercase hex GUID string, the unchanged array, a DateTime or null, or a parsed 25-byte
 * FASC-N. Nothing is cached, so each call yields new layout and converter instances.
 */
using System;
using System.Text;
using Org.BouncyCastle.Asn1.X509;
using System.ComponentModel;
using System.Drawing;
using System.Text.RegularExpressions;
using Evsator.Application.Framework;
using Org.BouncyCastle.Crypto.Digests;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Cms;
using System.Globalization;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	/// Holds one factory method per card kind, and the methods share no state. Identifier length
	/// varies by layout: the GSC and CAC tables use two-byte container identifiers, most PIV and
	/// all TWIC containers use three bytes, and the Lenel DESFire table uses one byte. Element tags
	/// are a single byte and repeat across containers, and in a few places within one container, so
	/// a tag alone does not identify an element.
	/// </summary>
	public static class CardLayouts
	{
		/// <summary>
		/// Builds the GSC layout of eight containers. Only some elements carry converters. The
		/// three name parts become ASCII text marked CardholderName, and the date fields go through
		/// DateTimeConverter. SEIWG Data is parsed as a FASC-N and marked ID. The biometric
		/// template and certificate stay raw bytes, marked Fingerprint and RequiredCertificate.
		/// Only Card Information's Expiration Date at tag 0x53 is marked ExpirationDate; the PKI
		/// container's Expiration Date at 0x72 is converted but unmarked.
		/// </summary>
		public static CardLayout GetGscisCardLayout()
		{
			// The CCC container lists its fourteen tags without converters, as the CAC table does,
			// while the PIV table gives the same fourteen tags a ByteArrayConverter each; changing
			// one CCC definition does not change the others.
			return new CardLayout("GSC", new Container[]
			{
				new Container("CCC", new byte[]{0xDB, 0x0 }, true, new Element[]{
					new Element("Card Identifier", 0xf0),
					new Element("Capability Container version number", 0xf1),
					new Element("Capability Grammar version number", 0xf2),
					new Element("Application CardURL", 0xf3),
					new Element("PKCS#15", 0xf4),
					new Element("Registered Data Model number", 0xf5),
					new Element("Access Control Rule Table", 0xf6),
					new Element("CARD APDUs", 0xf7),
					new Element("Redirection Tag", 0xfa),
					new Element("Capability Tuples", 0xfb),
					new Element("Status Tuples", 0xfc),
					new Element("Next CCC", 0xfd),
					new Element("Extended Application CardURL", 0xe3),
					new Element("Security Object Buffer", 0xb4)
				}),
				new Container("General Information", new byte[]{0x20, 0x00 }, false, new Element[] {
					new Element("First Name", 0x01, new AsciiStringConverter(), Element.Types.CardholderName),
					new Element("Middle Name", 0x02, new AsciiStringConverter(), Element.Types.CardholderName),
					new Element("Last Name", 0x03, new AsciiStringConverter(), Element.Types.CardholderName),
					new Element("Suffix", 0x04),
					new Element("Government Agency", 0x05),
					new Element("Bureau Name", 0x06),
					new Element("Agency Bureau Code", 0x07),
					new Element("Department Code", 0x08),
					new Element("Position/Title", 0x09),
					new Element("Building Name", 0x10),
					new Element("Office Address 1", 0x11),
					new Element("Office Address 2", 0x12),
					new Element("Office City", 0x13),
					new Element("Office State", 0x14),
					new Element("Office ZIP", 0x15),
					new Element("Office Country", 0x16),
					new Element("Office Phone", 0x17),
					new Element("Office Extension", 0x18),
					new Element("Office Fax", 0x19),
					new Element("Office Email", 0x1a),
					new Element("Office Room Number", 0x1b),
					new Element("Non-Government Agency", 0x1C),
					new Element("SSN Designator", 0x1d)
				}),
				new Container("Protected Personal Information", new byte[]{0x21, 0x00 }, true, new Element[] {
					new Element("Social Security Number", 0x20),
					new Element("Date of Birth", 0x21, new DateTimeConverter()),
					new Element("Gender", 0x22),
				}),
				new Container("Access Control", new byte[]{0x30, 0x00 }, false, new Element[] {
					new Element("SEIWG Data",  0x30, new FascnConverter(), Element.Types.ID),
					new Element("PIN",  0x31),
					new Element("Domain (Facility / System ID)",  0x32)
				}),
				new Container("Login Information", new byte[]{0x40, 0x00 }, true, new Element[] {
					new Element("User ID",  0x40),
					new Element("Domain",  0x41),
					new Element("Password",  0x42)
				}),
				new Container("Card Information", new byte[]{ 0x50, 0x00 }, false, new Element[] {
					new Element("Issuer ID",  0x50),
					new Element("Issuance Counter",  0x51),
					new Element("Issue Date",  0x52, new DateTimeConverter()),
					new Element("Expiration Date",  0x53, new DateTimeConverter(), Element.Types.ExpirationDate),
					new Element("Card Type",  0x54),
					new Element("Demographic Data Load Date",  0x55, new DateTimeConverter()),
					new Element("Demographic Data Expiration Date",  0x56, new DateTimeConverter()),
					new Element("Card Security Code",  0x57),
					new Element("Card ID AID",  0x58)
				}),
				new Container("Biometrics - X.509 Certificate", new byte[]{ 0x60, 0x00 }, false, new Element[] {
					new Element("Template",  0x60, new ByteArrayConverter(), Element.Types.Fingerprint),
					new Element("Certificate",  0x61, new ByteArrayConverter(), Element.Types.RequiredCertificate)
				}),
				new Container("PKI - Digital Signature Certificates", new byte[]{ 0x70, 0x00 }, true, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("Issue Date",  0x71, new DateTimeConverter()),
					new Element("Expiration Date",  0x72, new DateTimeConverter())
				}),
			});
		}
		/// <summary>
		/// Builds the CAC layout of twelve containers. Three elements are marked ID: the DoD EDI
		/// Person Identifier as ASCII text, and the SEIWG File element and the CHUID FASC-N, both
		/// parsed by FascnConverter. Person Instance also has a SEIWG Data element at tag 0x30 with
		/// FascnConverter but no marker. Two elements are marked ExpirationDate: Person Instance
		/// tag 0x63 and CHUID tag 0x35. The three PKI key containers mark their certificates
		/// RequiredCertificate, while the PKI Certificate container marks its certificate
		/// OptionalCertificate.
		/// </summary>
		public static CardLayout GetCacCardLayout()
		{
			// Login Information here differs from the GSC table. Tags 0x43 and 0x44 take the place
			// of the GSC Password tag 0x42, and the container identifier is {0x03, 0x00} rather
			// than {0x40, 0x00}.
			return new CardLayout("CAC", new Container[]
			{
				new Container("CCC", new byte[]{0xDB, 0x0 }, true, new Element[]{
					new Element("Card Identifier", 0xf0),
					new Element("Capability Container version number", 0xf1),
					new Element("Capability Grammar version number", 0xf2),
					new Element("Application CardURL", 0xf3),
					new Element("PKCS#15", 0xf4),
					new Element("Registered Data Model number", 0xf5),
					new Element("Access Control Rule Table", 0xf6),
					new Element("CARD APDUs", 0xf7),
					new Element("Redirection Tag", 0xfa),
					new Element("Capability Tuples", 0xfb),
					new Element("Status Tuples", 0xfc),
					new Element("Next CCC", 0xfd),
					new Element("Extended Application CardURL", 0xe3),
					new Element("Security Object Buffer", 0xb4)
				}),
				new Container("Person Instance", new byte[]{0x02, 0x00 }, true, new Element[] {
					new Element("Person First Name", 0x01, new AsciiStringConverter(), Element.Types.CardholderName),
					new Element("Person Middle Name", 0x02, new AsciiStringConverter(), Element.Types.CardholderName),
					new Element("Person Last Name", 0x03, new AsciiStringConverter(), Element.Types.CardholderName),
					new Element("Person Cadence Name", 0x04),
					new Element("Person Identifier", 0x05),
					new Element("Date of Birth", 0x06, new DateTimeConverter()),
					new Element("Sex Category Code", 0x07),
					new Element("Person Identifier Type Code", 0x08),
					new Element("Blood Type Code", 0x11),
					new Element("DoD EDI Person Identifier", 0x17, new AsciiStringConverter(), Element.Types.ID),
					new Element("Organ Donor", 0x18),
					new Element("Identification Card Issue Date", 0x62, new DateTimeConverter()),
					new Element("Identification Card Expiration Date", 0x63, new DateTimeConverter(), Element.Types.ExpirationDate),
					new Element("Date Demographic Data was Loaded on Chip", 0x65, new DateTimeConverter()),
					new Element("Date Demographic Data on Chip Expires", 0x66, new DateTimeConverter()),
					new Element("Card Instance Identifier", 0x67),
					new Element("SEIWG Data",  0x30, new FascnConverter())
				}),
				new Container("SEIWG File", new byte[]{0x0, 0x07 }, false, new Element[] {
					new Element("SEIWG File",  0x30, new FascnConverter(), Element.Types.ID)
				}),
				new Container("Benefits Information", new byte[]{0x02, 0x02 }, true, new Element[] {
					new Element("Exchange Code", 0x12),
					new Element("Commissary Code", 0x13),
					new Element("MWR Code", 0x14),
					new Element("Non-Medical Benefits Association End Date", 0x1b, new DateTimeConverter()),
					new Element("Direct Care End Date", 0x1c, new DateTimeConverter()),
					new Element("Civilian Health Care Entitlement Type Code", 0xd0),
					new Element("Direct Care Benefit Type Code", 0xd1),
					new Element("Civilian Health Care End Date", 0xd2, new DateTimeConverter())
				}),
				new Container("Other Benefits", new byte[]{0x02, 0x03 }, true, new Element[] {
					new Element("Meal Plan Type Code", 0x1a)
				}),
				new Container("Personnel File", new byte[]{0x02, 0x01 }, true, new Element[] {
					new Element("DoD Contractor Function Code", 0x19),
					new Element("US Government Agency/Subagency Code", 0x20),
					new Element("Branch of Service Code", 0x24),
					new Element("Pay Grade Code", 0x25),
					new Element("Rank Code", 0x26),
					new Element("Personnel Category Code", 0x34),
					new Element("Non-US Government Agency/Subagency Code", 0x35),
					new Element("Pay Plan Code", 0x36),
					new Element("Personnel Entitlement Condition Code", 0xd3)
				}),
				new Container("Login Information", new byte[]{0x03, 0x00 }, true, new Element[] {
					new Element("User ID",  0x40),
					new Element("Domain",  0x41),
					new Element("PasswordInfo",  0x43),
					new Element("ApplicationName",  0x44)
				}),
				new Container("PKI Certificate", new byte[]{0x2, 0xFE }, true, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter(), Element.Types.OptionalCertificate),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
				new Container("CHUID", new byte[]{ 0x30, 0x00 }, false, new Element[] {
					new Element("FASC-N",  0x30, new FascnConverter(), Element.Types.ID),
					new Element("Agency Code",  0x31),
					new Element("Organization Identifier",  0x32),
					new Element("DUNS",  0x33),
					new Element("GUID",  0x34, new GuidConverter()),
					new Element("Expiration Date",  0x35, new DateTimeConverter(), Element.Types.ExpirationDate),
					new Element("Authentication Key Map",  0x3D, new ByteArrayConverter()),
					new Element("Issuer Asymmetric Signature",  0x3E, new ByteArrayConverter()),
				}),
				new Container("PKI Signature Key", new byte[]{ 0x01, 0x01 }, true, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter(), Element.Types.RequiredCertificate),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
				new Container("PKI Identity Key", new byte[]{ 0x01, 0x00 }, true, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter(), Element.Types.RequiredCertificate),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
				new Container("PKI Encryption Key", new byte[]{ 0x01, 0x02 }, true, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter(), Element.Types.RequiredCertificate),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
			});
		}
		/// <summary>
		/// Builds the PIV layout of thirty-six containers, most with three-byte identifiers.
		/// Discovery Object uses the single byte 0x7E, and the biometric group template uses two
		/// bytes. Twenty retired key-management certificate containers run consecutively from 0x0d
		/// to 0x20 in the last identifier byte, each with raw-byte Certificate, CertInfo and MSCUID
		/// and no markers. Only the PIV Authentication certificate is marked RequiredCertificate;
		/// the digital signature, key management, card authentication and content signing
		/// certificates are OptionalCertificate. The printed expiration date is converted but
		/// unmarked; the ExpirationDate marker sits on the CHUID element at tag 0x35.
		/// </summary>
		public static CardLayout GetPivCardLayout()
		{
			// CHUID lists tag 0x3E twice, once as raw bytes and once through
			// SignatureCertificateConverter. The facial image container lists tag 0xBC twice, once
			// through ImageConverter marked Photo and once through CbeffConverter. The two hash
			// elements use tags 0x00 and 0x01 with HashConverter, and each gets its own new digest
			// object and a name string. In the four active certificate containers MSCUID has no
			// converter, whereas the retired containers give it ByteArrayConverter.
			return new CardLayout("PIV", new Container[]
			{
				new Container("CCC", new byte[]{0x5f, 0xc1, 0x07 }, true, new Element[]{
					new Element("Card Identifier", 0xf0, new ByteArrayConverter()),
					new Element("Capability Container version number", 0xf1, new ByteArrayConverter()),
					new Element("Capability Grammar version number", 0xf2, new ByteArrayConverter()),
					new Element("Application CardURL", 0xf3, new ByteArrayConverter()),
					new Element("PKCS#15", 0xf4, new ByteArrayConverter()),
					new Element("Registered Data Model number", 0xf5, new ByteArrayConverter()),
					new Element("Access Control Rule Table", 0xf6, new ByteArrayConverter()),
					new Element("CARD APDUs", 0xf7, new ByteArrayConverter()),
					new Element("Redirection Tag", 0xfa, new ByteArrayConverter()),
					new Element("Capability Tuples", 0xfb, new ByteArrayConverter()),
					new Element("Status Tuples", 0xfc, new ByteArrayConverter()),
					new Element("Next CCC", 0xfd, new ByteArrayConverter()),
					new Element("Extended Application CardURL", 0xe3, new ByteArrayConverter()),
					new Element("Security Object Buffer", 0xb4, new ByteArrayConverter())
				}),
				new Container("CHUID", new byte[]{0x5f, 0xc1, 0x02 }, false, new Element[] {
					new Element("FASC-N",  0x30, new FascnConverter(), Element.Types.ID),
					new Element("Agency Code",  0x31),
					new Element("Organization Identifier",  0x32),
					new Element("DUNS",  0x33),
					new Element("GUID",  0x34, new GuidConverter()),
					new Element("Expiration Date",  0x35, new DateTimeConverter(), Element.Types.ExpirationDate),
					new Element("Authentication Key Map",  0x3D, new ByteArrayConverter()),
					new Element("Issuer Asymmetric Signature",  0x3E, new ByteArrayConverter()),
					new Element("Issuer Asymmetric Signature Certificate",  0x3E, new SignatureCertificateConverter()),
					new Element("SHA1Hash", 0x00, new HashConverter( new Sha1Digest(), "CHUID.SHA1Hash") ),
					new Element("SHA256Hash", 0x01, new HashConverter( new Sha256Digest(), "CHUID.SHA256Hash") )
				}),
				new Container("X.509 Certificate for PIV Authentication", new byte[]{ 0x5f, 0xc1, 0x05 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter(), Element.Types.RequiredCertificate),
					new Element("CertiInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72)
				}),
				new Container("Card Holder Fingerprints", new byte[]{ 0x5f, 0xc1, 0x03 }, true, new Element[] {
					new Element("Fingerprint I",  0xBC, new ByteArrayConverter(), Element.Types.Fingerprint),
					new Element("Fingerprint II",  0xBD, new ByteArrayConverter(),  Element.Types.Fingerprint),

				}),
				new Container("Printed Information",  new byte[]{ 0x5f, 0xc1, 0x09 }, true, new Element[] {
					new Element("Name",  0x01, new AsciiStringConverter(), Element.Types.CardholderName),
					new Element("Employee Affiliation line 1",  0x02),
					new Element("Employee Affiliation line 2",  0x03),
					new Element("Expiration date",  0x04, new DateTimeConverter()),
					new Element("Agency Card Serial Number",  0x05),
					new Element("Issuer Identification",  0x06),
					new Element("Organization Affiliation line 1",  0x07),
					new Element("Organization Affiliation line 2",  0x08)
				}),
				new Container("Card Holder Facial Image",  new byte[]{ 0x5f, 0xc1, 0x08 }, true, new Element[] {
					new Element("Image for Visual Verification", 0xBC, new ImageConverter(), Element.Types.Photo ),
					new Element("CBEFF", 0xBC, new CbeffConverter() )
				}),
				new Container("X.509 Certificate for Digital Signature", new byte[]{ 0x5f, 0xc1, 0x0A }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter(), Element.Types.OptionalCertificate),
					new Element("CertiInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72)
				}),
				new Container("X.509 Certificate for Key Management", new byte[]{ 0x5f, 0xc1, 0x0B }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter(), Element.Types.OptionalCertificate),
					new Element("CertiInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72)
				}),
				new Container("X.509 Certificate for Card Authentication", new byte[]{0x5f, 0xc1, 0x01 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter(), Element.Types.OptionalCertificate),
					new Element("CertiInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72)
				}),
				new Container("Security Object", new byte[]{ 0x5f, 0xc1, 0x06 }, true, new Element[] {
					new Element("Mapping of DG to ContainerID",  0xba, new ByteArrayConverter()),
					new Element("Security Object",  0xbb, new ByteArrayConverter())
				}),
				new Container("Discovery Object", new byte[]{ 0x7E }, true, new Element[] {
					new Element("Discovery Object",  0xba, new ByteArrayConverter())
				}),
                new Container("Key History Object",  new byte[]{ 0x5f, 0xc1, 0x0c }, false, new Element[] {
					new Element("keysWithOnCardCerts",  0xc1, new ByteArrayConverter()),
					new Element("keysWithOffCardCerts",  0xc2, new ByteArrayConverter()),
					new Element("offCardCertURL",  0xf3, new AsciiStringConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 1", new byte[]{ 0x5f, 0xc1, 0x0d }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 2", new byte[]{ 0x5f, 0xc1, 0x0e }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 3", new byte[]{ 0x5f, 0xc1, 0x0f }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 4", new byte[]{ 0x5f, 0xc1, 0x10 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 5", new byte[]{ 0x5f, 0xc1, 0x11 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 6", new byte[]{ 0x5f, 0xc1, 0x12 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 7", new byte[]{ 0x5f, 0xc1, 0x13 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 8", new byte[]{ 0x5f, 0xc1, 0x14 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 9", new byte[]{ 0x5f, 0xc1, 0x15 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 10", new byte[]{ 0x5f, 0xc1, 0x16 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 11", new byte[]{ 0x5f, 0xc1, 0x17 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 12", new byte[]{ 0x5f, 0xc1, 0x18 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 13", new byte[]{ 0x5f, 0xc1, 0x19 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 14", new byte[]{ 0x5f, 0xc1, 0x1a }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 15", new byte[]{ 0x5f, 0xc1, 0x1b }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 16", new byte[]{ 0x5f, 0xc1, 0x1C }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 17", new byte[]{ 0x5f, 0xc1, 0x1d }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 18", new byte[]{ 0x5f, 0xc1, 0x1e }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 19", new byte[]{ 0x5f, 0xc1, 0x1f }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Retired X.509 Certificate for Key Management 20", new byte[]{ 0x5f, 0xc1, 0x20 }, false, new Element[] {
					new Element("Certificate",  0x70, new ByteArrayConverter()),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("MSCUID",  0x72, new ByteArrayConverter())
				}),
                new Container("Cardholder Iris Images", new byte[]{ 0x5f, 0xc1, 0x21 }, true, new Element[] {
					new Element("Images for Iris",  0xBC, new ByteArrayConverter())
				}),
                new Container("Biometric Information Templates Group Template", new byte[]{ 0x7F, 0x61 }, false, new Element[] {
					new Element("Number of Fingers",  0x02, new ByteArrayConverter()),
					new Element("BIT for first Finger",  0x60, new ByteArrayConverter()),
					new Element("BIT for second Finger",  0x60, new ByteArrayConverter())
				}),
                new Container("Secure Messaging Certificate Signer", new byte[] { 0x5f, 0xc1, 0x22 }, false, new Element[] {
					new Element("X.509 Certificate for Content Signing",  0x70, new ByteArrayConverter(), Element.Types.OptionalCertificate),
					new Element("CertInfo",  0x71, new ByteArrayConverter()),
					new Element("Intermediate CVC",  0x21, new ByteArrayConverter()),
					new Element("Error Detection Code",  0xfe, new ByteArrayConverter())
                }),
                new Container("Pairing Code Reference Data Container", new byte[] { 0x5f, 0xc1, 0x23 }, false, new Element[] {
					new Element("Pairing Code",  0x99, new AsciiStringConverter()),
					new Element("Error Detection Code",  0xfe, new ByteArrayConverter()),
				})
			});
		}
		/// <summary>
		/// Builds the TWIC layout of five containers, each with a three-byte identifier.
		/// UnsignedCHUID and CHUID each carry a FASC-N marked ID and an expiration date marked
		/// ExpirationDate, so this table has two elements with each of those markers. CHUID adds
		/// the raw issuer signature and the same two HashConverter elements as the PIV CHUID, with
		/// digests separate from the PIV layout's because each call creates new ones. No element
		/// here is marked as a certificate or a photo.
		/// </summary>
		public static CardLayout GetTwicCardLayout()
		{
			// Three of the five identifiers start with 0xdf, while the two CHUID containers start
			// with 0x5f. The fingerprint tag written 0xBc is the same value as 0xBC in the PIV
			// table, because hex literals ignore letter case.
			return new CardLayout("TWIC", new Container[]
			{
				new Container("UnsignedCHUID", new byte[]{ 0x5f, 0xc1, 0x04 }, false, new Element[] {
					new Element("FASC-N",  0x30, new FascnConverter(), Element.Types.ID),
					new Element("GUID",  0x34, new GuidConverter()),
					new Element("Expiration Date",  0x35, new DateTimeConverter(), Element.Types.ExpirationDate)
				}),
				new Container("TWIC Privacy Key Buffer", new byte[]{ 0xdf, 0xc1, 0x01 }, false, new Element[] {
					new Element("TWIC Privacy Key",  0xc0, new ByteArrayConverter()),
					new Element("Algorithm Identifier",  0xc1, new ByteArrayConverter()),
					new Element("Key Index",  0xc2, new ByteArrayConverter())
				}),
				new Container("CHUID", new byte[]{ 0x5f, 0xc1, 0x02 }, false, new Element[] {
					new Element("FASC-N",  0x30, new FascnConverter(), Element.Types.ID),
					new Element("GUID",  0x34, new GuidConverter()),
					new Element("Expiration Date",  0x35, new DateTimeConverter(), Element.Types.ExpirationDate),
					new Element("Issuer Asymmetric Signature",  0x3E, new ByteArrayConverter()),
					new Element("SHA1Hash", 0x00, new HashConverter( new Sha1Digest(), "CHUID.SHA1Hash") ),
					new Element("SHA256Hash", 0x01, new HashConverter( new Sha256Digest(), "CHUID.SHA256Hash") )
				}),
				new Container("Card Holder Fingerprints", new byte[]{ 0xdf, 0xc1, 0x03 }, false, new Element[] {
					new Element("Fingerprint",  0xBc, new ByteArrayConverter(), Element.Types.Fingerprint),
				}),
                new Container("Security Object", new byte[]{ 0xdf, 0xc1, 0x0f }, false, new Element[] {
					new Element("Mapping of DG to ContainerID",  0xba, new ByteArrayConverter()),
					new Element("Security Object",  0xbb, new ByteArrayConverter())
				}),
			});
		}
		/// <summary>
		/// Builds the Lenel-flavoured DESFire layout of five containers, each with a one-byte
		/// identifier. General Information reuses tags 0x01 to 0x03, 0x50, 0x52, 0x53 and 0xf5 from
		/// the GSC table, but here every one of them has a converter. Issuer ID becomes ASCII text
		/// and the Registered Data Model Number stays raw bytes, where the GSC table gives those
		/// two none. The two reference biometric containers each hold one template at tag 0xbc
		/// marked Fingerprint, and the security object buffer keeps its five fields as raw bytes.
		/// </summary>
		public static CardLayout GetLenelFlavorDESFireCardLayout()
		{
			// CHUID Buffer here holds only FASC-N and GUID, with no expiration date, so the only
			// ExpirationDate marker in this layout is on General Information tag 0x53.
			return new CardLayout("DESFire.Lenel", new Container[]
			{
				new Container("General Information", new byte[]{ 0x01 }, false, new Element[] {
					new Element("First Name",  0x01, new AsciiStringConverter(), Element.Types.CardholderName),
					new Element("Middle Name",  0x02, new AsciiStringConverter(), Element.Types.CardholderName),
					new Element("Last Name",  0x03, new AsciiStringConverter(), Element.Types.CardholderName),
					new Element("Issuer ID",  0x50, new AsciiStringConverter()),
					new Element("Issue Date",  0x52, new DateTimeConverter()),
					new Element("Expiration Date",  0x53, new DateTimeConverter(), Element.Types.ExpirationDate),
					new Element("Registered Data Model Number",  0xf5, new ByteArrayConverter())
				}),
				new Container("CHUID Buffer", new byte[]{ 0x07}, false, new Element[] {
					new Element("FASC-N",  0x30, new FascnConverter(), Element.Types.ID),
					new Element("GUID",  0x34, new GuidConverter()),
				}),
				new Container("Reference Biometric 0", new byte[]{ 0x04}, false, new Element[] {
					new Element("Reference Template",  0xbc, new ByteArrayConverter(), Element.Types.Fingerprint)
				}),
				new Container("Reference Biometric 1", new byte[]{ 0x05}, false, new Element[] {
					new Element("Reference Template",  0xbc, new ByteArrayConverter(), Element.Types.Fingerprint)
				}),
				new Container("Security Object Buffer", new byte[]{ 0x06}, false, new Element[] {
					new Element("Hash(s) String",  0xba, new ByteArrayConverter()),
					new Element("Asymmetric Signature",  0xbb, new ByteArrayConverter()),
					new Element("PK Pointer",  0xbd, new ByteArrayConverter()),
					new Element("Algorithm",  0xbe, new ByteArrayConverter()),
					new Element("Key Size",  0xbf, new ByteArrayConverter())
				})
			});
		}
		/// <summary>
		/// Builds a layout of a single unnamed container holding a single unnamed element at tag
		/// 0x00, so how this card's data is read into a value rests on SeiwgConverter alone.
		/// </summary>
		public static CardLayout GetAMAGFlavorDESFireCardLayout()
		{
			return new CardLayout("DESFire.AMAG", new Container[]
			{
				new Container("", new byte[1], false, new Element[] {
					new Element("",  0x00, new SeiwgConverter())
				})
			});
		}
		/// <summary>
		/// Same single-container, single-element shape as the AMAG layout, with iCLASSConverter as
		/// the element's only converter.
		/// </summary>
		public static CardLayout GetiCLASSCardLayout()
		{
			return new CardLayout("iCLASS", new Container[]
			{
				new Container("", new byte[1], false, new Element[] {
					new Element("",  0x00, new iCLASSConverter())
				})
			});
		}
		/// <summary>
		/// Same single-container, single-element shape again, with NumberConverter doing all the
		/// conversion.
		/// </summary>
		public static CardLayout GetContactlessCardLayout()
		{
			return new CardLayout("Contactless", new Container[]
			{
				new Container("", new byte[1], false, new Element[] {
					new Element("",  0x00, new NumberConverter())
				})
			});
		}
	}

	/// <summary>
	/// Turns element bytes into text using ASCII; under the default replacement fallback, each byte
	/// at or above 0x80 decodes to a question mark.
	/// </summary>
	class AsciiStringConverter : IDataConverter
	{
		public object Convert(byte[] data)
		{
			// Decodes the whole array, then Trim drops leading and trailing white space such as
			// spaces, tabs and line breaks. NUL bytes are not white space, so NUL padding stays in
			// the string. An empty array yields an empty string, and a null array fails at
			// data.Length before any decoding.
			return Encoding.ASCII.GetString(data, 0, data.Length).Trim();
		}
	}
	/// <summary>
	/// Formats raw bytes as a lowercase hexadecimal string grouped 8-4-4-4-12, built from the
	/// Utilities.ToHexString output with any colons removed.
	/// </summary>
	class GuidConverter : IDataConverter
	{
		public object Convert(byte[] data)
		{
			// The dashes are inserted from the highest position down, so each Insert leaves the
			// earlier positions unchanged. For example, the 32 characters
			// 00112233445566778899aabbccddeeff become 00112233-4455-6677-8899-aabbccddeeff. If
			// fewer than 20 characters remain after removing colons, the first Insert throws
			// ArgumentOutOfRangeException. Longer input is not cut, so extra characters land in
			// the last group.
			return Utilities.ToHexString(data).Replace(":", "").ToLower().Insert(20, "-").Insert(16, "-").Insert(12, "-").Insert(8, "-");
		}
	}
	/// <summary>
	/// Used for certificates, templates, signatures and the other values these tables keep in
	/// binary form.
	/// </summary>
	class ByteArrayConverter : IDataConverter
	{
		public object Convert(byte[] data)
		{
			// Returns the caller's array itself, not a copy, so a change made through the returned
			// object also changes the original bytes; null input comes back as null.
			return data;
		}
	}
	/// <summary>
	/// Parses ASCII date text into a DateTime and yields null instead of throwing when the text
	/// fits none of the accepted layouts.
	/// </summary>
	class DateTimeConverter : IDataConverter
	{
		public object Convert(byte[] data)
		{
			// The text is decoded without trimming; any byte at or above 0x80 becomes a question
			// mark, which no format accepts, so such input ends up as null.
			String test = Encoding.ASCII.GetString(data, 0, data.Length);
			// A value that fits a layout's shape but not the calendar, such as month 13 or day 32,
			// also raises FormatException and so returns null. A successful result has
			// DateTimeKind.Unspecified, since none of the formats carries a time zone.
			try
			{
				// Three layouts are accepted: digits only (yyyyMMdd), day-month-year with a month
				// abbreviation, and year-month-day with a month abbreviation. The abbreviated
				// forms are matched against the invariant culture's month names, so the same card
				// bytes parse the same way on every machine. Surrounding spaces or
				// padding are not allowed under DateTimeStyles.None.
				return DateTime.ParseExact(test, new[] { "yyyyMMdd", "ddMMMyyyy", "yyyyMMMdd" }, CultureInfo.InvariantCulture, DateTimeStyles.None);
			}
			catch (FormatException)
			{
				// Only FormatException is caught, so a null array, which fails earlier at
				// data.Length, still propagates. Callers therefore get back either a boxed
				// DateTime or null.
				return null;
			}
		}
	}
	/// <summary>
	/// Guards the FASC-N parser so that it only receives arrays of exactly 25 bytes.
	/// </summary>
	class FascnConverter : IDataConverter
	{
		public object Convert(byte[] data)
		{
			// Null and every length other than 25 are treated alike, so a 24-byte or 26-byte value
			// gives the same result as no value at all.
			if (data == null || data.Length != 25)
			{
				// A rejected value returns an empty string instead of an exception, so the caller
				// gets a string back even when parsing is skipped.
				return "";
			}
			// A new FascnParser is created for each call, so no parser instance is shared between
			// conversions; the type of the result is whatever Parse returns.
			return new FascnParser().Parse(data);
		}
	}
}
