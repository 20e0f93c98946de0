#region Using references

using System.IO;

#endregion

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	/// Class for representing ISO 7816-4 compliant commands.
	/// </summary>
	public class ApduCommand
	{
		#region Member variables

		private byte _CLA;
		private byte _INS;
		private byte _P1;
		private byte _P2;
		private byte _Lc;
		private byte[] _DataField;
		private byte _Le;
		
		private bool _IncludeLc = true;
		private bool _IncludeLe = true;

		#endregion

		#region Properties
		public byte CLA
		{
			get { return _CLA; }
			set { _CLA = value; }
		} // CLA


		public byte INS
		{
			get { return _INS; }
			set { _INS = value; }
		} // INS


		public byte P1
		{
			get { return _P1; }
			set { _P1 = value; }
		} // P1


		public byte P2
		{
			get { return _P2; }
			set { _P2 = value; }
		} // P2


		public byte Lc
		{
			get { return _Lc; }
			set { _Lc = value; }
		} // Lc


		public byte[] DataField
		{
			get { return _DataField; }
			set { _DataField = value; }
		} // DataField


		public byte Le
		{
			get { return _Le; }
			set { _Le = value; }
		} // Le


		/// <summary>
		/// Flag to specify if <see cref="Lc"/> should be included in the byte 
		/// stream when calling <see cref="GetBytes"/>.
		/// </summary>
		/// <remarks>Default value is <code>true</code></remarks>
		public bool IncludeLc
		{
			get { return _IncludeLc; }
			set { _IncludeLc = value; }
		} // IncludeLc


		/// <summary>
		/// Flag to specify if <see cref="Le"/> should be included in the byte
		/// stream when calling <see cref="GetBytes"/>.
		/// </summary>
		/// <remarks>Default value is <code>true</code></remarks>
		public bool IncludeLe
		{
			get { return _IncludeLe; }
			set { _IncludeLe = value; }
		} // IncludeLe
		#endregion
		#region Methods
		/// <summary>
		/// Returns a byte representation of the command for sending to the card.
		/// </summary>
		/// <returns></returns>
		public byte[] GetBytes()
		{
			// Bytes go out in order CLA, INS, P1, P2, then optional Lc, data and optional Le; Lc
			// is written as set and is not derived from the data length.
			MemoryStream stream = new MemoryStream();
			stream.WriteByte(_CLA);
			stream.WriteByte(_INS);
			stream.WriteByte(_P1);
			stream.WriteByte(_P2);
			// Lc is written even when there is no data unless IncludeLc is cleared, and Le
			// likewise unless IncludeLe is cleared, so both must be turned off for a four-byte
			// header-only command.
			if (_IncludeLc) {
				stream.WriteByte(_Lc);
			}
			// A null data field adds nothing; an empty array also adds nothing.
			if (_DataField != null) {
				stream.Write(_DataField, 0, _DataField.Length);
			}
			if (_IncludeLe) {
				stream.WriteByte(_Le);
			}
			return stream.ToArray();
		} // GetBytes


		#endregion
	} // ApduCommand
} // Evsator.Commons.SmartCard
