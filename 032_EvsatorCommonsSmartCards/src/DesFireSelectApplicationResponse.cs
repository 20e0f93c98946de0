namespace Evsator.Commons.SmartCards
{
	/// <summary>
	/// Outcome of a DESFire SELECT APPLICATION, as DataModelFactory tests it.
	/// </summary>
	public enum DesFireReturnCode : byte
	{
		Success = DesFireRetcodes.OPERATION_OK
	}

	/// <summary>
	/// The response to a DESFire SELECT APPLICATION (INS 0x5A). Its DESFireRetcode is the card's
	/// DESFire status (SW1 0x91, code in SW2); any other answer is not a success.
	/// </summary>
	public class DesFireSelectApplicationResponse : ApduResponse
	{
		public DesFireSelectApplicationResponse(ApduResponse response)
			: base(Join(response))
		{
		}

		public new DesFireReturnCode DESFireRetcode
		{
			get { return (DesFireReturnCode)(byte)base.DESFireRetcode; }
		}

		private static byte[] Join(ApduResponse response)
		{
			byte[] data = new byte[response.ResponseMessage.Length + 2];
			response.ResponseMessage.CopyTo(data, 0);
			data[data.Length - 2] = response.SW1;
			data[data.Length - 1] = response.SW2;
			return data;
		}
	}
}
