using System;
using System.Reflection;
using log4net;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Logs, with the user who made it, each public property that a configuration change alters.
    /// </summary>
    public class ConfigurationLogController
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(ConfigurationLogController));

        public void HandleDataChange(string user, object oldValue, object newValue)
        {
            if (oldValue == null || newValue == null || oldValue.GetType() != newValue.GetType())
            {
                log.InfoFormat("{0} set {1}", user, newValue == null ? "null" : newValue.GetType().Name);
                return;
            }
            foreach (PropertyInfo p in newValue.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance))
            {
                if (p.GetIndexParameters().Length > 0 || !p.CanRead)
                    continue;
                object before, after;
                try
                {
                    before = p.GetValue(oldValue, null);
                    after = p.GetValue(newValue, null);
                }
                catch (Exception)
                {
                    continue;
                }
                if (!Equals(before, after) && (before == null || before.GetType().IsValueType || before is string))
                    log.InfoFormat("{0} changed {1}.{2} from '{3}' to '{4}'", user, newValue.GetType().Name, p.Name, before, after);
            }
        }
    }
}
