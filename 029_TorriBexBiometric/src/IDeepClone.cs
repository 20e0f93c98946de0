using System;

namespace TorriBex.Biometric
{
	/// <summary>
	/// To be implemented by ICloneable implementers if they are capable of deep cloning
	/// </summary>
	/// <typeparam name="T">the type to create a clone of</typeparam>
	public interface IDeepClone<T>
	{
		/// <summary>
		/// Creates a deep clone of the object
		/// </summary>
		/// <returns>a deep clone of the object</returns>
		T DeepClone();
	}
}
