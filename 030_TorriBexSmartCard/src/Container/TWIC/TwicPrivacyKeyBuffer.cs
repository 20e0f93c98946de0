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
	/// The TwicPrivacyKeyBuffer class represents the CTA-2.6.2 Privacy Key buffer. This key is used for pairing.
	/// </summary>
	public class TwicPrivacyKeyBuffer : TLVAbstractContainer
	{
		public TwicPrivacyKeyBuffer()
		{
			DatasetTag = new byte[] { 0xdf, 0xc1, 0x01 };
			TagFoundCallback = new TagFound(SaveTag);
		}
		
		#region Properties
		
		/// <summary>
		/// Gets the TWIC privacy key.
		/// </summary>
		public byte[] TwicPrivacyKey
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, "TwicPrivacyKey");
		    }
		}
		
		/// <summary>
		/// Gets the algorithm identifier.
		/// </summary>
		public byte[] AlgorithmIdentifier
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, "AlgorithmIdentifier");
		    }
		}
		
		/// <summary>
		/// Gets the key index.
		/// </summary>
		public byte[] KeyIndex
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, "KeyIndex");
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
				case "C0":
					tagHexString = "TwicPrivacyKey";
					break;
				case "C1":
					tagHexString = "AlgorithmIdentifier";
					break;
				case "C2":
					tagHexString = "KeyIndex";
					break;
				case "FE":
					tagHexString = "ErrorDetectionCode";
					break;
			}
				
			AddElement(new ContainerElement(tagHexString, value));
		}
	}
}
