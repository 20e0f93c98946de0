namespace Evsator.Application.Framework
{
	/// <summary>
	/// The interface that allows processing text through a text resolver.
	/// </summary>
	public interface ITextProcessor
	{
		/// <summary>
		/// Replaces the text using a resolver.
		/// </summary>
		/// <param name="inputText">The original text.</param>
		/// <param name="resolver">The resolver used to replace a portion of the text.</param>
		/// <returns>The text after replacement.</returns>
		string Replace( string inputText, ITextResolver resolver );
	}
}
