namespace Evsator.Application.Framework
{
    /// <summary>
    /// A configured smart-card reader plug-in: its name, description and assembly file.
    /// </summary>
    public interface ISmartcardReaderConfiguration : IConfiguredDevice
    {
    }
}
