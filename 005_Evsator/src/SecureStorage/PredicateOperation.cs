/*
 * How a name spec is matched against object names.
 */
namespace Evsator.SecureStorage
{
    public enum PredicateOperation
    {
        Equal,
        NotEqual,
        StartsWith,
        EndsWith,
        Has
    }
}
