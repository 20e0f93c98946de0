using System;
using System.Collections.Generic;
using System.Linq;
using TorriBex.SmartCard.Properties;
using TorriBex.SmartCard;

namespace TorriBex.SmartCard.Parser
{
    /// <summary>
    /// The BER_TLVParser represent a BER-TLV parser.
    /// </summary>
    public class BER_TLVParser
    {
		/// <summary>
		/// Parses the buffer.
		/// </summary>
		/// <param name="buffer">The buffer to parse.</param>
		/// <param name="tagFound">Callback used to save the TLV data found.</param>
		public static void ParseBuffer(byte[] buffer, TagFound tagFound)
		{
			List<byte> ltag = new List<byte>();
			byte[] value;
			int index = 0;
			
			if(buffer.Length == 0)
				return;
			
			byte templateTag = buffer[index++];
			
			if(templateTag != 0x53 && templateTag != 0x7e)
				throw new ArgumentException(Resource.BufferNotValidASN1ContainerException);
			
			//Gets the container length
			if(buffer[index] == 0x81)
			{
				index += 2;
			}
			else if(buffer[index] == 0x82)
			{
				index += 3;
			}
			else if(buffer[index] == 0x83)
			{
				index += 4;
			}
			else
			{
				index++;
			}

			if(tagFound == null)
				//No callback is defined, returns
				return;
			
            int valueLength = 0;
			
			ltag.Clear();
			
			//Gets the tag and the value
			while(buffer.Length > index)
			{
				ltag.Clear();
				ltag.Add(buffer[index]);


				//The tag is more than 1 byte
				if((buffer[index] & 0x1f) == 0x1f)
				{
					do
					{
						index++;
						ltag.Add(buffer[index]);
						
					} while((buffer[index] & 0x80) == 0x80);
				}	


				//Gets the length
				if(buffer[index+1] == 0x81)
				{
					valueLength = 0x00;
					valueLength = buffer[index+2];
					index += 2;
				}
				else if(buffer[index+1] == 0x82)
				{
					valueLength = 0x00;
					valueLength = (buffer[index+2] << 8 | buffer[index+3]);
					index += 3;
				}
				else
				{
					valueLength = buffer[index+1];
					index++;
				}

				index++;

				//Take the value
				value = new byte[valueLength];
				
				try
				{
					Array.Copy(buffer, index, value, 0, valueLength);
				}
				catch(ArgumentException) 
				{
					throw new ArgumentException(Resource.BufferDataNotValidException);
				}
				
                tagFound(ltag.ToArray(), value);
				
				index += valueLength;
			}
		}
    }
}
