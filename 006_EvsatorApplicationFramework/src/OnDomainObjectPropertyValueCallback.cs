namespace Evsator.Application.Framework
{
	/// <summary>
	/// A delegate for registration callbacks
	/// </summary>
	/// <param name="value">The value of the property.</param>
	public delegate void OnDomainObjectPropertyValueCallback( object value );
}
