/*
 * Names three authentication modes that combine assurance profile checks with card passthrough.
 */
namespace Evsator.Application.Framework
{
    public enum AuthenticationType
    {
        AssuranceProfile,
        AssuranceProfileWithCardPassthrough,
        CardPassthroughOnly
    }
}
