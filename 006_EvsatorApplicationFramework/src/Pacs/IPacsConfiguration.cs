using System;

namespace Evsator.Application.Framework.Pacs
{
    /// <summary>
    /// The settings a PACS connector is configured with. PacsPluginBase keeps and hands out clones.
    /// </summary>
    public interface IPacsConfiguration : ICloneable
    {
    }
}
