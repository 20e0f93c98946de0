using System;

namespace TorriBex.Data
{
    /// <summary>
    /// Converts a device property between its text form and its value.
    /// </summary>
    public interface IDevicePropertyType
    {
        Type ValueType { get; }
        object Convert(string value);
        bool IsConvertable(string value);
        bool IsEncodable(object original);
        string Encode(object original);
    }

    /// <summary>
    /// Why a user's prints were accepted at poor quality.
    /// </summary>
    public enum PoorQualityCase
    {
        None = 0,
        PoorQuality = 1,
        MissingFinger = 2,
    }
}
