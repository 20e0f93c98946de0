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
	/// The TwicFingerprints class represents the TWIC PKI Biometric Reference Data (BRD) file. 
	/// </summary>
	public class TwicFingerprints : TLVAbstractContainer
	{
		public TwicFingerprints()
		{
			DatasetTag = new byte[] { 0xdf, 0xc1, 0x03 };
			TagFoundCallback = new TagFound(SaveTag);
		}
		
		#region Properties
		
		/// <summary>
		/// Gets the print buffer.
		/// </summary>
		public byte[] Print
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, "Print");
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
		protected void SaveTag(byte[] tag, byte[] value)
		{
			string tagHexString = BitConverter.ToString(tag);
			
			switch(tagHexString)
			{
				case "BC":
					tagHexString = "Print";
					break;
			}
				
			AddElement(new ContainerElement(tagHexString, value));
		}
	}
}
