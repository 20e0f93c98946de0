/*
 * Holds one assurance profile: flags saying which verification steps to run (CHUID, PIN,
 * fingerprint template and match, PKI and secure-messaging authentication, CCL check, certificate
 * validation), plus an ID, a name and read-only and visible flags. Profiles can be built from all
 * flags at once, copied from any IAssuranceProfile or cloned, and compare by value over every
 * field, while hashing uses only the ID. FactorCount and IsPkiEnabled summarise the flags, and
 * IsSupportedByPamReaderModel rejects combinations a given reader model cannot run.
 */
using System;
using System.Reflection;

namespace Evsator.Application.Framework
{
   [Obfuscation]
   public class AssuranceProfile : IAssuranceProfile, ICloneable, IEquatable<IAssuranceProfile>
   {
      private int id;
      private bool isReadonly;
      private string name;
      private bool performFingerprintMatch;
      private bool performPkiAuth;
      private bool performPkiCak;
      private bool performSecureMessagingAuth;
      private bool performCCLCheck;
      private bool pinToPacs;
      private bool requireTwic;
      private bool useSecureMessagingCAKFallback;
      private bool validateCardAuthCert;
      private bool validateChuidSigCert;
      private bool validateFingerprintTemplateSigCert;
      private bool validatePivAuthCert;
      private bool validateSecureMessagingSigCert;
      private bool verifyChuid;
      private bool verifyFingerprintTemplate;
      private bool verifyPin;
      private bool visible;

      /// <summary>
      /// Defaults to true, unlike every other flag; the parameterless constructor and a copy from
      /// null keep this default.
      /// </summary>
      private bool requireRegisteredCard = true;

      /// <summary>
      /// Gets the factor count based on the specified profile.
      /// </summary>
      public int FactorCount
      {
         // Counts distinct kinds of factor: PIN, fingerprint match, and one PKI-type check where
         // CAK, PKI auth and secure messaging together count once. Example: PIN plus CAK plus PKI
         // auth gives 2, and adding fingerprint match gives 3, the highest possible value.
         get
         {
            var count = 0;
            if (VerifyPin) count++;
            if (PerformFingerprintMatch) count++;
            if (PerformPkiCak || PerformPkiAuth || PerformSecureMessagingAuth) count++;
            return count;
         }
      }

      public AssuranceProfile()
      {
      }

      /// <summary>
      /// Copies every property from other through the setters; a null source leaves the defaults of
      /// the parameterless constructor, including RequireRegisteredCard set to true.
      /// </summary>
      public AssuranceProfile(IAssuranceProfile other)
      {
         if (other == null)
         {
            return;
         }

         ID = other.ID;
         IsReadonly = other.IsReadonly;
         Name = other.Name;
         PerformFingerprintMatch = other.PerformFingerprintMatch;
         PerformPkiAuth = other.PerformPkiAuth;
         PerformPkiCak = other.PerformPkiCak;
         PerformSecureMessagingAuth = other.PerformSecureMessagingAuth;
         PerformCCLCheck = other.PerformCCLCheck;
         PinToPacs = other.PinToPacs;
         RequireRegisteredCard = other.RequireRegisteredCard;
         RequireTwic = other.RequireTwic;
         UseSecureMessagingCAKFallback = other.UseSecureMessagingCAKFallback;
         ValidateCardAuthCert = other.ValidateCardAuthCert;
         ValidateChuidSigCert = other.ValidateChuidSigCert;
         ValidateFingerprintTemplateSigCert = other.ValidateFingerprintTemplateSigCert;
         ValidatePivAuthCert = other.ValidatePivAuthCert;
         ValidateSecureMessagingSigCert = other.ValidateSecureMessagingSigCert;
         VerifyChuid = other.VerifyChuid;
         VerifyFingerprintTemplate = other.VerifyFingerprintTemplate;
         VerifyPin = other.VerifyPin;
         Visible = other.Visible;
      }

