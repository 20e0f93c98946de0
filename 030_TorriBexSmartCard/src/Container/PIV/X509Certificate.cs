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
	/// The X509Certificate class is a base class that represents X509Certificate objects.
	/// </summary>
	public abstract class X509Certificate : TLVAbstractContainer
	{
		public X509Certificate()
		{
			TagFoundCallback = new TagFound(SaveTag);
		}
		
		#region Properties
		
		/// <summary>
		/// Gets the certificate buffer.
		/// </summary>
		public byte[] Certificate
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, "Certificate");
		    }
		}
		
		/// <summary>
		/// Gets the certificate info buffer.
		/// </summary>
		public byte[] CertInfo
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, "CertInfo");
		    }
		}
		
		/// <summary>
		/// Gets the MSCUID buffer.
		/// </summary>
		public byte[] MSCUID
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, "MSCUID");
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
		
		#endregion
		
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
				case "70":
					tagHexString = "Certificate";
					break;
				case "71":
					tagHexString = "CertInfo";
					break;
				case "72":
					tagHexString = "MSCUID";
					break;
				case "FE":
					tagHexString = "ErrorDetectionCode";
					break;
			}
				
			AddElement(new ContainerElement(tagHexString, value));
		}
	}
	
	/// <summary>
	/// The X509CardAuthenticationCertificate class represents the card authentication certificate.
	/// </summary>
	public class X509CardAuthenticationCertificate : X509Certificate
	{
		public X509CardAuthenticationCertificate()
		{
			DatasetTag = new byte[] { 0x5f, 0xc1, 0x01 };
		}
		
		#region Properties
		
		public override bool Optional
		{
			get { return true; }
		}
		
		#endregion
		
		/// <summary>
		/// Validates the X509 container.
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
	}
	
	/// <summary>
	/// The X509DigitalSignatureCertificate class represents the digital signature certificate.
	/// </summary>
	public class X509DigitalSignatureCertificate : X509Certificate
	{
		public X509DigitalSignatureCertificate()
		{
			DatasetTag = new byte[] { 0x5f, 0xc1, 0x0a };
		}
		
		#region Properties
		
		public override bool Optional
		{
			get { return true; }
		}
		
		#endregion
		
		/// <summary>
		/// Validates the X509 container.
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
	}
	
	/// <summary>
	/// The X509KeyManagementCertificate class represents the key management certificate.
	/// </summary>
	public class X509KeyManagementCertificate : X509Certificate
	{
		public X509KeyManagementCertificate()
		{
			DatasetTag = new byte[] { 0x5f, 0xc1, 0x0b };
		}
		
		#region Properties
		
		public override bool Optional
		{
			get { return true; }
		}
		
		#endregion
		
		/// <summary>
		/// Validates the X509 container.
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
	}
	
	/// <summary>
	/// The X509PIVAuthenticationCertificate class represents the PIV authenticator certificate.
	/// </summary>
	public class X509PIVAuthenticationCertificate : X509Certificate
	{
		public X509PIVAuthenticationCertificate()
		{
			DatasetTag = new byte[] { 0x5f, 0xc1, 0x05 };
		}
		
		#region Properties
		
		public override bool Optional
		{
			get { return false; }
		}
		
		#endregion
	}
}
