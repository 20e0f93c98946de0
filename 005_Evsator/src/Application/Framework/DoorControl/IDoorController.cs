namespace Evsator.Application.Framework.DoorControl
{
	/// <summary>
	/// Represents the underlying interface for the door control elements of 6.x and later.
	/// </summary>
	public interface IDoorController
	{
		/// <summary>
		/// Sends an instance of the credentials to the wiegand converter.
		/// </summary>
		/// <param name="wiegandConverter">Converter object holding channel information.</param>
		/// <param name="credentials">Credential information to send to the device.</param>
		/// <returns></returns>
		PassageResult SendCardRead(IWiegandConverter wiegandConverter, ICardholderCredentials credentials);

		/// <summary>
		/// Attempts to open a connection to the Passage without emitting data.
		/// </summary>
		/// <param name="wiegandConverter">Converter object holding channel information.</param>
		void TestConnection(IWiegandConverter wiegandConverter);

		/// <summary>
		/// Gets the Lenel Led status
		/// </summary>
		/// <param name="wiegandConverter">Converter object holding channel information.</param>
		bool GetLedStatus(IWiegandConverter wiegandConverter);
	}
}
