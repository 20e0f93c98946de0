/*
 * Carries the name of a resolver and the target text along with the message; both are set once in
 * the constructor and exposed read-only.
 */
using System;

namespace Evsator.Application.Framework
{
	public class ResolverException : ApplicationException
	{
		protected string _resolverName = null;
		protected string _targetText = null;

		public ResolverException( string message, string resolverName, string targetText) : base(message)
		{
			_resolverName = resolverName;
			_targetText = targetText;
		}

		public string ResolverName
		{ 
			get { return _resolverName; }
		}

		public string TargetText
		{ 
			get { return _targetText; }
		}
	}
}
