/*
 * Defines the exception types that messaging code can throw. Six of them derive from
 * MessageException, so one catch of MessageException handles all six. MessageFormatException
 * derives from FormatException instead, so such a handler does not catch it, but a FormatException
 * handler does. Each class only forwards the three standard Exception constructors and adds no
 * state.
 */
using System;

namespace TorriBex.Messaging
{
	/// <summary>
	/// Base of the messaging hierarchy. Catching it catches the six subclasses below but not
	/// MessageFormatException.
	/// </summary>
	[Serializable]
	public class MessageException : Exception
	{
		public MessageException()
		{
		}

		public MessageException(string message)
			: base(message)
		{
		}

		/// <summary>
		/// The inner exception stays available as InnerException, so the original cause survives
		/// the wrap.
		/// </summary>
		public MessageException(string message, Exception inner)
			: base(message, inner)
		{
		}
	}

	[Serializable]
	public class MessageUnknownException : MessageException
	{
		public MessageUnknownException()
		{
		}

		public MessageUnknownException(string message)
			: base(message)
		{
		}

		public MessageUnknownException(string message, Exception inner)
			: base(message, inner)
		{
		}
	}

	[Serializable]
	public class MessageFailedException : MessageException
	{
		public MessageFailedException()
		{
		}

		public MessageFailedException(string message)
			: base(message)
		{
		}

		public MessageFailedException(string message, Exception inner)
			: base(message, inner)
		{
		}
	}

	[Serializable]
	public class MessageInvalidException : MessageException
	{
		public MessageInvalidException()
		{
		}

		public MessageInvalidException(string message)
			: base(message)
		{
		}

		public MessageInvalidException(string message, Exception inner)
			: base(message, inner)
		{
		}
	}

	[Serializable]
	public class MessageDataInvalidException : MessageException
	{
		public MessageDataInvalidException()
		{
		}

		public MessageDataInvalidException(string message)
			: base(message)
		{
		}

		public MessageDataInvalidException(string message, Exception inner)
			: base(message, inner)
		{
		}
	}

	/// <summary>
	/// The two ServerSiteKey exceptions differ only by type. A handler tells a missing key from an
	/// invalid one by which class it catches.
	/// </summary>
	[Serializable]
	public class ServerSiteKeyMissingException : MessageException
	{
		public ServerSiteKeyMissingException()
		{
		}

		public ServerSiteKeyMissingException(string message)
			: base(message)
		{
		}

		public ServerSiteKeyMissingException(string message, Exception inner)
			: base(message, inner)
		{
		}
	}

	[Serializable]
	public class ServerSiteKeyInvalidException : MessageException
	{
		public ServerSiteKeyInvalidException()
		{
		}

		public ServerSiteKeyInvalidException(string message)
			: base(message)
		{
		}

		public ServerSiteKeyInvalidException(string message, Exception inner)
			: base(message, inner)
		{
		}
	}

	/// <summary>
	/// Sits under FormatException, so handlers written for the FormatException thrown by the
	/// ProtocolData conversions also catch this type.
	/// </summary>
	[Serializable]
	public class MessageFormatException : FormatException
	{
		public MessageFormatException()
		{
		}

		public MessageFormatException(string message)
			: base(message)
		{
		}

		public MessageFormatException(string message, Exception inner)
			: base(message, inner)
		{
		}
	}
}
