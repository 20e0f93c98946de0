/*
 * Mutable holder for one named certificate: its raw content, a required flag, a next-update time
 * and a validation-failure flag. CardholderCredentials.DeriveCardType matches on the Name and
 * parses the Content.
 */
using System;
using System.Reflection;

namespace Evsator.Application.Framework
{
	[Obfuscation]
	public class Certificate : ICertificate
	{
		private string _name;
		private byte[] _content;
		private bool _required;
		private DateTime _nextUpdate;
		private bool _failedValidation;

		/// <summary>
		/// Content stays null, NextUpdate stays DateTime.MinValue and FailedValidation stays false,
		/// which is also what the three-argument constructor produces.
		/// </summary>
		public Certificate()
		{
			_name = string.Empty;
			_content = null;
			_required = false;
		}

		public Certificate(string name, byte[] content, bool required)
			: this(name, content, required, DateTime.MinValue)
		{
		}

		public Certificate(string name, byte[] content, bool required, DateTime nextUpdate)
		{
			this._name = name;
			this._content = content;
			this._required = required;
			this._nextUpdate = nextUpdate;
		}

		public string Name
		{
			get { return _name; }
			set { _name = value; }
		}

		public byte[] Content
		{
			get { return _content; }
			set { _content = value; }
		}

		public bool Required
		{
			get { return _required; }
			set { _required = value; }
		}

		public DateTime NextUpdate
		{
			get { return _nextUpdate; }
			set { _nextUpdate = value; }
		}

		public bool FailedValidation
		{
			get { return _failedValidation; }
			set { _failedValidation = value; }
		}
	}
}
