/*
 * Callback signature that receives the configuration that was in effect before a configuration
 * change.
 */
namespace Evsator.Application.Framework
{
    public delegate void ConfigurationChangedHandler(IApplicationConfiguration previousConfiguration);
}
