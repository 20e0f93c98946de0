using System;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// Thrown by a blacklist plug-in (IBlacklistPlugin.Verify) when a credential fails its check;
	/// the message tells why.
	/// </summary>
	public class BlacklistVerificationException : ApplicationException
	{
		public BlacklistVerificationException(string message)
			: base(message)
		{
		}
	}
}
