namespace Evsator.Application.Framework
{
    /// <summary>
    /// A configured blacklist plug-in: its name, description and assembly file.
    /// </summary>
    public interface IBlacklistPluginConfiguration : IConfiguredDevice
    {
    }
}
