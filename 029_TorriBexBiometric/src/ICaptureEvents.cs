using System;

namespace TorriBex.Biometric
{
	/// <summary>
	/// Provides notifications about capturing fingerprint images from the scanner. Allows asynchronous
	/// operations and i.e. automatic LED turn off/on without interference with other events.
	/// </summary>
	public interface ICaptureEvents
	{
		/// <summary>
		/// OnPreCapture and OnPostCapture run before and after each capture. They may be null, so
		/// invoke them null-safely.
		/// </summary>
		Action OnPreCapture { get; set; }
		Action OnPostCapture { get; set; }
	}
}
