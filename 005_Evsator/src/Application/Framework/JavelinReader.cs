/*
 * Holds one reader's serial-link, port, PAM relay and tamper settings as mutable properties with
 * defaults, and supports copying and value comparison. Most properties simply wrap a field.
 * AssuranceProfile records a modification time when its value changes, AccessDeniedTimeout raises
 * negative values to zero, and AuthenticationType is a view derived from two boolean flags rather
 * than stored state. The copy constructor replays another IJavelinReader through the setters, so
 * the order of its assignments matters for derived and time-stamped values. Equality and hashing
 * work on the private fields and are exposed through the Equals overrides and the == and !=
 * operators.
 */
using System;
using System.Linq;

namespace Evsator.Application.Framework
{
    public class JavelinReader : IJavelinReader
    {
        private string description = string.Empty;
        public string Description
        {
            get { return description; }
            set { description = value; }
        }

        /// <summary>
        /// ID is the RS-485 port number as text, so port 3 gives "3" and two readers on the same
        /// port report the same ID.
        /// </summary>
        public string ID
        {
            get { return rs485PortNumber.ToString(); }
        }

        /// <summary>
        /// Starts at 8, so assigning 8 to a fresh reader leaves the modification time untouched,
        /// because the setter acts only on a change.
        /// </summary>
        private int assuranceProfile = 8;
        public int AssuranceProfile
        {
            get { return assuranceProfile; }
            set
            {
                // Only a real change stamps AssuranceProfileLastModified with local DateTime.Now.
                // Reassigning the current value keeps the older timestamp.
                if (assuranceProfile != value)
                {
                    assuranceProfileLastModified = DateTime.Now;
                    assuranceProfile = value;
                }
            }
        }
        

        private string networkAddress = string.Empty;
        public string NetworkAddress
        {
            get { return networkAddress; }
            set { networkAddress = value; }
        }

        private int wiegandPortNumber = 0;
        public int WiegandPortNumber
        {
            get { return wiegandPortNumber; }
            set { wiegandPortNumber = value; }
        }

        private int comTimeout = 10;
        public int ComTimeout
        {
            get { return comTimeout; }
            set { comTimeout = value; }
        }

        private int defaultBaudRate = 9600;
        public int DefaultBaudRate
        {
            get { return defaultBaudRate; }
            set { defaultBaudRate = value; }
        }

        private int maxBaudRate = 57600;
        public int MaxBaudRate
        {
            get { return maxBaudRate; }
            set { maxBaudRate = value; }
        }

        private int dataBits = 8;
        public int DataBits
        {
            get { return dataBits; }
            set { dataBits = value; }
        }

        private int stopBits = 1;
        public int StopBits
        {
            get { return stopBits; }
            set { stopBits = value; }
        }

        private int accessDeniedTimeout = 1;
        public int AccessDeniedTimeout
        {
            get { return accessDeniedTimeout; }
            // Negative values become zero: -5 stores 0, while 4 stores 4.
            set { accessDeniedTimeout = Math.Max(value,0); }
        }

        /// <summary>
        /// Defaults to true. Together with pamLegacyCardDataPassThrough this backs the derived
        /// AuthenticationType.
        /// </summary>
        private bool useAssuranceProfiles = true;
        public bool UseAssuranceProfiles
        {
            get { return useAssuranceProfiles; }
            set { useAssuranceProfiles = value; }
        }

        /// <summary>
        /// Also the source of ID, so changing the port changes the reader's ID.
        /// </summary>
        private int rs485PortNumber = 0;
        public int RS485PortNumber
        {
            get { return rs485PortNumber; }
            set { rs485PortNumber = value; }
        }

        private int parity = 0;
        public int Parity
        {
            get { return parity; }
            set { parity = value; }
        }

        private bool pamEnableOSDP = false;
        public bool PamEnableOSDP
        {
            get { return pamEnableOSDP; }
            set { pamEnableOSDP = value; }
        }

