/*
 * Callback type taking one access right and returning a boolean.
 */
namespace Evsator.Application.Framework
{
	public delegate bool ImportAccessRightCB( IAccessRight accessRight );
}
