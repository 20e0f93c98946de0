/*
 * Maps certificate and last-check statuses between enums and the one-letter codes stored in the
 * database, and hashes certificate bytes into the lowercase hex key that CDb queries match on.
 * GetSha256Hash feeds each CDb lookup and update. ValidateVelocityCert combines
 * CDb.GetVelocityCertStatus with IsCertStatusDbValue to turn the stored code back into an
 * enCertStatus.
 */
using global::System;
using global::System.Collections.Generic;
using global::System.Linq;
using global::System.Text;
using global::System.Threading.Tasks;

using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Security.Cryptography;

namespace VelocityCertCheck
{
	public class CertCheck
	{

		/// <summary>
		/// Aliases share the value of the member they name, so GetCertStatusDbValue(Valid) or
		/// (cstValid) returns 'A' just as Active does.
		/// </summary>
		public enum enCertStatus
		{
			UNDEFINED,
			Active,
			Revoked,
			Expired,
			NotYetValid,
			UnknownPath,
			CouldNotBeDetermined,
			Inactive,
			// Names the callers use (010, 014, 024).
			Valid = Active,
			cstValid = Active,
			EnrollListener_ValidEnrollmentCert = Active,
			eCertStatusUnknown = UNDEFINED,
			Skipped = CouldNotBeDetermined
		}

		public enum enLastCheckStatus
		{
			UNDEFINED,
			GoodCheck,
			CertCheckError,
			Unknown,
			// Names the callers use (010, 014, 024).
			Valid = GoodCheck,
			lcsCurrent = GoodCheck,
			eLastCheckStatus_OK = GoodCheck,
			Fail = CertCheckError,
			Incomplete = Unknown
		}

		/// <summary>
		/// Each status except UNDEFINED has its own letter, and IsCertStatusDbValue turns each of
		/// those letters back into the same member; UNDEFINED, or any integer outside the enum,
		/// gives an empty string.
		/// </summary>
		public static string GetCertStatusDbValue(CertCheck.enCertStatus eStatus)
		{
			CertCheck.enCertStatus enCertStatus = eStatus;
			CertCheck.enCertStatus enCertStatus2 = enCertStatus;
			string result;
			if (enCertStatus2 != CertCheck.enCertStatus.Active)
			{
				if (enCertStatus2 != CertCheck.enCertStatus.CouldNotBeDetermined)
				{
					if (enCertStatus2 != CertCheck.enCertStatus.Expired)
					{
						if (enCertStatus2 != CertCheck.enCertStatus.NotYetValid)
						{
							if (enCertStatus2 != CertCheck.enCertStatus.Revoked)
							{
								if (enCertStatus2 != CertCheck.enCertStatus.UnknownPath)
								{
									if (enCertStatus2 != CertCheck.enCertStatus.Inactive)
									{
										result = "";
									}
									else
									{
										result = "I";
									}
								}
								else
								{
									result = "U";
								}
							}
							else
							{
								result = "R";
							}
						}
						else
						{
							result = "N";
						}
					}
					else
					{
						result = "E";
					}
				}
				else
				{
					result = "O";
				}
			}
			else
			{
				result = "A";
			}
			return result;
		}

		public static bool IsCertStatusDbValue(string strValue, ref CertCheck.enCertStatus eStatus)
		{
			// Uppercasing first lets lower-case codes match, e.g. 'r' yields Revoked; any other
			// text, including empty, sets UNDEFINED and returns false.
			strValue = Strings.UCase(strValue);
			string value = strValue;
			bool result;
			switch (value)
			{
				case "A":
					eStatus = CertCheck.enCertStatus.Active;
					result = true;
					break;
				case "O":
					eStatus = CertCheck.enCertStatus.CouldNotBeDetermined;
					result = true;
					break;
				case "E":
					eStatus = CertCheck.enCertStatus.Expired;
					result = true;
					break;
				case "N":
					eStatus = CertCheck.enCertStatus.NotYetValid;
					result = true;
					break;
				case "R":
					eStatus = CertCheck.enCertStatus.Revoked;
					result = true;
					break;
				case "U":
					eStatus = CertCheck.enCertStatus.UnknownPath;
					result = true;
					break;
				case "I":
					eStatus = CertCheck.enCertStatus.Inactive;
					result = true;
					break;
				default:
					eStatus = CertCheck.enCertStatus.UNDEFINED;
					result = false;
					break;
			}
			return result;
		}