        private bool pamDenyAccessInDegradedMode = false;
        public bool PamDenyAccessInDegradedMode
        {
            get { return pamDenyAccessInDegradedMode; }
            set { pamDenyAccessInDegradedMode = value; }
        }

        private bool pamLegacyCardDataPassThrough = false;
        public bool PamLegacyCardDataPassThrough
        {
            get { return pamLegacyCardDataPassThrough; }
            set { pamLegacyCardDataPassThrough = value; }

        }

        /// <summary>
        /// Computed from PamLegacyCardDataPassThrough and UseAssuranceProfiles on every read. No
        /// separate field holds it.
        /// </summary>
        public AuthenticationType AuthenticationType
        {
            get 
            {
                // Passthrough and profiles both on gives AssuranceProfileWithCardPassthrough, and
                // passthrough alone gives CardPassthroughOnly. With passthrough off the result is
                // AssuranceProfile whatever UseAssuranceProfiles holds, so the pair false/false
                // also reads as AssuranceProfile.
                if (PamLegacyCardDataPassThrough && UseAssuranceProfiles)
                    return AuthenticationType.AssuranceProfileWithCardPassthrough;
                else if (PamLegacyCardDataPassThrough)
                    return AuthenticationType.CardPassthroughOnly;
                else
                    return AuthenticationType.AssuranceProfile;
            }
            // Each value maps back onto the two flags. AssuranceProfile gives passthrough false
            // and profiles true, and CardPassthroughOnly gives passthrough true and profiles
            // false. AssuranceProfileWithCardPassthrough, or any other value, sets both true. For
            // the three named values, reading after writing returns the written value. Writing
            // AssuranceProfile to a reader whose flags are both false turns profiles on.
            set
            {
                PamLegacyCardDataPassThrough = value != AuthenticationType.AssuranceProfile;
                UseAssuranceProfiles = value != AuthenticationType.CardPassthroughOnly;
            }

        }



        /// <summary>
        /// Starts at the enum's zero value.
        /// </summary>
        private PamReaderModel pamReaderModel = 0;

        public PamReaderModel PamReaderModel
        {
            get { return pamReaderModel; }
            set { pamReaderModel = value; }
        }

        private long pamTriggerDuration = 3000;

        public long PamTriggerDuration
        {
            get { return pamTriggerDuration; }
            set { pamTriggerDuration = value; }
        }

       
        /// <summary>
        /// The four relay trigger flags below default to false and are independent of one another
        /// and of PamDenyAccessInDegradedMode.
        /// </summary>
        private bool pamTriggerValidCardRelay = false;

        public bool PamTriggerValidCardRelay
        {
            get { return pamTriggerValidCardRelay; }
            set { pamTriggerValidCardRelay = value; }
        }

        private bool pamTriggerValidCardRelayInDegradedMode = false;


        public bool PamTriggerValidCardRelayInDegradedMode
        {
            get { return pamTriggerValidCardRelayInDegradedMode; }
            set { pamTriggerValidCardRelayInDegradedMode = value; }
        }

        private bool pamTriggerInvalidCardRelay = false;

        public bool PamTriggerInvalidCardRelay
        {
            get { return pamTriggerInvalidCardRelay; }
            set { pamTriggerInvalidCardRelay = value; }
        }

        private bool pamTriggerInvalidCardRelayInDegradedMode = false;

        public bool PamTriggerInvalidCardRelayInDegradedMode
        {
            get { return pamTriggerInvalidCardRelayInDegradedMode; }
            set { pamTriggerInvalidCardRelayInDegradedMode = value; }
        }

        /// <summary>
        /// Unassigned, this holds default(DateTime), which is DateTime.MinValue, until
        /// AssuranceProfile first changes or a value is copied in.
        /// </summary>
        private DateTime assuranceProfileLastModified;
        public DateTime AssuranceProfileLastModified
        {
            get { return assuranceProfileLastModified; }
            // Writes the timestamp directly without touching AssuranceProfile, which is how the
            // copy constructor restores a source's time.
            set { assuranceProfileLastModified = value; }
        }

