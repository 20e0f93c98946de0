namespace EnrollListener
{
	/// <summary>The containers and certificates read from a card, sent for the FRTC checks (all binary values base64).</summary>
	public interface ICardInfo
	{
		string RequestId { get; set; }
		string CardProfileID { get; set; }
		string PAK_Certificate { get; set; }
		string CAK_Certificate { get; set; }
		string CHUIDContainer_base64 { get; set; }
		string FacialImageBuffer_base64 { get; set; }
		string SecurityObject_base64 { get; set; }
		string FingerPrintsObject_base64 { get; set; }
		/// <summary>"A|B|C|D" as the card challenge gave it.</summary>
		string CardChallengeResult { get; set; }
		string OperatorName { get; set; }
		string WorkstationName { get; set; }
	}

	internal class CardInfo : ICardInfo
	{
		public string RequestId { get; set; } = "";
		public string CardProfileID { get; set; } = "";
		public string PAK_Certificate { get; set; } = "";
		public string CAK_Certificate { get; set; } = "";
		public string CHUIDContainer_base64 { get; set; } = "";
		public string FacialImageBuffer_base64 { get; set; } = "";
		public string SecurityObject_base64 { get; set; } = "";
		public string FingerPrintsObject_base64 { get; set; } = "";
		public string CardChallengeResult { get; set; } = "";
		public string OperatorName { get; set; } = "";
		public string WorkstationName { get; set; } = "";
	}
}
