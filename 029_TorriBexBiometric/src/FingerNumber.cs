namespace TorriBex.Biometric
{
	/// <summary>
	/// Enumerates all possible finger positions
	/// </summary>
	public enum FingerNumber
	{
		/// <summary>
		/// Unknown finger
		/// </summary>
		Unknown = 0,

		/// <summary>
		/// The right thumb
		/// </summary>
		RightThumb = 1,

		/// <summary>
		/// The right index finger
		/// </summary>
		RightIndex = 2,

		/// <summary>
		/// The right middle finger
		/// </summary>
		RightMiddle = 3,

		/// <summary>
		/// The right ring finger
		/// </summary>
		RightRing = 4,

		/// <summary>
		/// The right little finger
		/// </summary>
		RightLittle = 5,

		/// <summary>
		/// The left thumb
		/// </summary>
		LeftThumb = 6,

		/// <summary>
		/// The left index finger
		/// </summary>
		LeftIndex = 7,

		/// <summary>
		/// The left middle finger
		/// </summary>
		LeftMiddle = 8,

		/// <summary>
		/// The left ring finger
		/// </summary>
		LeftRing = 9,

		/// <summary>
		/// The left little finger
		/// </summary>
		LeftLittle = 10,

		/// <summary>
		/// The four right fingers
		/// </summary>
		RightFour = 13,

		/// <summary>
		/// The four left fingers
		/// </summary>
		LeftFour = 14,

		/// <summary>
		/// Both thumbs
		/// </summary>
		Thumbs = 15,

		/// <summary>
		/// Composite image of four or more fingers
		/// </summary>
		Composite = 16,

		/// <summary>
		/// No finger given; a match without a finger number is indexless
		/// </summary>
		Unspecified = 0xFF
	}
}
