namespace Evsator.Application.Framework.DoorControl
{
	/// <summary>
	/// Represents an instance of a reader format for area control software.
	/// </summary>
	public interface IReaderFormat
	{
		/// <summary>
		/// BitCount must agree with the lengths of BitFormat and ParityMask.
		/// </summary>
		int BitCount { get; set; }
		string BitFormat { get; set; }
		/// <summary>
		/// Formats that cannot be changed here are read-only in the UI.
		/// </summary>
		bool Modifiable { get; }
		string Name { get; set; }
		string ParityMask { get; set; }
	}
}
