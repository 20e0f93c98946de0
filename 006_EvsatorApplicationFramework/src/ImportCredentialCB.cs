/*
 * Callback type taking one imported credential and returning a boolean.
 */
namespace Evsator.Application.Framework
{
	public delegate bool ImportCredentialCB( IImportedCredential credential );
}
