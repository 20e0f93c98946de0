using System;

namespace Evsator.SecureStorage
{
    /// <summary>
    /// Provides object serialization to and from byte array
    /// </summary>
    public interface IByteConverter
    {
        /// <summary>
        /// Convert from byte array to object instance
        /// </summary>
        /// <param name="bytes">Byte array created with the ToByteArray method</param>
        /// <param name="index">Start position in byte array</param>
        /// <param name="count">Number of bytes to read</param>
        /// <returns>Object instance</returns>
        /// <remarks>This method is useful when saving multiple serialized objects to a stream</remarks>
        object FromByteArray(byte[] bytes, int index, int count);

        /// <summary>
        /// Convert from object instance to byte array
        /// </summary>
        /// <param name="obj">Object to serialize</param>
        /// <returns>A byte array representing the object</returns>
        byte[] ToByteArray(Object obj);
    }
}