        private bool detectTamperState = true;
        public bool DetectTamperState
        {
            get { return detectTamperState; }
            set { detectTamperState = value; }
        }

        private bool ignoreCardReadsWhileInTamperState = false;
        public bool IgnoreCardReadsWhileInTamperState
        {
            get { return ignoreCardReadsWhileInTamperState; }
            set { ignoreCardReadsWhileInTamperState = value; }
        }

        private bool enabled = true;
        public bool Enabled
        {
            get { return enabled; }
            set { enabled = value; }
        }

    #region IEquatable implementation
        /// <summary>
        /// Leaves every setting at the initial value given on its field.
        /// </summary>
        public JavelinReader()
        {
        }

        /// <summary>
        /// Copies through the public setters rather than the fields, so AccessDeniedTimeout is
        /// clamped again and AssuranceProfile may record the current time.
        /// </summary>
        public JavelinReader(IJavelinReader other)
        {
            // A null source is ignored without throwing and yields a reader with default settings.
            if(other == null)
                return;
            
            AccessDeniedTimeout = other.AccessDeniedTimeout;
            // Because this goes through the setter, it records DateTime.Now whenever the source's
            // value differs from the current 8.
            AssuranceProfile = other.AssuranceProfile;
            // Sets both flags from the source's derived type. The flags are then assigned again
            // directly from the source further down, so the copy matches even a combination, such
            // as both false, that the derived type cannot represent.
            AuthenticationType = other.AuthenticationType;
            // Must follow AssuranceProfile. It overwrites the fresh timestamp with the source's
            // own time, so the copy keeps the original modification time; placed earlier, the copy
            // would carry the copy time whenever the profile differed from 8.
            AssuranceProfileLastModified = other.AssuranceProfileLastModified;
            ComTimeout = other.ComTimeout;
            DataBits = other.DataBits;
            DefaultBaudRate = other.DefaultBaudRate;
            Description = other.Description;
            DetectTamperState = other.DetectTamperState;
            Enabled = other.Enabled;
            IgnoreCardReadsWhileInTamperState = other.IgnoreCardReadsWhileInTamperState;
            MaxBaudRate = other.MaxBaudRate;
            NetworkAddress = other.NetworkAddress;
            PamDenyAccessInDegradedMode = other.PamDenyAccessInDegradedMode;
            PamEnableOSDP = other.PamEnableOSDP;
            PamLegacyCardDataPassThrough = other.PamLegacyCardDataPassThrough;
            PamReaderModel = other.PamReaderModel;
            PamTriggerDuration = other.PamTriggerDuration;
            PamTriggerValidCardRelay = other.PamTriggerValidCardRelay;
            PamTriggerValidCardRelayInDegradedMode = other.PamTriggerValidCardRelayInDegradedMode;
            PamTriggerInvalidCardRelay = other.PamTriggerInvalidCardRelay;
            PamTriggerInvalidCardRelayInDegradedMode = other.PamTriggerInvalidCardRelayInDegradedMode;
            Parity = other.Parity;
            RS485PortNumber = other.RS485PortNumber;
            StopBits = other.StopBits;
            WiegandPortNumber = other.WiegandPortNumber;
            UseAssuranceProfiles = other.UseAssuranceProfiles;
        }


