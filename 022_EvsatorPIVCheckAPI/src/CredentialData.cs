/*
 * Plain data holders for what is read from a credential: named card elements, certificates with a
 * required flag, and CredentialData. CredentialData gathers holder name, card ID, status, dates,
 * photo, applet type, certificates, fingerprints and elements. None of these types validate or
 * compute anything, and each has a parameterless constructor so fields can be filled through
 * setters.
 */
using System;
using System.Drawing;

namespace Evsator.PIVCheckAPI
{
	/// <summary>
	/// Holds the name, value and type of one card element; Value is untyped, so the caller reads it
	/// according to Type.
	/// </summary>
	public class ElementEntry
	{
		private string name;
		private object value;
		private ElementType type;

		public ElementEntry() { }

		public ElementEntry(string name, object value, ElementType type)
		{
			this.name = name;
			this.value = value;
			this.type = type;
		}

		/// <summary>
		/// Reads the element's name, value and type once, at construction.
		/// </summary>
		public ElementEntry(ICardElement element)
		{
			this.name = element.Name;
			this.value = element.Value;
			this.type = element.Type;
		}

		public string Name
		{
			get { return name; }
			set { name = value; }
		}

		public Object Value
		{
			get { return value; }
			set { this.value = value; }
		}

		public ElementType Type
		{
			get { return type; }
			set { type = value; }
		}
	}

	public class CertificateData
	{
		private string name;
		private byte[] data;
		private bool required;

		public CertificateData() { }

		public CertificateData(string name, byte[] data, bool required)
		{
			this.name = name;
			this.data = data;
			this.required = required;
		}

		public string Name
		{
			get { return name; }
			set { name = value; }
		}

		public byte[] Data
		{
			get { return data; }
			set { data = value; }
		}

		public bool Required
		{
			get { return required; }
			set { required = value; }
		}
	}

	public class CredentialData
	{
		private string name;
		private string cardID;
		/// <summary>
		/// Status starts as Active, so a credential that is never assigned a status reports Active.
		/// </summary>
		private CredentialStatus status = CredentialStatus.Active;
		/// <summary>
		/// Unset dates stay at DateTime.MinValue, and the photo and arrays stay null until
		/// assigned.
		/// </summary>
		private DateTime expiration;
		private DateTime dateOfBirth;
		private Image photo;
		private Applet type;
		private CertificateData[] certificates;
		private byte[][] fingerprints;
		private ElementEntry[] elements;

		public CredentialData() { }

		public string Name
		{
			get { return name; }
			set { name = value; }
		}

		public string CardID
		{
			get { return cardID; }
			set { cardID = value; }
		}

		public CredentialStatus Status
		{
			get { return status; }
			set { status = value; }
		}

		public DateTime Expiration
		{
			get { return expiration; }
			set { expiration = value; }
		}

		public DateTime DateOfBirth
		{
			get { return dateOfBirth; }
			set { dateOfBirth = value; }
		}

		public Image Photo
		{
			get { return photo; }
			set { photo = value; }
		}

		public Applet Type
		{
			get { return type; }
			set { type = value; }
		}

		public CertificateData[] Certificates
		{
			get { return certificates; }
			set { certificates = value; }
		}

		public byte[][] Fingerprints
		{
			get { return fingerprints; }
			set { fingerprints = value; }
		}

		public ElementEntry[] Elements
		{
			get { return elements; }
			set { elements = value; }
		}
	}
}
