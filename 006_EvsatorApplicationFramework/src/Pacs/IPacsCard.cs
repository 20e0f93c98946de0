namespace Evsator.Application.Framework.Pacs
{
    /// <summary>
    /// A card object in a PACS card database.
    /// </summary>
    public interface IPacsCard : IPacsDomainObject
    {
    }
}