      /// <summary>
      /// Sets all 21 fields from positional arguments; the parameter order differs from the field
      /// order, and with this many adjacent bool parameters a swapped argument still compiles, so
      /// callers must follow the order listed here.
      /// </summary>
      public AssuranceProfile(int id, string name, bool verifyChuid, bool verifyPin, 
         bool verifyFingerprintTemplate, bool performPkiCak, bool performPkiAuth, 
         bool performFingerprintMatch, bool performCCLCheck, bool validateChuidSigCert, 
         bool validateCardAuthCert, bool validatePivAuthCert, bool validateFingerprintTemplateSigCert, 
         bool requireRegisteredCard, bool requireTwic, bool pinToPacs, bool isReadonly, bool visible,
         bool performSecureMessagingAuth, bool useSecureMessagingCAKFallback, bool validateSecureMessagingSigCert)
      {
         this.id = id;
         this.name = name;
         this.verifyChuid = verifyChuid;
         this.verifyPin = verifyPin;
         this.verifyFingerprintTemplate = verifyFingerprintTemplate;
         this.performPkiCak = performPkiCak;
         this.performPkiAuth = performPkiAuth;
         this.performFingerprintMatch = performFingerprintMatch;
         this.performSecureMessagingAuth = performSecureMessagingAuth;
         this.performCCLCheck = performCCLCheck;
         this.useSecureMessagingCAKFallback = useSecureMessagingCAKFallback;
         this.validateChuidSigCert = validateChuidSigCert;
         this.validateCardAuthCert = validateCardAuthCert;
         this.validatePivAuthCert = validatePivAuthCert;
         this.validateFingerprintTemplateSigCert = validateFingerprintTemplateSigCert;
         this.validateSecureMessagingSigCert = validateSecureMessagingSigCert;
         this.requireRegisteredCard = requireRegisteredCard;
         this.requireTwic = requireTwic;
         this.pinToPacs = pinToPacs;
         this.isReadonly = isReadonly;
         this.visible = visible;
      }

      /// <summary>
      /// Gets a value indicating whether this instance is PKI enabled.
      /// </summary>
      public bool IsPkiEnabled
      {
         // True when any PKI-based step runs; unlike FactorCount, CHUID verification also counts
         // here.
         get { return (performPkiAuth|| performPkiCak || performSecureMessagingAuth || verifyChuid); }
      }

      /// <summary>
      /// Returns false when the profile asks for a step the reader model cannot run. The first
      /// group of models rejects PKI auth and fingerprint match, the second group rejects only
      /// fingerprint match, and any model not listed accepts every profile. The profile with ID 11
      /// passes for every model.
      /// </summary>
      public bool IsSupportedByPamReaderModel(PamReaderModel model)
      {
         switch (model)
         {
            case PamReaderModel.VeridtGuardDog:
            case PamReaderModel.VeridtStealthLite:
            case PamReaderModel.IdentivUTrustTSReader:
            case PamReaderModel.IdentivUTrustTSReaderPinToPacs:
            case PamReaderModel.VeridtStealth:
            case PamReaderModel.VeridtStealthDualLite:
            case PamReaderModel.HIDpivCLASSCakReader:
               if (id != 11 && performPkiAuth) return false;
               if (id != 11 && performFingerprintMatch) return false;
               break;
            case PamReaderModel.VeridtStealthDual:
            case PamReaderModel.IdentivUTrustTSReaderContactPin:
            case PamReaderModel.ScmPat1241:
            case PamReaderModel.HIDpivCLASSPkiPlusPinReader:
               if (id != 11 && performFingerprintMatch) return false;
               break;
         }
         return true;
      }

      #region IEquatable<AssuranceProfile> Members

      /// <summary>
      /// Compares every field, including ID, name and the read-only and visible flags, so two
      /// profiles with identical checks but different names are not equal; the static object.Equals
      /// calls box each value and compare names as strings by value.
      /// </summary>
      public bool Equals(IAssuranceProfile other)
      {
         if (other == null) return false;
         if (ReferenceEquals(this, other)) return true;

         if (!Equals(other.ID, id)) return false;
         if (!Equals(other.IsReadonly, isReadonly)) return false;
         if (!Equals(other.Name, name)) return false;
         if (!Equals(other.PerformFingerprintMatch, performFingerprintMatch)) return false;
         if (!Equals(other.PerformPkiAuth, performPkiAuth)) return false;
         if (!Equals(other.PerformPkiCak, performPkiCak)) return false;
         if (!Equals(other.PerformSecureMessagingAuth, performSecureMessagingAuth)) return false;
         if (!Equals(other.PerformCCLCheck, performCCLCheck)) return false;
         if (!Equals(other.PinToPacs, pinToPacs)) return false;
         if (!Equals(other.RequireRegisteredCard, requireRegisteredCard)) return false;
         if (!Equals(other.RequireTwic, requireTwic)) return false;
         if (!Equals(other.UseSecureMessagingCAKFallback, useSecureMessagingCAKFallback)) return false;
         if (!Equals(other.ValidateCardAuthCert, validateCardAuthCert)) return false;
         if (!Equals(other.ValidateChuidSigCert, validateChuidSigCert)) return false;
         if (!Equals(other.ValidateFingerprintTemplateSigCert, validateFingerprintTemplateSigCert)) return false;
         if (!Equals(other.ValidatePivAuthCert, validatePivAuthCert)) return false;
         if (!Equals(other.ValidateSecureMessagingSigCert, validateSecureMessagingSigCert)) return false;
         if (!Equals(other.VerifyChuid, verifyChuid)) return false;
         if (!Equals(other.VerifyFingerprintTemplate, verifyFingerprintTemplate)) return false;
         if (!Equals(other.VerifyPin, verifyPin)) return false;
         if (!Equals(other.Visible, visible)) return false;
         
         return true;
      }

