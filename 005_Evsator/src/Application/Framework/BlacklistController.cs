namespace Evsator.Application.Framework
{
    /// <summary>
    /// Runs the credential through every configured blacklist plug-in; a plug-in signals a failed
    /// check by throwing.
    /// </summary>
    internal class BlacklistController : IBlacklistController
    {
        private readonly IApplicationFramework _framework;

        public BlacklistController(IApplicationFramework framework)
        {
            _framework = framework;
        }

        public void Verify(ICardholderCredentials credential, bool interactive, IAuditSession session)
        {
            foreach (IBlacklistPlugin plugin in _framework.Configuration.BlacklistPlugin)
                plugin.Verify(credential, interactive, session);
        }

        public void Update(BlacklistProgress progress)
        {
            foreach (IBlacklistPlugin plugin in _framework.Configuration.BlacklistPlugin)
                plugin.Update(progress);
        }
    }
}
