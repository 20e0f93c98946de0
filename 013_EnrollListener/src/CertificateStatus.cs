namespace EnrollListener
{
	public enum CertificateStatus
	{
		csUndefined,
		csValid,
		csInvalid,
		NotTaken,
		Passed,
		Failed
	}
}
