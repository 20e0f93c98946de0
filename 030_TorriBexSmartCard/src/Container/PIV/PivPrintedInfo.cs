using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using TorriBex.SmartCard;
using TorriBex.SmartCard.Container;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Crypto;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.TLV;

namespace TorriBex.SmartCard.Container.PIV
{
	/// <summary>
	/// The PivPrintedInfo represents the printed information on the back of the PIV card.
	/// </summary>
	/// 
	public class PivPrintedInfo : TLVAbstractContainer
	{
		public PivPrintedInfo()
		{
			DatasetTag = new byte[] { 0x5f, 0xc1, 0x09 };
			TagFoundCallback = new TagFound(SaveTag);
		}
		
		#region Properties
		
		/// <summary>
		/// Gets the name of the cardholder.
		/// </summary>
		public string Name
		{
			get
		    {
		    	return AbstractContainer.GetElementAsString(Elements, "Name");
		    }
		}
		
		/// <summary>
		/// Gets the cardholder's employee affiliation line 1.
		/// </summary>
		public string EmployeeAffiliationLine1
		{
			get
		    {
		    	return AbstractContainer.GetElementAsString(Elements, "EmployeeAffiliationLine1");
		    }
		}
		
		/// <summary>
		/// Gets the cardholder's employee affiliation line 2.
		/// </summary>
		public string EmployeeAffiliationLine2
		{
			get
		    {
		    	return AbstractContainer.GetElementAsString(Elements, "EmployeeAffiliationLine2");
		    }
		}
		
		/// <summary>
		/// Gets the cardholder's card expiration date.
		/// </summary>
		public DateTime? ExpirationDate
		{
			get
		    {
		    	return AbstractContainer.GetElementAsDate(Elements, "ExpirationDate");
		    }
		}
		
		/// <summary>
		/// Gets the agency's card serial number.
		/// </summary>
		public string AgencyCardSerialNumber
		{
			get
		    {
		    	return AbstractContainer.GetElementAsString(Elements, "AgencyCardSerialNumber");
		    }
		}
		
		/// <summary>
		/// Gets the issuer identification number.
		/// </summary>
		public string IssuerIdentification
		{
			get
		    {
		    	return AbstractContainer.GetElementAsString(Elements, "IssuerIdentification");
		    }
		}
		
		/// <summary>
		/// Gets the organization's affiliation line 1.
		/// </summary>
		public string OrganizationAffiliationLine1
		{
			get
		    {
		    	return AbstractContainer.GetElementAsString(Elements, "OrganizationAffiliationLine1");
		    }
		}
		
		/// <summary>
		/// Gets the organization's affiliation line 2.
		/// </summary>
		public string OrganizationAffiliationLine2
		{
			get
		    {
		    	return AbstractContainer.GetElementAsString(Elements, "OrganizationAffiliationLine2");
		    }
		}
		
		/// <summary>
		/// Gets the error detection code.
		/// </summary>
		public byte[] ErrorDetectionCode
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, "ErrorDetectionCode");
		    }
		}
		
		/// <summary>
		/// Gets a boolean value that indicates if the container is optional.
		/// </summary>
		public override bool Optional
		{
			get { return true; }
		}
		
		#endregion
		
		/// <summary>
		/// Validates the printed information container.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <returns>True if the container is valid or not.</returns>
		public override bool Validate(IReader reader)
		{
			byte[] buffer;
			
			List<byte> apdu = new List<byte>() {
				0x00, 0xcb, 0x3f, 0xff, 0x05, 0x5c, 0x03
			};
			
			apdu.AddRange(DatasetTag);
			
			try
			{
				//Sends the GET DATA command and check if the container is valid
				buffer = reader.ExchangeAPDU(apdu.ToArray());
				if(buffer[buffer.Length - 2] == 0x61 || buffer[buffer.Length - 2] == 0x90)
					Valid = true;
				else if(buffer[buffer.Length - 2] == 0x69 && buffer[buffer.Length - 1] == 0x82)
					Valid = true;
				else
					Valid = false;
				
				//Sends the command again if more data is available
				if(buffer[buffer.Length - 2] == 0x61)
					reader.ExchangeAPDU(apdu.ToArray());
			}
			catch
			{
				Valid = false;
			}
				
			return Valid;
		}
		
		/// <summary>
		/// Saves the current tag and value in the internal list of elements.
		/// </summary>
		/// <param name="tag">The tag.</param>
		/// <param name="value">The value.</param>
		private void SaveTag(byte[] tag, byte[] value)
		{
			string tagHexString = BitConverter.ToString(tag);
			
			switch(tagHexString)
			{
				case "01":
					tagHexString = "Name";
					break;
				case "02":
					tagHexString = "EmployeeAffiliationLine1";
					break;
				case "03":
					tagHexString = "EmployeeAffiliationLine2";
					break;
				case "04":
					tagHexString = "ExpirationDate";
					break;
				case "05":
					tagHexString = "AgencyCardSerialNumber";
					break;
				case "06":
					tagHexString = "IssuerIdentification";
					break;
				case "07":
					tagHexString = "OrganizationAffiliationLine1";
					break;
				case "08":
					tagHexString = "OrganizationAffiliationLine2";
					break;
				case "FE":
					tagHexString = "ErrorDetectionCode";
					break;
			}
				
			AddElement(new ContainerElement(tagHexString, value));
		}
	}
}
