namespace EnrollListener
{
	/// <summary>The person an enrolment station sends: names, FASC-N fields as UDFs, base64 certificates, photo and GUID.</summary>
	public interface IPersonInfo
	{
		string FirstName { get; set; }
		string LastName { get; set; }
		IUserDefinedField Agency { get; set; }
		IUserDefinedField SystemCode { get; set; }
		IUserDefinedField CredentialNo { get; set; }
		IUserDefinedField CS { get; set; }
		IUserDefinedField ICI { get; set; }
		IUserDefinedField PI { get; set; }
		IUserDefinedField OC { get; set; }
		IUserDefinedField OI { get; set; }
		IUserDefinedField POA { get; set; }
		IUserDefinedField Expiration { get; set; }
		IUserDefinedField Affiliation1 { get; set; }
		IUserDefinedField Affiliation2 { get; set; }
		string PIVAuthCertificate { get; set; }
		string CardAuthCertificate { get; set; }
		string PersonImage { get; set; }
		string GUID { get; set; }
		byte[] CHUIDBytes { get; set; }
		bool ValidateCertificate { get; set; }
		int CredentialTemplate { get; set; }
		int PivICredentialTemplate { get; set; }
	}

	internal class PersonInfo : IPersonInfo
	{
		public string FirstName { get; set; } = "";
		public string LastName { get; set; } = "";
		public IUserDefinedField Agency { get; set; } = new UserDefinedField();
		public IUserDefinedField SystemCode { get; set; } = new UserDefinedField();
		public IUserDefinedField CredentialNo { get; set; } = new UserDefinedField();
		public IUserDefinedField CS { get; set; } = new UserDefinedField();
		public IUserDefinedField ICI { get; set; } = new UserDefinedField();
		public IUserDefinedField PI { get; set; } = new UserDefinedField();
		public IUserDefinedField OC { get; set; } = new UserDefinedField();
		public IUserDefinedField OI { get; set; } = new UserDefinedField();
		public IUserDefinedField POA { get; set; } = new UserDefinedField();
		public IUserDefinedField Expiration { get; set; } = new UserDefinedField();
		public IUserDefinedField Affiliation1 { get; set; } = new UserDefinedField();
		public IUserDefinedField Affiliation2 { get; set; } = new UserDefinedField();
		public string PIVAuthCertificate { get; set; } = "";
		public string CardAuthCertificate { get; set; } = "";
		public string PersonImage { get; set; } = "";
		public string GUID { get; set; } = "";
		public byte[] CHUIDBytes { get; set; }
		public bool ValidateCertificate { get; set; }
		public int CredentialTemplate { get; set; }
		public int PivICredentialTemplate { get; set; }
	}
}
