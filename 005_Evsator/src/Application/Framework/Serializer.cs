using System.IO;
using CompactFormatter;

namespace Evsator.Application.Framework
{
  public class Serializer
  {
    #region Private Members

    /// <summary>
    /// The serializer/deserializer to use.
    /// </summary>
    private readonly CompactFormatterPlus cfp = new CompactFormatterPlus();

    #endregion

    #region Public Methods

    /// <summary>
    /// Serialize to a byte array.
    /// </summary>
    /// <param name="data">The data to serialize.</param>
    /// <returns>The serialized byte array.</returns>
    public byte[] Serialize(object data)
    {
      MemoryStream ms = new MemoryStream();

      // Serialize to a byte array
      cfp.Serialize(ms, data);

      return ms.ToArray();
    }

    /// <summary>
    /// Deserialize from a byte array.
    /// </summary>
    /// <typeparam name="T">The type of the serialized object.</typeparam>
    /// <param name="data">The serialized byte array.</param>
    /// <returns>The deserialized object.</returns>
    public T Deserialize<T>(byte[] data)
    {
      object o = cfp.Deserialize(new MemoryStream(data));

      if (o is T)
      {
        return ((T)o);
      }
      else
      {
        return (default(T));
      }
    }

    /// <summary>
    /// Clone the given object.
    /// </summary>
    /// <typeparam name="T">The type of the cloned object.</typeparam>
    /// <param name="obj">The object to clone.</param>
    /// <returns>A clone of the object.</returns>
    public T Clone<T>(T obj)
    {
      return this.Deserialize<T>(Serialize(obj));
    }

    #endregion
  }
}
