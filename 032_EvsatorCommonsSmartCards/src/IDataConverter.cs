/*
 * Turns raw card bytes into an object chosen by the implementer.
 */
namespace Evsator.Commons.SmartCards {

    public interface IDataConverter {

        object Convert(byte[] data);
    }
}
