namespace Evsator.Application.Framework.Pacs
{
    /// <summary> Basic PACS cardholder implementation.
    /// </summary>
    public abstract class PacsCardholderBase : PacsDomainObjectBase, IPacsCardholder
    {
        /// <summary>
        /// This adds nothing to PacsDomainObjectBase; concrete cardholders must supply GetIsActive,
        /// Suspend and UnSuspend.
        /// </summary>
        protected PacsCardholderBase()
            : base()
        {
        }
    }
}
