/*
 * The kind of a stored object: unknown, text or binary.
 */
namespace Evsator.SecureStorage
{
    public enum ObjectType
    {
        Unknown,
        Text,
        Binary
    }
}
