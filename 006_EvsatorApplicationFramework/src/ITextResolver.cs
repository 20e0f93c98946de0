namespace Evsator.Application.Framework
{
	/// <summary>
	/// The interface that defines how a portion of text will be resolved.
	/// </summary>
	public interface ITextResolver
	{
		/// <summary>
		/// Resolves the text.
		/// </summary>
		/// <param name="targetText">The text to be replaced.</param>
		/// <returns>The resolved/replaced text.</returns>
		string Resolve( string targetText );
	}
}
