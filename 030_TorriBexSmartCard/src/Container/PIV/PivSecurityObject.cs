using System;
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
	/// The PivSecurityObject represents the security object.
	/// </summary>
	/// 
	public class PivSecurityObject : TLVAbstractContainer
	{
		public PivSecurityObject()
		{
			DatasetTag = new byte[] { 0x5f, 0xc1, 0x06 };
			TagFoundCallback = new TagFound(SaveTag);
		}
		
		#region Properties
		
		/// <summary>
		/// Gets the mapping of dataset identifiers to data element identifiers.
		/// </summary>
		public byte[] MappingOfDGToDataObjects
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, "MappingOfDGToDataObjects");
		    }
		}
		
		/// <summary>
		/// Gets the security object.
		/// </summary>
		public byte[] SecurityObject
		{
			get
		    {
		    	return AbstractContainer.GetElementAsBytes(Elements, "SecurityObject");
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
				case "BA":
					tagHexString = "MappingOfDGToDataObjects";
					break;
				case "BB":
					tagHexString = "SecurityObject";
					break;
				case "FE":
					tagHexString = "ErrorDetectionCode";
					break;
			}
				
			AddElement(new ContainerElement(tagHexString, value));
		}
	}
}
