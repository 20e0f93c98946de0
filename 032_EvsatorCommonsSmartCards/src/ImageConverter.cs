using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using Evsator.Application.Framework;
using log4net;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	///     Class to convert JPEG2000 images to regular BMP (RGB).
	/// </summary>
	public class ImageConverter : IDataConverter
	{
		private static readonly ILog log = LogManager.GetLogger( typeof( ImageConverter ) );

		/// <summary>
		/// Returns a Bitmap, or null when the data is empty, is not valid CBEFF, or cannot be
		/// decoded in either format.
		/// </summary>
		public object Convert( byte[] data )
		{
			if ( data == null || data.Length == 0 )
			{
				return null;
			}

			// Strip CBEFF data off
			byte[] input;

			try
			{
				// The card stores the photo wrapped in a CBEFF record, so only the inner image
				// bytes are decoded.
				var cbeff = new Cbeff( data );
				input = cbeff.ImageData;
			}
			catch ( Exception e )
			{
				log.ErrorFormat( "Failed to extract image data from CBEFF: {0}.", e.Message );
				return null;
			}

			// It is not entirely clear which type of image is used to store the cardholder's
			// photograph.  There are a variety of formats (JPG, 96-byte JPG, JP2).  The
			// following code is an unfortunate hack, but it works for now.
			//
			// We try to load the image data as JPEG first, this will work in some cases.
			// If it doesn't work, we assume it is JP2, and convert it to BMP first.
			Bitmap bmp = null;

			try
			{
				// GDI+ decoding is tried first. Any exception here sends the bytes to the native
				// JPEG 2000 path instead.
				bmp = new Bitmap( new MemoryStream( input ) );
			}
			catch ( Exception )
			{
				log.DebugFormat( "Image does not appear to be a standard JPEG." );

				try
				{
					// Jp2MemoryToBmpMemory returns null when the native conversion fails.
					// MemoryStream then throws ArgumentNullException, which the catch below turns
					// into a null result.
					bmp = new Bitmap( new MemoryStream( Jp2MemoryToBmpMemory( input ) ) );
				}
				catch ( Exception exc )
				{
					log.ErrorFormat( "Unable to convert image data: {0}", exc.Message );
				}
			}

			return bmp;
		}

		#region JPEG 2000 Conversion

		/// <summary>
		/// Both imports must stay Cdecl to match the native library. A mismatched convention
		/// corrupts the stack.
		/// </summary>
		[ DllImport( "JPEG2000.dll", CallingConvention = CallingConvention.Cdecl ) ]
		private static extern bool ConvertJpg2kToBmp( byte[] inBytes, int inLength, out IntPtr outBytesPtr, out int outLength );

		[ DllImport( "JPEG2000.dll", CallingConvention = CallingConvention.Cdecl ) ]
		private static extern void FreeMem( IntPtr ptr );

		/// <summary>
		///     Converts a JP2 image to a BMP image.
		/// </summary>
		/// <param name="jp2Memory">A byte array containing the JP2 image data.</param>
		private static byte[] Jp2MemoryToBmpMemory( byte[] jp2Memory )
		{
			IntPtr outBytesPtr;
			int    outLength;

			// On success the library allocates outBytesPtr, which must be released through FreeMem
			// and not through the .NET allocator.
			bool result = ConvertJpg2kToBmp( jp2Memory, jp2Memory.Length, out outBytesPtr, out outLength );

			byte[] bmpBytes = null;

			if ( result )
			{
				bmpBytes = new byte[ outLength ];
				// The bytes are copied into managed memory before FreeMem, because the pointer is
				// invalid once freed.
				Marshal.Copy( outBytesPtr, bmpBytes, 0, outLength );
				FreeMem( outBytesPtr );
			}

			return bmpBytes;
		}

		#endregion
	}
}
