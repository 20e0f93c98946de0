/*
 * Parses one face image block from a stream. The block is a fixed sequence of header fields, with
 * multi-byte numbers read big-endian, followed by the image bytes, and each field is exposed as a
 * settable property. Each Read advances the shared stream, so the field order cannot change. The
 * CBEFF reader calls this once per image and expects the stream to end up just past the image
 * bytes. A declared image length that the stream cannot supply raises FormatException, which that
 * reader catches.
 */
using System;
using TorriBex.SmartCard.Properties;

namespace TorriBex.SmartCard.Parser.CBEFF
{
	/// <summary>
	/// The CbeffFaceImageData class represents the modality specific data block of a face image see ISO/IEC 19794-5
	/// </summary>
	public class CbeffFaceImageData
	{
		private byte colorSpace;
		/// <summary>
		/// These fixed-size arrays are filled by Array.Copy in the constructor, so their lengths
		/// must match the byte counts read there.
		/// </summary>
		private byte[] deviceType = new byte[2];
		private byte[] expression = new byte[2];
		private byte[] featureMask = new byte[6];
		private ushort height;
		private byte[] image;
		private uint imageBlockLength;
		private ImageDataType imageDataType;
		private byte imageType;
		private ushort numberFeaturePoints;
		private byte[] poseAngle = new byte[3];
		private byte[] poseAngleUncertainty = new byte[3];
		private byte[] quality = new byte[2];
		private byte sourceType;
		private ushort width;
		
		internal CbeffFaceImageData(System.IO.Stream buffer)
		{
			// A single six-byte scratch buffer is reused for every header field. Six is the widest
			// field, the feature mask.
			byte[] tmp = new byte[6];
			
			//Gets the length of the image
			buffer.Read( tmp, 0, 4 );
			// Only the first four scratch bytes are used here. For example, 00 00 01 00 gives a
			// length of 256.
			ImageBlockLength = EndianBitConverter.FromBigEndian.ToUInt32(tmp);
						
			//Gets the number of feature points
			buffer.Read(tmp, 0, 2);
			NumberFeaturePoints = EndianBitConverter.FromBigEndian.ToUInt16(tmp);
			
			//Gets the feature masque
			buffer.Read(tmp, 0, 6);
			Array.Copy(tmp, FeatureMask, 6);
			
			//Gets the expression flags
			buffer.Read(tmp, 0, 2);
			Array.Copy(tmp, Expression, 2);
			
			//Gets the face pose
			buffer.Read(tmp, 0, 3);
			Array.Copy(tmp, PoseAngle, 3);
			
			//Gets the angular uncertainty
			buffer.Read(tmp, 0, 3);
			Array.Copy(tmp, PoseAngleUncertainty, 3);
			
			//Gets the feature points
			byte[] featuresPoints = new byte[8*NumberFeaturePoints];
			// Each feature point takes 8 bytes, and the points are read only to move the stream
			// past them. For example, 3 points skip 24 bytes, and 0 points skip nothing.
			buffer.Read(featuresPoints, 0, featuresPoints.Length);
						
			//Gets the image type
			buffer.Read(tmp, 0, 1);
			ImageType = tmp[0];
			
			//Gets the image data type
			buffer.Read(tmp, 0, 1);
			// The raw byte is cast to the enum without checking it, so undefined values pass
			// through unchanged.
			this.ImageDataType = (ImageDataType)tmp[0];
			
			//Gets the image width
			buffer.Read(tmp, 0, 2);
			Width = EndianBitConverter.FromBigEndian.ToUInt16(tmp);
			
			//Gets the image height
			buffer.Read(tmp, 0, 2);
			Height = EndianBitConverter.FromBigEndian.ToUInt16(tmp);
			
			//Gets the color space
			buffer.Read(tmp, 0, 1);
			ColorSpace = tmp[0];
			
			//Gets the source type
			buffer.Read(tmp, 0, 1);
			SourceType = tmp[0];
			
			//Gets the device type
			buffer.Read(tmp, 0, 2);
			Array.Copy(tmp, DeviceType, 2);
			
			//Gets the quality
			buffer.Read(tmp, 0, 2);
			Array.Copy(tmp, Quality, 2);

			//Gets the image
			if(buffer.CanSeek && ImageBlockLength > buffer.Length - buffer.Position)
			{
				// This check needs a seekable stream. For a stream that cannot seek, a short image
				// is caught after the read instead.
				throw new FormatException(Resource.ImageSizeNotValidException);
			}
			
			// The image is read into tmp first and then copied into Image, so two buffers of the
			// declared length exist for a moment.
			tmp = new byte[ImageBlockLength];
			Image = new byte[ImageBlockLength];
			
			if(ImageBlockLength > Int32.MaxValue)
			{
				int remaining = (int)ImageBlockLength - Int32.MaxValue;
				buffer.Read(tmp, 0, Int32.MaxValue);
				Array.Copy(tmp, Image, Int32.MaxValue);
				buffer.Read(tmp, 0, remaining);
				Array.Copy(tmp, 0, Image, Int32.MaxValue, remaining);
			}
			else if(buffer.Read(tmp, 0, (int)ImageBlockLength) < ImageBlockLength)
			{
				// The read returned fewer bytes than declared, so the block is rejected rather
				// than kept with a zero-padded image.
				throw new FormatException(Resource.ImageSizeNotValidException);
			}
			else
			{
				// After a full read, the whole declared length is copied into Image.
				Array.Copy(tmp, 0, Image, 0, (int)ImageBlockLength);
			}
		}
		
		#region Properties
		
		public byte ColorSpace
		{
			get { return colorSpace; }
			set { colorSpace = value; }
		}
		
		public byte[] DeviceType
		{
			get { return deviceType; }
			set { deviceType = value; }
		}
		
		public byte[] Expression
		{
			get { return expression; }
			set { expression = value; }
		}
		
		public byte[] FeatureMask
		{
			get { return featureMask; }
			set { featureMask = value; }
		}
		
		public ushort Height
		{
			get { return height; }
			set { height = value; }
		}
		
		public byte[] Image
		{
			get { return image; }
			set { image = value; }
		}
		
		public uint ImageBlockLength
		{
			get { return imageBlockLength; }
			set { imageBlockLength = value; }
		}
		
		public ImageDataType ImageDataType
		{
			get { return imageDataType; }
			set { imageDataType = value; }
		}
		
		public byte ImageType
		{
			get { return imageType; }
			set { imageType = value; }
		}
		
		public ushort NumberFeaturePoints
		{
			get { return numberFeaturePoints; }
			set { numberFeaturePoints = value; }
		}
		
		public byte[] PoseAngle
		{
			get { return poseAngle; }
			set { poseAngle = value; }
		}
		
		public byte[] PoseAngleUncertainty
		{
			get { return poseAngleUncertainty; }
			set { poseAngleUncertainty = value; }
		}
		
		public byte[] Quality
		{
			get { return quality; }
			set { quality = value; }
		}
		
		public byte SourceType
		{
			get { return sourceType; }
			set { sourceType = value; }
		}
		
		public ushort Width
		{
			get { return width; }
			set { width = value; }
		}
		
		#endregion
	}
}
