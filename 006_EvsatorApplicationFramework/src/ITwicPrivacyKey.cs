namespace Evsator.Application.Framework
{
	/// <summary>
	/// The representation of a Twic Privacy Key (TPK).
	/// </summary>
	public interface ITwicPrivacyKey
	{

		/// <summary>
		/// The twic privacy key data.
		/// </summary>
		byte[] TpkBytes { get; set; }


		/// <summary>
		/// An components identifier for the tpk.
		/// </summary>
		byte AlgorithmIdentifier { get; set; }

		/// <summary>
		/// An components key identifier for the tpk.
		/// </summary>
		byte KeyIndex { get; set; }
	}
}
