namespace Evsator.Application.Framework
{
	/// <summary>
	/// An interface for indicating progress of smartcard acquisition.
	/// </summary>
	public interface ISmartcardProgress
	{
		/// <summary>
		/// Starts a progress procedure.
		/// </summary>
		/// <param name="openningMessage">The initial indication.</param>
		/// <param name="maxIterations">The number of times progress may be reported.</param>
		void BeginCardRetrieval( string openningMessage, int maxIterations );

		/// <summary>
		/// Reports progress.
		/// </summary>
		/// <param name="message">a message indicating progress.</param>
		void CardRetrievalStep( string message );

		/// <summary>
		/// Ends a progress procedure.
		/// </summary>
		void EndCardRetrieval();
	}
}
