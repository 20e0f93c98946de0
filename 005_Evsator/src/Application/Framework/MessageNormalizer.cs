using System.Text;

namespace Evsator.Application.Framework {
	public class MessageNormalizer {
		public static string Format(string message, int width)
		{
			// mark end of sentence with a terminal punctuation symbol
			if (!message.EndsWith("?") && !message.EndsWith("!") && !message.EndsWith("."))
				message += ".";

			// get chunks (words) in input
			string[] inChunks = message.Split(' ');
			int len = 0;
			bool isEndOfSentence = false;		// if last word was in a sentence

			// foreach word
			var sb = new StringBuilder();
			foreach (string chunk in inChunks)
			{
				if (string.IsNullOrEmpty(chunk))
					continue;

				int chunkLen = chunk.Length;
				if ((len > 0) && (chunkLen + len + 1 > width))
				{
					// new line
					sb.Append("\r\n");
					len = 0;
				}

				if (len != 0)
				{
					// insert space
					sb.Append(' ');
					if (isEndOfSentence)
						sb.Append(' ');	// add double space after sentence

					len += isEndOfSentence ? 2 : 1;
				}

				// append word
				sb.Append(chunk);

				// see if end of sentence
				isEndOfSentence = chunk.EndsWith("?") || chunk.EndsWith("!") || chunk.EndsWith(".");
				len += chunkLen;
			}

			return sb.ToString();
		}

		public static string Format(string message)
		{
			return Format(message, 60);
		}
	}
}
