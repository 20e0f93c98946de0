namespace Evsator.Application.Framework.DoorControl
{
	/// <summary>
	/// Describes the components necessary to construct a Wiegand converter.
	/// </summary>
	public interface IWiegandConverter
	{
		/// <summary>
		/// Network address of the converter; used together with PortNumber.
		/// </summary>
		string Address { get; set; }
		string DefaultFormat { get; set; }
		int Delay { get; set; }
		string Description { get; set; }
		
		/// <summary>
		/// Denotes whether battery powered readers connected to the converter
		/// must use encryption to exchange data with PAM (only applies when communicating with PAM).
		/// </summary>
		bool Encrypt { get; set; }
		/// <summary>
		/// Key used when Encrypt is set.
		/// </summary>
		string EncryptionKey { get; set; }
		/// <summary>
		/// Format name used for FASC-N output, separate from DefaultFormat.
		/// </summary>
		string FascnFormat { get; set; }

		/// <summary>
		/// Denotes whether the credential number will be looked up
		/// during read operations.
		/// </summary>
		bool LookupPacsCardId { get; set; }

		/// <summary>
		/// Port paired with Address for the converter connection.
		/// </summary>
		int PortNumber { get; set; }

		/// <summary>
		/// Marks the converter used for output.
		/// </summary>
		bool Selected { get; set; }
	}
}