		/// <summary>
		/// Its codes overlap with the certificate-status ones ('E' is CertCheckError here but
		/// Expired there, 'U' is Unknown here but UnknownPath there), so the two mappings must not
		/// be mixed. UNDEFINED maps to an empty string.
		/// </summary>
		public static string GetLastCheckStatusDbValue(CertCheck.enLastCheckStatus eStatus)
		{
			CertCheck.enLastCheckStatus enLastCheckStatus = eStatus;
			CertCheck.enLastCheckStatus enLastCheckStatus2 = enLastCheckStatus;
			string result;
			if (enLastCheckStatus2 != CertCheck.enLastCheckStatus.CertCheckError)
			{
				if (enLastCheckStatus2 != CertCheck.enLastCheckStatus.GoodCheck)
				{
					if (enLastCheckStatus2 != CertCheck.enLastCheckStatus.Unknown)
					{
						result = "";
					}
					else
					{
						result = "U";
					}
				}
				else
				{
					result = "G";
				}
			}
			else
			{
				result = "E";
			}
			return result;
		}

		/// <summary>
		/// Returns true both when the certificate is found with a recognised status and when it is
		/// not found at all, in which case eStatus stays UNDEFINED. When found with a blank or
		/// unknown code it returns false but leaves fCertFound, the host id and the names as the
		/// lookup set them.
		/// </summary>
		public static bool ValidateVelocityCert(CDb objDb, byte[] bCert, ref bool fCertFound, ref CertCheck.enCertStatus eStatus, ref long lngHostUserId, ref string strFirstName, ref string strLastName, ref string strError)
		{
			strError = "";
			fCertFound = false;
			eStatus = CertCheck.enCertStatus.UNDEFINED;
			lngHostUserId = -1L;
			strFirstName = "";
			strLastName = "";
			bool result;
			if (objDb == null)
			{
				strError = "Db data is null";
				result = false;
			}
			else
			{
				string strCertStatus = "";
				string strCertType = "";
				if (!objDb.GetVelocityCertStatus(bCert, ref fCertFound, ref lngHostUserId, ref strFirstName, ref strLastName, ref strCertStatus, ref strError, ref strCertType))
				{
					strError = "GetVelocityCertStatus failed: " + strError;
					result = false;
				}
				else if (fCertFound && !CertCheck.IsCertStatusDbValue(strCertStatus, ref eStatus))
				{
					if (Operators.CompareString(strCertStatus, "", false) == 0)
					{
						strError = "Cert status has not been set";
						result = false;
					}
					else
					{
						strError = "Unrecognized cert status value '" + strCertStatus + "'";
						result = false;
					}
				}
				else
				{
					result = true;
				}
			}
			return result;
		}

		public static bool GetSha256Hash(byte[] bCert, ref string strHash, ref string strError)
		{
			strError = "";
			strHash = "";
			bool result;
			if (bCert == null)
			{
				strError = "cert data is NULL";
				result = false;
			}
			else
			{
				// Hashing the raw certificate bytes yields 32 bytes, which GetHexString turns into
				// 64 hex characters, the width of the SHA256 column VerifyCertHashFields creates.
				SHA256Cng sha256 = new SHA256Cng();
				byte[] bHash;
				try
				{
					bHash = sha256.ComputeHash(bCert);
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					Exception innerEx = ex;
					strError = "ComputeHash exception: " + innerEx.Message;
					result = false;
					ProjectData.ClearProjectError();
					return result;
				}
				strHash = CertCheck.GetHexString(bHash);
				if (Operators.CompareString(strHash, "", false) == 0)
				{
					strError = "hash string is blank";
					result = false;
				}
				else
				{
					result = true;
				}
			}
			return result;
		}

		/// <summary>
		/// Writes each byte as two lowercase hex digits, padding single-digit output, e.g. 0x0A
		/// gives 'a' then '0a'; a null or empty array gives an empty string.
		/// </summary>
		public static string GetHexString(byte[] bData)
		{
			checked
			{
				StringBuilder strHash = new StringBuilder();
				if (bData != null)
				{
					int i = 0;
					int num = bData.Length - 1;
					for (; ; )
					{
						int num2 = i;
						int num3 = num;
						if (num2 > num3)
						{
							break;
						}
						string strHex = Convert.ToString(bData[i], 16);
						if (Strings.Len(strHex) == 1)
						{
							strHex = "0" + strHex;
						}
						strHash.Append(strHex);
						i++;
					}
				}
				return strHash.ToString();
			}
		}
	}
}
