/*
 * Converts an object to bytes, and back from a slice of a byte array.
 */
namespace Evsator.SecureStorage
{
    public interface IByteConverter
    {
        object FromByteArray(byte[] bytes, int index, int count);

        byte[] ToByteArray(object obj);
    }
}
