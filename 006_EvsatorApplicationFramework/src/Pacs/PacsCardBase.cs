namespace Evsator.Application.Framework.Pacs
{
    /// <summary>  Defines a card object and its properties in a PACS card database.
    /// </summary>
    public abstract class PacsCardBase : PacsDomainObjectBase, IPacsCard
    {
        /// <summary>
        /// This adds nothing to PacsDomainObjectBase; concrete cards must supply GetIsActive,
        /// Suspend and UnSuspend.
        /// </summary>
        protected PacsCardBase()
            : base()
        {
        }
    }
}
