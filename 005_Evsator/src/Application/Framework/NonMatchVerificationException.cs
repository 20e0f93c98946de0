using System;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// A fingerprint that does not match the card's templates (caught by 036's LoginForm and 022's
	/// BiometricsManager).
	/// </summary>
	public class NonMatchVerificationException : ApplicationException
	{
		public NonMatchVerificationException(string message) : base(message) { }
	}
}