      #endregion

      /// <summary>
      /// Requires the exact runtime type AssuranceProfile, so a subclass instance never equals
      /// through this overload; the cast then selects the field-by-field IAssuranceProfile
      /// overload.
      /// </summary>
      public override bool Equals(object obj)
      {
         if (obj == null) return false;
         if (ReferenceEquals(this, obj)) return true;
         if (obj.GetType() != typeof (AssuranceProfile)) return false;
         return Equals((AssuranceProfile) obj);
      }

      /// <summary>
      /// Uses only the ID, which stays consistent with Equals because equal profiles share an ID.
      /// For ID 3 the result is 2777809 + 3 = 2777812; unchecked lets large IDs wrap instead of
      /// throwing.
      /// </summary>
      public override int GetHashCode()
      {
         unchecked
         {
            int hashcode = 6997*397;
            return hashcode + id.GetHashCode();
         }
      }

      #region ICloneable Members

      /// <summary>
      /// Returns a separate object through the copy constructor, so later changes to either one do
      /// not affect the other.
      /// </summary>
      public object Clone()
      {
         return new AssuranceProfile(this);
      }

      #endregion

      public static bool operator ==(AssuranceProfile left, AssuranceProfile right)
      {
         // Routes through static object.Equals, so two nulls compare equal and a null against a
         // profile compares unequal without throwing.
         return Equals(left, right);
      }

      public static bool operator !=(AssuranceProfile left, AssuranceProfile right)
      {
         return !Equals(left, right);
      }

      /// <summary>
      /// ID feeds both equality and GetHashCode, so changing it while the profile is a key in a
      /// hash set or dictionary makes it unreachable there.
      /// </summary>
      public int ID
      {
         get { return id; }
         set { id = value; }
      }

      public bool IsReadonly
      {
         get { return isReadonly; }
         set { isReadonly = value; }
      }

      public string Name
      {
         get { return name; }
         set { name = value; }
      }

      public bool PerformFingerprintMatch
      {
         get { return performFingerprintMatch; }
         set { performFingerprintMatch = value; }
      }

      public bool PerformPkiAuth
      {
         get { return performPkiAuth; }
         set { performPkiAuth = value; }
      }

      public bool PerformPkiCak
      {
         get { return performPkiCak; }
         set { performPkiCak = value; }
      }

      public bool PerformSecureMessagingAuth
      {
         get { return performSecureMessagingAuth; }
         set { performSecureMessagingAuth = value; }
      }

      public bool PerformCCLCheck
      {
         get { return performCCLCheck; }
         set { performCCLCheck = value; }
      }

      public bool PinToPacs
      {
         get { return pinToPacs; }
         set { pinToPacs = value; }
      }

      public bool RequireRegisteredCard
      {
         get { return requireRegisteredCard; }
         set { requireRegisteredCard = value; }
      }

      public bool RequireTwic
      {
         get { return requireTwic; }
         set { requireTwic = value; }
      }

      public bool UseSecureMessagingCAKFallback
      {
         get { return useSecureMessagingCAKFallback; }
         set { useSecureMessagingCAKFallback = value; }
      }

      public bool ValidateCardAuthCert
      {
         get { return validateCardAuthCert; }
         set { validateCardAuthCert = value; }
      }

      public bool ValidateChuidSigCert
      {
         get { return validateChuidSigCert; }
         set { validateChuidSigCert = value; }
      }

      public bool ValidateFingerprintTemplateSigCert
      {
         get { return validateFingerprintTemplateSigCert; }
         set { validateFingerprintTemplateSigCert = value; }
      }

      public bool ValidatePivAuthCert
      {
         get { return validatePivAuthCert; }
         set { validatePivAuthCert = value; }
      }

      public bool ValidateSecureMessagingSigCert
      {
         get { return validateSecureMessagingSigCert; }
         set { validateSecureMessagingSigCert = value; }
      }

      public bool VerifyChuid
      {
         get { return verifyChuid; }
         set { verifyChuid = value; }
      }

      public bool VerifyFingerprintTemplate
      {
         get { return verifyFingerprintTemplate; }
         set { verifyFingerprintTemplate = value; }
      }

      public bool VerifyPin
      {
         get { return verifyPin; }
         set { verifyPin = value; }
      }

      public bool Visible
      {
         get { return visible; }
         set { visible = value; }
      }
   }
}
