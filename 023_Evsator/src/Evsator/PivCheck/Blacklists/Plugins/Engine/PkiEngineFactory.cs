/*
 * Hands out one shared IPkiEngine, created on first access. It is the CAPI engine on Windows NT
 * under .NET, where no Mono.Runtime type is found, and the BouncyCastle engine otherwise. Dispose
 * releases and clears the engine, so the next access builds a fresh one.
 */
using System;
using log4net;

namespace Evsator.PivCheck.Blacklists.Plugins.Engine
{
    /// <summary>
    /// Instantiates the concrete <see cref="IPkiEngine"/> implementation.
    /// </summary>
    public class PkiEngineFactory
    {
        #region Private, Protected Variables

        /// <summary>
        /// Shared by every caller through PkiEngine; null until first access and again after
        /// Dispose.
        /// </summary>
        private static IPkiEngine pkiEngine;
        private static bool useFips140 = false;

        #endregion

        #region Public Properties

        public static IPkiEngine PkiEngine
        {
            get
            {
                if (pkiEngine == null)
                {
                    // The CAPI engine needs Windows' native chain (X509Chain.ChainContext); elsewhere
                    // the managed engine runs. UseFips140 does not affect this choice.
                    if (Environment.OSVersion.Platform == PlatformID.Win32NT && Type.GetType("Mono.Runtime") == null)
                        pkiEngine = new CapiPkiEngine();
                    else
                        pkiEngine = new BouncyCastlePkiEngine();
                    // The engine type is logged once per creation, and only when info logging is
                    // enabled.
                    if (Logger.IsInfoEnabled) Logger.InfoFormat("Loaded {0} PKI engine.", pkiEngine.Type);
                }
                return pkiEngine;
            }
        }

        #endregion

        #region Public Static Methods

        /// <summary>
        /// Does nothing when no engine has been created.
        /// </summary>
        public static void Dispose()
        {
            if (pkiEngine != null)
            {
                pkiEngine.Dispose();
                pkiEngine = null;
            }
        }

        #endregion
        #region Private Static Properties

        private static ILog Logger
        {
            get { return LogManager.GetLogger(typeof(PkiEngineFactory)); }
        }

        #endregion

        #region Public Static Properties

        /// <summary>
        /// In this class its value is only stored and returned.
        /// </summary>
        public static bool UseFips140
        {
            get { return useFips140; }
            set { useFips140 = value; }
        }

        #endregion
    }
}
