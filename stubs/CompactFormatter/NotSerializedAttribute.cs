// Stand-in for the CompactFormatter library (not served on NuGet): the attribute that keeps a field out of the serialized data.
using System;

namespace CompactFormatter.Attributes
{
    /// <summary>Marks a field that CompactFormatterPlus leaves out; it comes back with its type's default value.</summary>
    [AttributeUsage(AttributeTargets.Field, Inherited = false)]
    public sealed class NotSerializedAttribute : Attribute
    {
    }
}
