/*
 * Declares a parser contract with one Read method that returns string arrays.
 */
namespace Evsator.Application.Framework.Csv
{
    public interface ICsvParser
    {
        string[] Read();
    }
}
