using System.Reflection;

namespace Evsator.Application.Framework
{
    [Obfuscation(Exclude = true)]
    public class BlacklistPluginConfiguration : ConfiguredDevice, IBlacklistPluginConfiguration
    {
    }
}
