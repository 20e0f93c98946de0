/*
 * Chooses a card-ID parser by input length: 16 bytes go to GuidParser and 25 bytes to FascnParser,
 * anything else throws; in the other direction, 32-character strings go to FascnParser and all
 * others go to GuidParser.
 */
namespace Evsator.Application.Framework
{
	public static class CardIDParser
	{
		public static string Parse(byte[] data)
		{
			if (data.Length == 16)
				return new GuidParser().Parse(data);
			else if (data.Length == 25)
				return new FascnParser().Parse(data);
			else
				throw new System.ArgumentException("Card ID is not a valid length (" + data.Length + ")");
		}

		public static byte[] ConvertToBytes(string data)
		{
			if (data.Length == 32)
				return new FascnParser().ConvertToBytes(data);
			return new GuidParser().ConvertToBytes(data);
		}
	}
}