        /// <summary>
        /// Compares the private fields pairwise. Strings go through static object.Equals, so two
        /// null descriptions count as equal. The null test uses the overloaded ==, which resolves
        /// to object.Equals and so returns true for a null argument without recursing.
        /// </summary>
        public bool Equals(JavelinReader other)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;
            return Equals(other.description, description) && Equals(other.networkAddress, networkAddress) && other.wiegandPortNumber == wiegandPortNumber && other.comTimeout == comTimeout && other.rs485PortNumber == rs485PortNumber && other.defaultBaudRate == defaultBaudRate && other.maxBaudRate == maxBaudRate && other.dataBits == dataBits && other.stopBits == stopBits && other.pamEnableOSDP.Equals(pamEnableOSDP) && other.pamDenyAccessInDegradedMode.Equals(pamDenyAccessInDegradedMode) && other.pamLegacyCardDataPassThrough.Equals(pamLegacyCardDataPassThrough) && other.pamReaderModel.Equals(pamReaderModel) && other.pamTriggerDuration.Equals(pamTriggerDuration) && other.pamTriggerValidCardRelay.Equals(pamTriggerValidCardRelay) && other.pamTriggerValidCardRelayInDegradedMode.Equals(pamTriggerValidCardRelayInDegradedMode) && other.pamTriggerInvalidCardRelay.Equals(pamTriggerInvalidCardRelay) && other.pamTriggerInvalidCardRelayInDegradedMode.Equals(pamTriggerInvalidCardRelayInDegradedMode) && other.parity == parity && other.accessDeniedTimeout == accessDeniedTimeout && other.useAssuranceProfiles.Equals(useAssuranceProfiles) && other.detectTamperState.Equals(detectTamperState) && other.ignoreCardReadsWhileInTamperState.Equals(ignoreCardReadsWhileInTamperState) && other.assuranceProfileLastModified.Equals(assuranceProfileLastModified) && other.Enabled.Equals(enabled);
        }

        /// <summary>
        /// Requires the exact runtime type, so an instance of a derived class never equals here. A
        /// matching object is passed on to the typed Equals.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != typeof (JavelinReader)) return false;
            return Equals((JavelinReader) obj);
        }

        /// <summary>
        /// Folds fields into one int. It starts from 5857*6781, then for each field multiplies by
        /// 6781 and XORs in that field's hash. An int field contributes its own value, so with port
        /// 2 that step is result*6781 ^ 2. Null strings contribute 0.
        /// </summary>
        public override int GetHashCode()
        {
            // unchecked lets each multiplication wrap on overflow instead of throwing when
            // overflow checking is on.
            unchecked
            {
                int result = (5857*6781) ^ (description != null ? description.GetHashCode() : 0);
                result = (result*6781) ^ assuranceProfile;
                result = (result*6781) ^ (networkAddress != null ? networkAddress.GetHashCode() : 0);
                result = (result*6781) ^ wiegandPortNumber;
                result = (result*6781) ^ comTimeout;
                result = (result*6781) ^ rs485PortNumber;
                result = (result*6781) ^ defaultBaudRate;
                result = (result*6781) ^ maxBaudRate;
                result = (result*6781) ^ dataBits;
                result = (result*6781) ^ stopBits;
                result = (result*6781) ^ parity;
                result = (result*6781) ^ pamEnableOSDP.GetHashCode();
                result = (result*6781) ^ pamDenyAccessInDegradedMode.GetHashCode();
                result = (result*6781) ^ pamLegacyCardDataPassThrough.GetHashCode();
                result = (result*6781) ^ pamReaderModel.GetHashCode();
                result = (result*6781) ^ pamTriggerDuration.GetHashCode();
                result = (result*6781) ^ pamTriggerValidCardRelay.GetHashCode();
                result = (result*6781) ^ pamTriggerValidCardRelayInDegradedMode.GetHashCode();
                result = (result*6781) ^ pamTriggerInvalidCardRelay.GetHashCode();
                result = (result*6781) ^ pamTriggerInvalidCardRelayInDegradedMode.GetHashCode();
                result = (result*6781) ^ accessDeniedTimeout;
                result = (result*6781) ^ useAssuranceProfiles.GetHashCode();
                result = (result*6781) ^ detectTamperState.GetHashCode();
                result = (result*6781) ^ ignoreCardReadsWhileInTamperState.GetHashCode();
                result = (result*6781) ^ assuranceProfileLastModified.GetHashCode();
                result = (result*6781) ^ enabled.GetHashCode();
                return result;
            }
        }

        /// <summary>
        /// Delegates to static object.Equals. Two nulls are equal and one null side gives false;
        /// otherwise the Equals(object) override decides.
        /// </summary>
        public static bool operator ==(JavelinReader left, JavelinReader right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(JavelinReader left, JavelinReader right)
        {
            return !Equals(left, right);
        }
    #endregion
    }
}
