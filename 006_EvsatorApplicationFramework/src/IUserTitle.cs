namespace Evsator.Application.Framework
{
	/// <summary>
	/// The interface that provides the title of a person, so that it can be
	/// captured through normal registration or through a Data Import process.
	/// </summary>
	public interface IUserTitle
	{
		/// <summary>
		/// The title of the person.
		/// </summary>
		string Title { get; set; }
	}
}
