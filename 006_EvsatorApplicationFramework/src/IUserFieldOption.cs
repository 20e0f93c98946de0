namespace Evsator.Application.Framework
{
	/// <summary>
	/// The interface that defines the behavior of an option for a user defined field.
	/// </summary>
	public interface IUserFieldOption
	{
		/// <summary>
		/// The value of a user defined option.
		/// </summary>
		string Value { get; set; }

		/// <summary>
		/// A description for a user defined option.
		/// </summary>
		string Description { get; set; }
	}
}
