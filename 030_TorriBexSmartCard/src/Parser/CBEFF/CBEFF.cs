/*
 * Reads one CBEFF record from a stream in a single forward pass: first the header, then either a
 * face image header followed by that many face image blocks, or a skip over the biometric data
 * block, and finally the signature block. Each part's constructor advances the same stream, so the
 * reads must happen in this order.
 */
using System;
using System.Collections.Generic;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Parser.CBEFF
{
	public class CBEFF
	{
		private CbeffFaceImageHeader faceImageHeader;
		private List<CbeffFaceImageData> faceImages;
		private CbeffHeader header;
		private byte[] signature;
		
		internal CBEFF(System.IO.Stream buffer)
		{
			Header = new CbeffHeader(buffer);
			// A zero biometric data length goes straight to the signature, leaving FaceImageHeader
			// and FaceImages null.
			if(Header.BDBLength > 0)
			{
				//Gets the face image container
				if(Header.BDBFormatType == FormatType.FACE_IMAGE)
				{
					FaceImageHeader = new CbeffFaceImageHeader(buffer);
					FaceImages = new List<CbeffFaceImageData>();
					
					try
					{
						// The count comes from the face image header, and each CbeffFaceImageData
						// picks up where the previous one stopped in the stream.
						for(int i = 0; i < FaceImageHeader.NumberOfImages; ++i)
						{
							FaceImages.Add(new CbeffFaceImageData(buffer));
						}
					}
					catch(System.FormatException)
					{
						//The image is not valid so skip it
						FaceImageHeader.NumberOfImages = 0;
						// This early return skips the signature read, so Signature stays null and
						// Size stays 0.
						return;
					}
				}
				else
				{
					//Move the stream position
					buffer.Position += Header.BDBLength;
				}
			}
			
			//Gets the signature
			Signature = new byte[(int)Header.SBLength];
			buffer.Read(Signature, 0, (int)Header.SBLength);

            // Size is the absolute stream position. It equals the record length only when the
            // record began at position 0.
            Size = (int)buffer.Position;
		}
		
		#region Properties
		
		public CbeffFaceImageHeader FaceImageHeader
		{
		  get { return faceImageHeader; }
		  set { faceImageHeader = value; }
		}
		
		public List<CbeffFaceImageData> FaceImages
		{
		    get { return faceImages; }
		    set { faceImages = value; }
		}
		
		public CbeffHeader Header
		{
		  get { return header; }
		  set { header = value; }
		}
		
		public byte[] Signature
		{
		  get { return signature; }
		  set { signature = value; }
		}

        public int Size
        {
            get;
            private set;
        }
		
		#endregion
	}
}
