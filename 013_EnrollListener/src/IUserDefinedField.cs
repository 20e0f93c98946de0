namespace EnrollListener
{
	/// <summary>A value sent for one Velocity user defined field.</summary>
	public interface IUserDefinedField
	{
		string Value { get; set; }
		int FieldNo { get; set; }
	}

	internal class UserDefinedField : IUserDefinedField
	{
		public string Value { get; set; } = "";
		public int FieldNo { get; set; }
	}
}
