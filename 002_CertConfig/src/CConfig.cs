/*
 * Finds and prepares the XML configuration sections that the certificate applications read and
 * edit. GetConfigData loads config.xml from the folder of the running assembly, or from a file the
 * caller supplies, and keeps it only when its root element is named config; otherwise it starts an
 * empty config document in memory. It then looks up the child element for the chosen application
 * and the certCheck, velocity, fascnUdf, uuidUdf and pam sections that every caller receives.
 * Wherever one of these is missing, it appends an empty element. Callers work on the returned
 * nodes; nothing here writes the file back.
 */
using System.Runtime.InteropServices;

using System.Xml;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace CertConfig
{
    public class CConfig
    {
        private const string NORNETRO_LISTENER_CONFIG_NODE = "nornetroListenerConfig";
        private const string CERT_SCHEDULER_CONFIG_NODE = "certSchedulerConfig";
        private const string ENROLLMENT_LISTENER_CONFIG_NODE = "enrollmentListenerConfig";
        /// <summary>
        /// Element name used for appAlveZa. Only the quoted string is matched against the file, so
        /// changing it leaves existing sections unfound and a new empty one is created instead.
        /// </summary>
        private const string NORNETRO_ENROLLMENT_CONFIG_NODE = "alveZaConfig";
        private const string BRAVEVAN_CONFIG_NODE = "braveVanConfig";
        private const string TOUCH_SECURE_LISTENER_CONFIG_NODE = "touchSecureListenerConfig";
        private const string VELOCITY_CONFIG_NODE = "velocityConfig";
        private const string CERT_CHECK_CONFIG_NODE = "certCheckConfig";
        private const string FASCN_UDF_CONFIG_NODE = "fascnUdfConfig";
        private const string PAM_CONFIG_NODE = "pamConfig";
        private const string UUID_UDF_CONFIG_NODE = "uuidUdfConfig";

        /// <summary>
        /// Aliases share the value of the member they name, so the switch in GetConfigData treats
        /// cscu_scheduler exactly like appCertScheduler. appUNDEFINED, and anything equal to it,
        /// matches no case and gets no application section.
        /// </summary>
        public enum enCertApplication
        {
            appUNDEFINED,
            appNornetroListener,
            appCertScheduler,
            appAlveZa,
            appEnrollmentListener,
            appBraveVan,
            appTouchSecureListener,

            // The names the callers (008, 009) use, one spelling each (VB ignores case).
            AlveZa = appAlveZa,
            NORNETROListener = appNornetroListener,
            BraveVan = appBraveVan,
            TouchSecureListener = appTouchSecureListener,
            CertScheduler = appCertScheduler,
            cscu_scheduler = appCertScheduler,
            EnrollmentListener = appEnrollmentListener,
            Enrollment = appEnrollmentListener,
            // 009's unattended-enrollment form edits the alveZaConfig keys (credentialTemplateId...).
            CC_SERVERCONFIG = appAlveZa,
            // 009 reads the NORNETRO listener section (connString) through this name.
            _UNATTENDED_ENROLLMENT = appNornetroListener,
            // 009 only reads the solution root (certValidatorPath) through this name.
            _CERT_VALIDATOR = appUNDEFINED
        }

        public CConfig()
        {
        }

        /// <summary>
        /// Each ref output is cleared first, then filled from the loaded or freshly built document.
        /// ndAppRoot stays null when eApp has no section name.
        /// </summary>
        public static void GetConfigData(enCertApplication eApp, ref XmlDocument doc, ref XmlNode ndSolutionRoot,
            ref XmlNode ndAppRoot, [Optional, DefaultParameterValue(null)] ref XmlNode ndCertCheckConfig, [Optional, DefaultParameterValue(null)] ref XmlNode ndVelocityConfig, 
            [Optional, DefaultParameterValue(null)] ref XmlNode ndFascnUdfConfig, [Optional, DefaultParameterValue("")] string strExternalConfigFile,
            [Optional, DefaultParameterValue(null)] ref XmlNode ndPamConfig, [Optional, DefaultParameterValue(null)] ref XmlNode ndUuidUdfConfig)
        {
            // Clearing up front matters mainly for ndAppRoot, which nothing later assigns when
            // eApp has no section name, so a reused variable cannot keep a node from another
            // document.
            doc = null;
            ndSolutionRoot = null;
            ndAppRoot = null;
            ndCertCheckConfig = null;
            ndVelocityConfig = null;
            ndFascnUdfConfig = null;
            ndPamConfig = null;
            ndUuidUdfConfig = null;

            // AppPath keeps the trailing backslash, so an assembly at C:\App\Cert.exe gives
            // C:\App\config.xml.
            string confFile = MyFunctions.AppPath() + CONFIG_FILE;
            // A non-empty external path replaces the default. VB string comparison treats null as
            // empty, so null also keeps config.xml.
            if (Operators.CompareString(strExternalConfigFile, "", false) != 0)
            {
                confFile = strExternalConfigFile;
            }
            if (MyXmlFunctions.LoadXmlDoc(confFile, ref doc, true))
            {
                bool fError = true;
                ndSolutionRoot = MyXmlFunctions.GetRootNode(ref doc);
                if (ndSolutionRoot != null)
                {
                    // The comparison is case-sensitive, so a root named Config is rejected like
                    // any other name.
                    if (Operators.CompareString(ndSolutionRoot.Name, "config", false) == 0)
                    {
                        fError = false;
                    }
                }

                // A file with the wrong root is discarded as a whole, so none of its sections
                // carry over into the fallback document below.
                if (fError)
                {
                    doc = null;
                    ndSolutionRoot = null;
                }
            }

            // The fallback exists only in memory, with config as its single root, so the lookups
            // below work the same way.
            if (doc == null)
            {
                doc = new XmlDocument();
                ndSolutionRoot = doc.CreateElement("config");
                doc.AppendChild(ndSolutionRoot);
            }

            // get the app node:
            string strNodeName = "";
            switch (eApp)
            {
                case enCertApplication.appCertScheduler:
                    {
                        strNodeName = CERT_SCHEDULER_CONFIG_NODE;
                        break;
                    }

                case enCertApplication.appEnrollmentListener:
                    {
                        strNodeName = ENROLLMENT_LISTENER_CONFIG_NODE;
                        break;
                    }

                case enCertApplication.appAlveZa:
                    {
                        strNodeName = NORNETRO_ENROLLMENT_CONFIG_NODE;
                        break;
                    }

                case enCertApplication.appNornetroListener:
                    {
                        strNodeName = NORNETRO_LISTENER_CONFIG_NODE;
                        break;
                    }

                case enCertApplication.appBraveVan:
                    {
                        strNodeName = BRAVEVAN_CONFIG_NODE;
                        break;
                    }

                case enCertApplication.appTouchSecureListener:
                    {
                        strNodeName = TOUCH_SECURE_LISTENER_CONFIG_NODE;
                        break;
                    }
            }

            // An empty name, from appUNDEFINED or its aliases, skips the lookup and leaves
            // ndAppRoot null.
            if (Operators.CompareString(strNodeName, "", false) != 0)
            {
                // An existing section is returned as it is; a missing one is appended as an empty
                // element after the current children.
                ndAppRoot = MyXmlFunctions.GetChildNode(ndSolutionRoot, strNodeName);
                if (ndAppRoot == null)
                {
                    ndAppRoot = doc.CreateElement(strNodeName);
                    ndSolutionRoot.AppendChild(ndAppRoot);
                }
            }

            // The shared sections are resolved whatever eApp is. Any that are missing get appended
            // in this order: certCheck, velocity, fascnUdf, uuidUdf, pam.
            ndCertCheckConfig = MyXmlFunctions.GetChildNode(ndSolutionRoot, CERT_CHECK_CONFIG_NODE);
            if (ndCertCheckConfig == null)
            {
                ndCertCheckConfig = doc.CreateElement(CERT_CHECK_CONFIG_NODE);
                ndSolutionRoot.AppendChild(ndCertCheckConfig);
            }

            ndVelocityConfig = MyXmlFunctions.GetChildNode(ndSolutionRoot, VELOCITY_CONFIG_NODE);
            if (ndVelocityConfig == null)
            {
                ndVelocityConfig = doc.CreateElement(VELOCITY_CONFIG_NODE);
                ndSolutionRoot.AppendChild(ndVelocityConfig);
            }

            ndFascnUdfConfig = MyXmlFunctions.GetChildNode(ndSolutionRoot, FASCN_UDF_CONFIG_NODE);
            if (ndFascnUdfConfig == null)
            {
                ndFascnUdfConfig = doc.CreateElement(FASCN_UDF_CONFIG_NODE);
                ndSolutionRoot.AppendChild(ndFascnUdfConfig);
            }

            ndUuidUdfConfig = MyXmlFunctions.GetChildNode(ndSolutionRoot, UUID_UDF_CONFIG_NODE);
            if (ndUuidUdfConfig == null)
            {
                ndUuidUdfConfig = doc.CreateElement(UUID_UDF_CONFIG_NODE);
                ndSolutionRoot.AppendChild(ndUuidUdfConfig);
            }

            ndPamConfig = MyXmlFunctions.GetChildNode(ndSolutionRoot, PAM_CONFIG_NODE);
            if (ndPamConfig == null)
            {
                ndPamConfig = doc.CreateElement(PAM_CONFIG_NODE);
                ndSolutionRoot.AppendChild(ndPamConfig);
            }
        }

        /// <summary>
        /// A bare file name, resolved against AppPath in GetConfigData unless an external file is
        /// given.
        /// </summary>
        public const string CONFIG_FILE = "config.xml";
    }
}
