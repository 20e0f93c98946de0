/*
 * Smartcard reader configuration that adds nothing to its base device settings.
 */
using System.Reflection;

namespace Evsator.Application.Framework
{
  [Obfuscation]
  public class SmartcardReaderConfiguration : ConfiguredDevice, ISmartcardReaderConfiguration
  {
  }
}
