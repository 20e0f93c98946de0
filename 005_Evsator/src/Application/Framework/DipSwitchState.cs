/*
 * Three states for a DIP switch, with Unknown first so it is the default value.
 */
namespace Evsator.Application.Framework
{
    public enum DipSwitchState
    {
        Unknown,
        Off,
        On
    }
}
