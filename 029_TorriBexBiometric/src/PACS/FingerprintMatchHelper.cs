namespace TorriBex.Biometric.PACS
{
	/// <summary>
	/// Holds the match-score thresholds per matching type and security level, and decides whether a
	/// score passes.
	/// </summary>
	public sealed class FingerprintMatchHelper
   {
    internal static int Thresholds_1toN_LowGood;
    internal static int Thresholds_1toN_MediumGood;
    internal static int Thresholds_1toN_HighGood;
    internal static int Thresholds_1to1_LowPoor;
    internal static int Thresholds_1to1_LowGood;
    internal static int Thresholds_1to1_MediumPoor;
    internal static int Thresholds_1to1_MediumGood;
    internal static int Thresholds_1to1_HighPoor;
    internal static int Thresholds_1to1_HighGood;

		/// <summary>
		/// The defaults are set first, then optionally overridden from files. If a file is missing
		/// or malformed, the catch keeps the values set so far.
		/// </summary>
		static FingerprintMatchHelper()
			{
			//defaults
			Thresholds_1toN_LowGood = 1350;
			Thresholds_1toN_MediumGood = 1400;
			Thresholds_1toN_HighGood = 1450;

			Thresholds_1to1_LowPoor = 850;
			Thresholds_1to1_LowGood = 950;
			Thresholds_1to1_MediumPoor = 900;
			Thresholds_1to1_MediumGood = 1000;
			Thresholds_1to1_HighPoor = 900;
			Thresholds_1to1_HighGood = 1050;

			//Check for 1toN thresholds file
			try
				{
        // The 1toN file's first line replaces only the Normal threshold. A second line must still
        // parse as an integer, but its value is discarded, and a parse failure there is swallowed
        // after the first value was already read.
        if (System.IO.File.Exists("\\Storage Card\\Thresholds1toN.txt"))
					{
					using (System.IO.TextReader t = new System.IO.StreamReader(new System.IO.FileStream("\\Storage Card\\Thresholds1toN.txt", System.IO.FileMode.Open)))
						{
						int med = int.Parse(t.ReadLine());
            System.Convert.ToInt32(t.ReadLine());

						//Set up the value
						Thresholds_1toN_MediumGood = med;
						}
					}
				}
			catch { }

			//Check for 1to1 thresholds file
			try
			{
        // The 1to1 file's first line overrides the Normal good threshold and its second line
        // overrides the Normal poor threshold. If the second line fails to parse, neither override
        // is applied, because both assignments come after both reads.
        if (System.IO.File.Exists("\\Storage Card\\Thresholds1to1.txt"))
				{
					using (System.IO.TextReader t = new System.IO.StreamReader(new System.IO.FileStream("\\Storage Card\\Thresholds1to1.txt", System.IO.FileMode.Open)))
					{
						int med = System.Convert.ToInt32(t.ReadLine());
						int medP = int.Parse(t.ReadLine());

						//Set up the value
						Thresholds_1to1_MediumGood = med;
						Thresholds_1to1_MediumPoor = medP;
					}
				}
			}
			catch { }
			}

		/// <summary>
		/// poorThreshold is ignored for OneToN. An unknown matching type or level throws
		/// InvalidOperationException.
		/// </summary>
		public static int GetMatchingThreshold(MatchingType matchingType, SecurityLevel securityLevel, bool poorThreshold)
			{
			if (matchingType == MatchingType.OneToN)
				{
			   switch (securityLevel)
				   {
				 case SecurityLevel.High:
					   return Thresholds_1toN_HighGood; //Works well for 1 to N (database)

				 case SecurityLevel.Normal:
					   return Thresholds_1toN_MediumGood; //Works well for 1 to N (database)

				 case SecurityLevel.Convenient:
					   return Thresholds_1toN_LowGood; //Works well for 1 to N (database)

				   default:
					   throw new System.InvalidOperationException();
				   }
				}
			else if (matchingType == MatchingType.OneToOne)
				{
				switch (securityLevel)
				{
					case SecurityLevel.High:
					if (poorThreshold)
						return Thresholds_1to1_HighPoor;  //Recommended poor threshold for 1 to 1 verification
					else
						return Thresholds_1to1_HighGood; //Recommended good threshold for 1 to 1 verification

				  case SecurityLevel.Normal:
					if(poorThreshold)
						return Thresholds_1to1_MediumPoor;  //Recommended poor threshold for 1 to 1 verification
					else
						return Thresholds_1to1_MediumGood; //Recommended good threshold for 1 to 1 verification

				  case SecurityLevel.Convenient:
					if(poorThreshold)
						return Thresholds_1to1_LowPoor;  //Recommended poor threshold for 1 to 1 verification
					else
					   return Thresholds_1to1_LowGood; //Recommended good threshold for 1 to 1 verification

				   default:
					   throw new System.InvalidOperationException();
				   }
				}
				else
				   throw new System.InvalidOperationException();
		   }

	   /// <summary>
		/// Determines if the score is considered a match at the specified matchingType and securityLevel.
		/// </summary>
		/// <param name="matchingType"></param>
		/// <param name="securityLevel"></param>
		/// <param name="score">Score from Comparison class or DataResult</param>
		/// <returns></returns>
	   public static bool IsScoreMatch(MatchingType matchingType, SecurityLevel securityLevel, bool poorThreshold, int score)
		   {
		   var threshold = GetMatchingThreshold(matchingType, securityLevel, poorThreshold);
		   // The comparison is inclusive. With default OneToOne Normal good at 1000, a score of
		   // 1000 passes and 999 fails.
		   if (score >= threshold)
			   return true;
		   else
			   return false;
		   }
	   }
	}
