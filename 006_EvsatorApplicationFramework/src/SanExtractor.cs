using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using log4net;
using Org.BouncyCastle.X509;

namespace Evsator.Application.Framework
{
    /// <summary>  Reads Subject Alternative Names from a certificate. 
    /// </summary>
    public class SanExtractor
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(SanExtractor));
        /// <summary>Parses the SAN names from the certificate.
        /// </summary>
        /// <param name="certificate">The certificate</param>
        /// <returns>Dictionary of names and values contained in the SAN field of the certificate
        /// </returns>
        public static Dictionary<string, string> SubjectAltNames(X509Certificate certificate)
        {
            // Callers always get a dictionary, never null. It is empty when there are no SAN
            // entries, and holds whatever was collected before an exception if reading fails.
            var sanNames = new Dictionary<string, string>();
            try
            { //Get the subject alternative names from the certificate. 
                ICollection sanItems = certificate.GetSubjectAlternativeNames();
                //If there are no SAN items, return the empty dictionary
                if (sanItems == null)
                {
                    return sanNames;
                }
                //The collection returned from X509Certificate is officially an ICollection, but in fact contains lists. 
                foreach (Object listItem in sanItems)
                {
                    // Entries that are not ArrayLists come back as null here and are skipped.
                    var list = listItem as ArrayList;
                    //Each list should have 2 elements, first being an index integer into the following table, and second being the value: 
                    //  OtherName [0]
                    //  Rfc822Name [1]
                    //  DnsName [2]
                    //  X400Address [3]
                    //  DirectoryName [4]
                    //  EdiPartyName [5]
                    //  UniformResourceIdentifier [6]
                    //  IPAddress [7]
                    //  RegisteredID [8]
                    if (list != null && list.Count == 2 && list[0] is int && list[1] is string)
                    {
                        // Only entries with an int tag and a string value get here; all others are
                        // ignored.
                        string keyName = "";
                        switch ((int)list[0])
                        {
                            case 0: keyName = "OtherName".ToUpper(); break;
                            case 1: keyName = "Rfc822Name".ToUpper(); break;
                            case 2: keyName = "DnsName".ToUpper(); break;
                            case 3: keyName = "X400Address".ToUpper(); break;
                            case 4: keyName = "DirectoryName".ToUpper(); break;
                            case 5: keyName = "EdiPartyName".ToUpper(); break;
                            case 6: keyName = "UniformResourceIdentifier".ToUpper(); break;
                            case 7: keyName = "IPAddress".ToUpper(); break;
                            case 8: keyName = "RegisteredID".ToUpper(); break;
                            // Every tag outside 0 to 8 shares this one key, so such values are
                            // merged together.
                            default: keyName = "UndefinedName".ToUpper(); break;
                        }
                        log.DebugFormat("Found SAN {0} with value {1}", keyName, list[1]);
                        string value = list[1].ToString();
                        // Repeated name types are joined with ", ". For example, DNS names "a" and
                        // "b" give DNSNAME = "a, b".
                        if (sanNames.ContainsKey(keyName))
                        {
                            var builder = new StringBuilder();
                            builder.Append(sanNames[keyName]).Append(", ").Append(value);
                            value = builder.ToString();
                        }
                        sanNames[keyName] = value;
                    }
                }
            }
            catch (Exception e)
            {
                // Only the message is logged; the partly filled dictionary is still returned.
                log.ErrorFormat("Error reading subject alternative names: {0}", e.Message);
            }
            return sanNames;
        }

        /// <summary>Gets the FASCN from the certificate.
        /// </summary>
        /// <param name="certificate">The certificate</param>
        /// <returns>byte[] of the FASCN (null if it can't be found)</returns>
        public static byte[] GetFASCN(X509Certificate certificate)
        {
            return GetCardID(certificate, true);
        }

        /// <summary>Gets the UUID from the certificate.
        /// </summary>
        /// <param name="certificate">The certificate</param>
        /// <returns>byte[] of the UUID (null if it can't be found)</returns>
        public static byte[] GetUUID(X509Certificate certificate)
        {
            return GetCardID(certificate, false);
        }

        /// <summary>
        /// Gets the CARD-ID from the certificate.
        /// </summary>
        /// <param name="certificate">The certificate</param>
        /// <returns>byte[] of the CARD-ID (null if it can't be found)</returns>
        public static byte[] GetCardID(X509Certificate certificate)
        {
            // The FASC-N is preferred; the UUID is looked up only when no FASC-N is found.
            byte[] cardId = GetCardID(certificate, true);
            if (cardId == null)
                cardId = GetCardID(certificate, false);
            return cardId;
        }

        /// <summary>Gets a card id from the certificate.
        /// </summary>
        /// <param name="certificate">The certificate</param>
        /// <param name="fascn">true to get the FASC-N, false to get the UUID</param>
        private static byte[] GetCardID(X509Certificate certificate, bool fascn)
        {
            byte[] cardId = null;
            try
            {
                // If this returns null, the foreach throws. The catch below logs it and the method
                // returns null.
                var sans = certificate.GetSubjectAlternativeNames();
                // Each element is cast to ArrayList, so any other element type throws and ends the
                // search with null.
                foreach (ArrayList san in sans)
                {
                    if (san != null && san.Count > 1)
                    {
                        string val = san[1].ToString();
                        string str = "";
                        if (val.IndexOf(", [0]#") > -1 && fascn)
                        {
                            // The +6 skips the six characters of ", [0]#", and the last character
                            // of the value is dropped. For example, "x, [0]#0A1B]" gives "0A1B".
                            int pos = val.IndexOf(", [0]#") + 6;
                            str = val.Substring(pos, val.Length - pos - 1);
                        }
                        else if (val.StartsWith("urn:uuid:") && !fascn)
                        {
                            str = val.Replace("urn:uuid:", "");
                        }
                        if (!String.IsNullOrEmpty(str))
                        {
                            log.DebugFormat("Card ID from certificate: {0}", str);
                            //Remove any dashes
                            str = str.Replace("-", "");
                            using (var ms = new MemoryStream())
                            {
                                // Each pair of hex digits becomes one byte, so "0A1B" gives {
                                // 0x0A, 0x1B }. An odd length or a non-hex character throws, and
                                // the catch makes the result null.
                                for (int i = 0; i < str.Length; i += 2)
                                {
                                    ms.WriteByte(Byte.Parse(str.Substring(i, 2), NumberStyles.HexNumber));
                                }
                                cardId = ms.ToArray();
                                // The first matching entry wins; later entries are not examined.
                                break; // we found it - no need to look further
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Error getting card ID: {0}", ex.Message);
            }
            return cardId;
        }
    }
}
