namespace Evsator.Applications.Verification
{
	using System;
	using System.Windows.Forms;

	/// <summary>
	/// Provides power management utilities.
	/// </summary>
	public static class PowerManagement
	{
		#region Public properties

		/// <summary>
		/// Gets the power level of this device.
		/// </summary>
		public static BatteryChargeStatus PowerLevel
		{
			get
			{
				try
				{
					return SystemInformation.PowerStatus.BatteryChargeStatus;
				}
				catch (NotImplementedException)
				{
					// Mono has no power status.
					return BatteryChargeStatus.Unknown;
				}
			}
		}

		#endregion

		#region Public methods

		/// <summary>
		/// Checks the power of this device, informing the user if it might be too low to
		/// perform secure operations.
		/// </summary>
		/// <remarks>
		/// <para>Returns whether the customer aggreed to proceed or there is enough power to go ahead.</para>
		/// </remarks>
		public static bool CheckPower()
		{
			bool proceed = true;
			PowerStatus powerStatus;
			try
			{
				powerStatus = SystemInformation.PowerStatus;
			}
			catch (NotImplementedException)
			{
				// Mono has no power status: nothing to warn about.
				return proceed;
			}
			// The prompt is skipped on line power. Offline and Unknown line status both count as
			// battery.
			if (powerStatus.PowerLineStatus != PowerLineStatus.Online)
			{
				// Removes the Charging flag, so the message names the charge level alone.
				BatteryChargeStatus batteryStatus = powerStatus.BatteryChargeStatus &
					~BatteryChargeStatus.Charging;
				// Low or Critical, alone or combined, prompts the user; Unknown, which sets every
				// flag, does not.
				if (powerStatus.BatteryChargeStatus != BatteryChargeStatus.Unknown &&
					(batteryStatus & (BatteryChargeStatus.Low | BatteryChargeStatus.Critical)) != 0)
				{
					// The default button is No, so pressing Enter declines to continue.
					proceed = MessageBox.Show("Your device's battery level is currently reported as " +
						batteryStatus + ". Would you like to continue and risk the possibility of losing data?", "PIVCheck Low Power",
						MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) ==
						DialogResult.Yes;
				}
			}
			return proceed;
		}

		#endregion
	}
}
