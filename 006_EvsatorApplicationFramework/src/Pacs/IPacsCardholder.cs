namespace Evsator.Application.Framework.Pacs
{
    /// <summary>
    /// A cardholder object in a PACS database.
    /// </summary>
    public interface IPacsCardholder : IPacsDomainObject
    {
    }
}
