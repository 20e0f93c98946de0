using System;
using System.Security.Cryptography.X509Certificates;
using TorriBex.SmartCard;
using TorriBex.SmartCard.Container;
using TorriBex.SmartCard.Reader;
using TorriBex.SmartCard.Crypto;
using TorriBex.SmartCard.Parser;
using TorriBex.SmartCard.TLV;

namespace TorriBex.SmartCard.Container.TWIC
{
	/// <summary>
	/// The TwicChuid class represents the signed Cardholder Unique Identifier. 
	/// </summary>
	public class TwicChuid : TLVAbstractContainer
	{
		public TwicChuid()
		{
			DatasetTag = new byte[] { 0x5f, 0xc1, 0x02 };
			TagFoundCallback = new TagFound(SaveTag);

		}
		
		#region Properties
		
		/// <summary>
		/// Gets the FASCN buffer.
		/// </summary>
		public byte[] FASCN
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, DataElement.FASCN.ToString());
		    }
		}
		
		/// <summary>
		/// Gets the GUID buffer.
		/// </summary>
		public byte[] GUID
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, DataElement.GUID.ToString());
		    }
		}
		
		/// <summary>
		/// Gets the DUNS buffer.
		/// </summary>
		public byte[] DUNS
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, DataElement.DUNS.ToString());
		    }
		}
		
		/// <summary>
		/// Gets the Expiration date.
		/// </summary>
		public DateTime? Expiration
		{
			get
		    {
		    	return AbstractContainer.GetElementAsDate(Elements, DataElement.ExpirationDate.ToString());
		    }
		}
		
		/// <summary>
		/// Gets the Issuer Asymmetric Signature.
		/// </summary>
		public byte[] IssuerAsymmetricSignature
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, DataElement.IssuerAsymmetricSignature.ToString());
		    }
		}
		
		/// <summary>
		/// Gets a boolean value that indicates if the container is optional.
		/// </summary>
		public override bool Optional
		{
			get { return false; }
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
				case "30":
					tagHexString = DataElement.FASCN.ToString();
					break;
				case "33":
					tagHexString = DataElement.DUNS.ToString();
					break;
				case "34":
					tagHexString = DataElement.GUID.ToString();
					break;
				case "35":
					tagHexString = DataElement.ExpirationDate.ToString();
					break;
				case "3E":
					tagHexString = DataElement.IssuerAsymmetricSignature.ToString();
					break;
			}
				
			AddElement(new ContainerElement(tagHexString, value));
		}
	}
}
