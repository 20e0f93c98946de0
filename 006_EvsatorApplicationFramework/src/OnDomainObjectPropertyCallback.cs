namespace Evsator.Application.Framework
{
	/// <summary>
	/// A delegate for registration callbacks.
	/// </summary>
	/// <param name="propertyName">The property name.</param>
	/// <param name="value">The value of the property.</param>
	public delegate void OnDomainObjectPropertyCallback( string propertyName, object value );
}
