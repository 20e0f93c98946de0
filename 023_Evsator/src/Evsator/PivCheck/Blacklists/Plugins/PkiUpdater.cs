/*
 * Keeps a local set of PKI files up to date: it seeds configuration XML, reads URL groups from it,
 * downloads certificates and CRLs over HTTP or LDAP, unpacks bundles, converts CRLs to QCRL
 * databases and imports certificates and CRLs into the local machine certificate stores. Every
 * fetched or derived file is written to the temp folder first and then passed to InstallFile.
 * InstallFile replaces the destination only when the content differs, and gives the new file a
 * fresh write time. ConvertCrls uses that write time to skip CRLs whose QCRL is already newer.
 * ImportCerts returns root issuer names, and ImportCrls uses them to pick a store, so ImportCerts
 * must run first. Progress goes to the log and to the ProgressUpdate event.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.XPath;
using Com.Evsator.PivCheck.Crl.SQLite;
using Ionic.Zip;
using log4net;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.X509;
using System.DirectoryServices.Protocols;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    /// <summary>
    /// One named list of download URLs read from a urlgroup element by LoadGroups.
    /// </summary>
    public class UrlGroup
    {
        public string ListName;
        /// <summary>
        /// Comma-separated extensions, matched by DownloadUrls against the end of each lowercased
        /// temp file name; the first entry is also the fallback extension appended to names that
        /// match none.
        /// </summary>
        public string ValidExtensions;
        public List<UrlDefinition> Urls;
        public bool IsChecked;
    }

    /// <summary>
    /// One URL to fetch, plus a suffix that DownloadUrls puts before the file extension so that
    /// files from different URLs with the same name stay apart.
    /// </summary>
    public class UrlDefinition
    {
        public string Url = "";
        public string FileNameSuffix = "";
    }

    public class PkiUpdater
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(PkiUpdater));

        //calls to PKI Plugin
        public event ProgressUpdateDelegate ProgressUpdate;
        /// <summary>
        /// Receives a rough completion percentage and a message that usually ends in a newline.
        /// </summary>
        public delegate void ProgressUpdateDelegate(int percent, string msg);

        /// <summary>
        /// Copies each factory default XML file into the config folder, but only when no file of
        /// that name is there yet, so edited configuration files are never overwritten. The
        /// attributes are reset to Normal, which clears a read-only flag carried over from the
        /// factory copy.
        /// </summary>
        public void InitializeXmlFile()
        {
            const string configurationFolder = "config";
            string topLevelDir = Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath);
            string configurationPath = Path.Combine(topLevelDir, configurationFolder);
            string factoryPath = Path.Combine(configurationPath, "factory");

            if (Directory.Exists(configurationPath) && Directory.Exists(factoryPath))
            {
                string[] xmlFiles = Directory.GetFiles(factoryPath, "*.xml");

                foreach (string xmlFile in xmlFiles)
                {
                    string currentConfigFile = Path.Combine(configurationPath, Path.GetFileName(xmlFile) ?? "");

                    if (!File.Exists(currentConfigFile))
                    {
                        File.Copy(xmlFile, currentConfigFile, false);
                        File.SetAttributes(currentConfigFile, FileAttributes.Normal);
                    }
                }
            }
        }

        /// <summary>
        /// Parses the config file into groups keyed by their name attribute. Two groups with the
        /// same name make Dictionary.Add throw, so the whole load fails rather than one group
        /// replacing the other.
        /// </summary>
        public Dictionary<string, UrlGroup> LoadGroups(string configFile)
        {
            var groupDic = new Dictionary<string, UrlGroup>();

            var orgDoc = new XPathDocument(configFile);
            XPathNavigator navigator = orgDoc.CreateNavigator();
            if (navigator.NameTable != null)
            {
                var mgr = new XmlNamespaceManager(navigator.NameTable);
                XPathNodeIterator iterator = navigator.Select("/cpvtool/urlgroup");

                while (iterator.MoveNext())
                {
                    var group = new UrlGroup();
                    group.ListName = iterator.Current.GetAttribute("name", mgr.DefaultNamespace);
                    group.ValidExtensions = iterator.Current.GetAttribute("exts", mgr.DefaultNamespace);

                    XPathNavigator childIterator = iterator.Current.Clone();
                    var urls = new List<UrlDefinition>();

                    //go to the first child (url nodes)
                    if (childIterator.MoveToFirstChild())
                    {
                        // Every child node of the group becomes a UrlDefinition, and its text
                        // value is used as the URL.
                        do
                        {
                            var thisUrl = new UrlDefinition();
                            thisUrl.Url = childIterator.Value;
                            // A url element without an append attribute gets an empty suffix.
                            thisUrl.FileNameSuffix = childIterator.GetAttribute("append", mgr.DefaultNamespace) ?? "";
                            urls.Add(thisUrl);
                        } while (childIterator.MoveToNext());
                    }

                    group.Urls = urls;

                    groupDic.Add(group.ListName, group);
                }
            }
            return groupDic;
        }

        /// <summary>
        /// Writes the update to the debug log and then raises ProgressUpdate if anyone has
        /// subscribed.
        /// </summary>
        private void FireProgressUpdate(int percent, string msg)
        {
            log.DebugFormat("PKI updater progress update.  Percent: {0}, msg: {1}", percent, msg.Trim());

            if (ProgressUpdate != null)
            {
                ProgressUpdate(percent, msg);
            }
        }

        /// <summary>
        /// Same as the other overload, but always reports 0 percent for messages that have no
        /// position in a sequence.
        /// </summary>
        private void FireProgressUpdate(string msg)
        {
            log.DebugFormat("PKI updater progress update.  msg: {0}", msg.Trim());

            if (ProgressUpdate != null)
            {
                ProgressUpdate(0, msg);
            }
        }

        private static string ApplicationDirectory
        {
            // The assembly CodeBase is a file URI, so it is turned into a local path before the
            // folder is taken.
            get { return Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath); }
        }

        public static string ConfigurationDirectory
        {
            get
            {
                const string configurationFolder = "config";
                return Path.Combine(ApplicationDirectory, configurationFolder);
            }
        }

        /// <summary>
        /// Marker file in the config folder; ConvertCrls does nothing unless this file exists.
        /// </summary>
        public static string ConvertCrlsFile
        {
            get { return Path.Combine(ConfigurationDirectory, "BuildQCRLs"); }
        }

        /// <summary>
        /// Builds or refreshes a .qcrl SQLite file beside each .crl in crlFolder, calling back into
        /// SQLiteCrlStorage for progress inside each CRL.
        /// </summary>
        public void ConvertCrls(string crlFolder, SQLiteCrlStorage.ProgressCallback callback)
        {
            if (Directory.Exists(crlFolder) && File.Exists(ConvertCrlsFile))
            {
                string[] crlFiles = Directory.GetFiles(crlFolder, "*.crl");
                int currentFileNum = 0;

                foreach (string crlFile in crlFiles)
                {
                    currentFileNum++;

                    // compare when each file was last modified and only reconvert the qcrl if the crl changed
                    string qcrlFile = Path.ChangeExtension(crlFile, ".qcrl");

                    var crlinfo = new FileInfo(crlFile);
                    var qcrlInfo = new FileInfo(qcrlFile);

                    // A .qcrl that is the same age as the .crl or newer is up to date, so the file
                    // is skipped. A missing .qcrl reports a very early write time, so its CRL is
                    // always converted. InstallFile keeps the old timestamp on unchanged
                    // downloads, which is what makes this skip work.
                    if (crlinfo.LastWriteTime <= qcrlInfo.LastWriteTime)
                    {
                        continue;
                    }

                    string fileName = Path.GetFileName(crlFile);
                    log.DebugFormat("Converting {0}...", fileName);

                    // Write to temp folder then copy.  This is to avoid the race condition of SQLite
                    // attempting to create an empty database in these situations:
                    // 1. vCheck has the DB opened
                    // 2. PKI Updater deletes the DB (e.g., deletes QCRLs folder)
                    // 3. PKI Updater copies existing DB for partial rebuild
                    // reads opens the DB file and initializes the database (zero byte file)
                    // 4. Conversion process
                    string tmpQcrlFile = qcrlFile.Replace(crlFolder, Path.GetTempPath());
                    // Leftover temp data would otherwise be merged into the new database.
                    if (File.Exists(tmpQcrlFile))
                    {
                        File.Delete(tmpQcrlFile);
                    }

                    // An existing QCRL is copied so that AddCrl updates a copy, and the live
                    // database is only swapped at the end.
                    if (File.Exists(qcrlFile))
                    {
                        File.Copy(qcrlFile, tmpQcrlFile);
                    }

                    using (Stream crlstream = File.OpenRead(crlFile))
                    {
                        // Every CRL in the file is added to the same temp database.
                        var crldb = new SQLiteCrlStorage(crlFolder);
                        var parser = new X509CrlParser();
                        var crls = parser.ReadCrls(crlstream);

                        foreach (X509Crl crl in crls)
                        {
                            // already exists or had no CRL URL => we expect duplicate constraint
                            // violations or exceptions
                            try
                            {
                                // A failure on one CRL is logged and the loop moves on to the next
                                // CRL in the file.
                                crldb.AddCrl(new FileInfo(tmpQcrlFile), crl, callback);
                            }
                            catch (Exception ex)
                            {
                                log.Debug("Couldn't convert CRL " + fileName + " to QCRL format: " + ex.Message);
                            }
                        }
                    }

                    // The temp database exists only if a copy was made or AddCrl created it.
                    // InstallFile skips its ASN.1 check for .qcrl names and replaces the live QCRL
                    // only if the bytes differ.
                    if (File.Exists(tmpQcrlFile))
                    {
                        InstallFile(tmpQcrlFile, qcrlFile);
                    }

                    log.DebugFormat("{0} conversion complete.", fileName);

                    // Percent of files handled, skipped ones included in the count but not
                    // reported. With 3 files, the second gives 2/3*100 = 66.67, reported as 66.
                    var progressPercent = (currentFileNum / (float)crlFiles.Length) * 100;
                    FireProgressUpdate((int)(progressPercent), string.Format("Processed {0} ({1} of {2})" + Environment.NewLine, fileName, currentFileNum, crlFiles.Length));
                }
            }
        }

        /// <summary>
        /// Fetches each URL in order and sorts the results: CRLs and zip contents go to crlFolder,
        /// certificates and bundles go to certFolder. Failures are reported per URL and do not stop
        /// the loop.
        /// </summary>
        public void DownloadUrls(ICollection<UrlDefinition> urls, string validExtensions, string certFolder, string crlFolder)
        {
            Directory.CreateDirectory(certFolder);
            Directory.CreateDirectory(crlFolder);

            float completed = 0;

            foreach (UrlDefinition def in urls)
            {
                completed++;

                // The URL is unescaped before use, so entries may be stored percent-encoded.
                string currentUrl = Uri.UnescapeDataString(def.Url);

                if (string.IsNullOrEmpty(currentUrl))
                {
                    continue;
                }

                // use minimal parsing of the url to get the file name part
                var currentUri = new Uri(currentUrl);
                string currentFile = string.IsNullOrEmpty(currentUri.Query) ? currentUri.LocalPath.Replace('/', '_').Replace(' ', '_').Substring(1) : currentUri.Query.Replace('/', '_').Replace('?', '_').Replace(' ', '_').Substring(1);

                // no file downloaded will have a space inside the filename...
                if (Path.HasExtension(currentFile))
                {
                    // The suffix goes before the extension, so "crls_CA1.crl" with suffix "_b"
                    // becomes "crls_CA1_b.crl".
                    currentFile = Path.GetFileNameWithoutExtension(currentFile) + def.FileNameSuffix + Path.GetExtension(currentFile);
                }
                else
                {
                    currentFile = currentFile + def.FileNameSuffix;
                }

                string tempFileName = Path.GetTempPath() + "\\" + currentFile;
                // With exts ".cer,.p7b", a name ending in neither gets ".cer" appended, while a
                // ".cac" name is renamed to ".p7b" instead.
                string[] validExtA = validExtensions.Split(',');
                bool validExt = false;

                foreach (string extension in validExtA)
                {
                    if (tempFileName.ToLower().EndsWith(extension))
                    {
                        validExt = true;
                        break;
                    }
                }

                if (!validExt)
                {
                    if (tempFileName.ToLower().EndsWith(".cac"))
                    {
                        tempFileName = tempFileName.Replace(".cac", ".p7b");
                    }
                    else
                    {
                        tempFileName = tempFileName + validExtA[0];
                    }
                }

                // microsoft creates cer files for importing user certificates by default
                if (tempFileName.ToLower().EndsWith(".crt"))
                {
                    tempFileName = tempFileName.Replace(".crt", ".cer");
                }

                // LDAP URLs are read directly from the directory, and the attribute values found
                // there are saved as files.
                if (currentUrl.StartsWith("ldap://"))
                {
                    // Ldap support
                    try
                    {
                        string[] u;
                        // The URL is lowercased, so the base DN and the file names built from it
                        // are lowercase too.
                        string fullurl = currentUrl.ToLower();

                        // At DoD, crosscertificatepair contains all the information we
                        // need to build the certification path. DoD does not store non-self-issued certificates
                        // within the cACertificate attribute in the DoD Root CA certificates.
                        // And the Entrust CA certificates (as of 3/18/2008) only contain useful info in the
                        // cACertificate attribute. We will check for both and process them.  Note
                        // that doing this adds some redundancy, but that the FPKI ValidateFPKI utility
                        // adds this same redundancy as well.

                        if (fullurl.Contains("cacertificate;binary,crosscertificatepair;binary"))
                        {
                            // A URL that asks for both attributes is turned into two URLs that
                            // each ask for one, and each is searched on its own.
                            var splitUrls = new[]
                                       {
                                           fullurl.Replace("cacertificate;binary,crosscertificatepair;binary", "crosscertificatepair;binary"),
                                           fullurl.Replace("cacertificate;binary,crosscertificatepair;binary", "cacertificate;binary")
                                       };
                            u = splitUrls;
                        }
                        else
                        {
                            u = new[] { fullurl };
                        }

                        foreach (string url in u)
                        {
                            // Everything after the first '?' is taken as the single attribute to
                            // request.
                            int quest = url.IndexOf("?");
                            string attrList = url.Substring(quest + 1);

                            string ldapServer = url.Substring(currentUrl.IndexOf("://") + 3);
                            ldapServer = ldapServer.Substring(0, ldapServer.IndexOf("/"));

                            // The base DN runs from the last '/' to the '?'. A URL without '?'
                            // makes Substring throw, and the outer catch reports it.
                            string base_dn = url.Substring(url.LastIndexOf("/", StringComparison.Ordinal) + 1);
                            base_dn = base_dn.Substring(0, base_dn.IndexOf("?"));

                            // Connects on the standard LDAP port 389 with anonymous bind.
                            using (var connection = new LdapConnection(new LdapDirectoryIdentifier(ldapServer, 389)))
                            {
                                connection.AuthType = AuthType.Anonymous;

                                string[] attr = { attrList };

                                // The object initializer runs after the constructor, so the search
                                // actually uses the organization/pkiCA filter, not
                                // "(objectClass=*)".
                                var req = new SearchRequest(base_dn, "(objectClass=*)", SearchScope.Subtree, attr)
                                          {
                                              DistinguishedName = base_dn, 
                                              Filter = "(|(objectClass=organization)(objectClass=pkiCA))", 
                                              Scope = SearchScope.Subtree, 
                                              SizeLimit = int.MaxValue
                                          };

                                DirectoryResponse res = connection.SendRequest(req);

                                if (res != null)
                                {
                                    // Each returned entry may hold several attributes, and each
                                    // attribute may hold several values.
                                    SearchResultEntryCollection searchResultEntryCollection = ((SearchResponse)res).Entries;

                                    for (int entry = 0; entry < searchResultEntryCollection.Count; entry++)
                                    {
                                        IDictionaryEnumerator enmr = searchResultEntryCollection[entry].Attributes.GetEnumerator();

                                        while (enmr.MoveNext())
                                        {
                                            DirectoryAttribute a = (DirectoryAttribute)enmr.Value;

                                            for (int i = 0; i < a.Count; i++)
                                            {
                                                // Attribute names are matched by substring, so names
                                                // with options such as ";binary" still match below.
                                                string filename = enmr.Key.ToString().ToLower();
                                                var val = a[i] as byte[];

                                                if (val != null)
                                                {
                                                    // File names come from the base DN with commas and
                                                    // spaces replaced. Value i of cACertificate under
                                                    // "cn=ca,o=x" becomes "cn=ca_o=x_00.cer" (plus the
                                                    // suffix) for i = 0.
                                                    string tmpfilename = Path.GetTempPath() + "\\" + base_dn.Replace(',', '_').Replace(' ', '_');

                                                    // Plain CA certificates are saved as .cer, cross
                                                    // certificate pairs as .p7x for ExpandBundles to
                                                    // unpack, and CRLs as .crl in the CRL folder.
                                                    if (filename.IndexOf("cacertificate") >= 0)
                                                    {
                                                        tmpfilename = tmpfilename + "_" + string.Format("{0:D2}", i) + def.FileNameSuffix + ".cer";
                                                        File.WriteAllBytes(tmpfilename, val);
                                                        InstallFile(tmpfilename, tmpfilename.Replace(Path.GetTempPath(), certFolder));
                                                    }
                                                    else if (filename.IndexOf("crosscertificatepair") >= 0)
                                                    {
                                                        tmpfilename = tmpfilename + "_xcert_" + string.Format("{0:D2}", i) + def.FileNameSuffix + ".p7x";
                                                        File.WriteAllBytes(tmpfilename, val);
                                                        InstallFile(tmpfilename, tmpfilename.Replace(Path.GetTempPath(), certFolder));
                                                    }
                                                    else if (filename.IndexOf("certificaterevocationlist") >= 0)
                                                    {
                                                        tmpfilename = tmpfilename + "_" + string.Format("{0:D2}", i) + def.FileNameSuffix + ".crl";
                                                        File.WriteAllBytes(tmpfilename, val);
                                                        InstallFile(tmpfilename, tmpfilename.Replace(Path.GetTempPath(), crlFolder));
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }

                                //report something back.
                                FireProgressUpdate((int)(100 / u.Length * (completed / urls.Count)), url + Environment.NewLine);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        //Oh well.
                        FireProgressUpdate((int)(100f * (completed / urls.Count)), currentUrl + ": " + ex.Message + Environment.NewLine);
                    }
                }
                else
                {
                    // HTTP and other WebClient schemes are downloaded to the temp name and then
                    // routed by extension.
                    try
                    {
                        using (var wc = new WebClient())
                        {
                            wc.DownloadFile(currentUrl, tempFileName);

                            if (tempFileName.ToLower().EndsWith(".zip"))
                            {
                                using (var zip = new ZipFile(tempFileName))
                                {
                                    foreach (ZipEntry entry in zip)
                                    {
                                        // Each zip entry is extracted only if its resolved path
                                        // stays inside crlFolder, so names like "../x.crl" are
                                        // skipped and logged.
                                        if (!IsWithinFolder(crlFolder, entry.FileName))
                                        {
                                            log.ErrorFormat("Skipping archive entry outside the CRL folder ({0}): {1}", Path.GetFileName(tempFileName), entry.FileName);
                                            continue;
                                        }

                                        entry.Extract(crlFolder);
                                    }
                                }
                                // Zip contents are extracted directly without InstallFile, so only
                                // the archive itself is removed from temp.
                                File.Delete(tempFileName);
                            }
                            else if (tempFileName.ToLower().EndsWith(".crl"))
                            {
                                // Any other extension, including bundles, goes to the certificate
                                // folder.
                                InstallFile(tempFileName, tempFileName.Replace(Path.GetTempPath(), crlFolder));
                            }
                            else
                            {
                                InstallFile(tempFileName, tempFileName.Replace(Path.GetTempPath(), certFolder));
                            }

                            // Percent of URLs processed so far. With 4 URLs, the third reports 75.
                            FireProgressUpdate((int)(100f * (completed / urls.Count)), currentUrl + Environment.NewLine);
                        }
                    }
                    catch (Exception ex)
                    {
                        log.Debug("Error downloading " + tempFileName + ":" + ex.Message);

                        FireProgressUpdate((int)(100f * (completed / urls.Count)), currentUrl + ": " + ex.Message + Environment.NewLine);
                    }
                }
            }
        }

        /// <summary>
        /// The trailing separator on the base keeps a sibling such as "crls2" from passing a prefix
        /// test against "crls". Both paths are fully resolved first, so ".." segments are accounted
        /// for, and the comparison ignores case.
        /// </summary>
        private static bool IsWithinFolder(string folder, string entryName)
        {
            string baseFull = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string target = Path.GetFullPath(Path.Combine(baseFull, entryName));
            return target.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Moves a temp file into place when its content is new, and deletes it otherwise. Files
        /// that do not parse as ASN.1 are deleted without touching the destination, except .qcrl
        /// files, which skip that check.
        /// </summary>
        private static void InstallFile(string current, string destination)
        {
            byte[] tempBytes = File.ReadAllBytes(current);
            byte[] destBytes = File.Exists(destination) ? File.ReadAllBytes(destination) : null;
            bool sameFile;

            // qcrl files are BC AsnObjects that are not able to be parsed by asn1.ReadObject()             
            if (!current.EndsWith(".qcrl"))
            {
                try
                {
                    var asn1 = new Asn1StreamParser(tempBytes);

                    // Only the first ASN.1 object is read, so this checks how the file starts, not
                    // the whole file.
                    if (asn1.ReadObject() == null)
                    {
                        throw new Exception("non ASN.1 data");
                    }
                }
                catch (Exception ex)
                {
                    log.ErrorFormat("Invalid file ({0}): {1}", Path.GetFileName(current), ex.Message);
                    File.Delete(current);
                    return;
                }
            }

            // The flag ends up true when there is no destination or when the destination differs
            // in length or in any byte; only then is the destination replaced.
            sameFile = destBytes == null;

            if (destBytes != null)
            {
                if (tempBytes.Length == destBytes.Length)
                {
                    for (int i = 0; i < tempBytes.Length; i++)
                    {
                        if (tempBytes[i] != destBytes[i])
                        {
                            sameFile = true;
                            break;
                        }
                    }
                }
                else
                {
                    sameFile = true;
                }
            }

            if (sameFile)
            {
                if (File.Exists(destination))
                {
                    File.Delete(destination);
                }

                File.Move(current, destination);
                // The fresh write time marks the file as changed, and ConvertCrls relies on it for
                // CRLs.
                File.SetLastWriteTime(destination, DateTime.Now);
                return;
            }

            // The content is identical, so the temp copy is dropped and the destination keeps its
            // old write time.
            File.Delete(current);
        }

        /// <summary>
        /// Unpacks every .p7b, .p7c and .p7x file in the folder into separate .cer files beside it,
        /// named "&lt;bundle&gt;_xcert_NN.cer" with NN counting from 00 per bundle. The bundle
        /// files themselves are left in place.
        /// </summary>
        public void ExpandBundles(string folder)
        {
            string[] files = Directory.GetFiles(folder);

            foreach (string file in files)
            {
                string ext = Path.GetExtension(file.ToLower());
                if (ext == ".p7b" || ext == ".p7c" || ext == ".p7x")
                {
                    X509Certificate2Collection certs;
                    var sc = new SignedCms();

                    byte[] contents = File.ReadAllBytes(file);
                    try
                    {
                        // PKCS#7 bundles decode through SignedCms; data that is not PKCS#7 throws
                        // CryptographicException and is then tried as a certificate pair.
                        sc.Decode(contents);
                        certs = sc.Certificates;
                    }
                    catch (CryptographicException)
                    {
                        // Decoding a p7x file from DoD will ALWAYS throw this,
                        // even on builtin Windows cross cert files (which this p7x
                        // seems based on)
                        X509CertificatePair crosscert;
                        try
                        {
                            crosscert = new X509CertPairParser().ReadCertPair(contents);
                            certs = new X509Certificate2Collection();
                            var cert2 = new X509Certificate2();
                            // Either half of a pair may be missing, so a pair yields zero, one or
                            // two certificates.
                            if (crosscert.Forward != null)
                            {
                                cert2.Import(crosscert.Forward.GetEncoded());
                                certs.Add(cert2);
                            }
                            if (crosscert.Reverse != null)
                            {
                                cert2 = new X509Certificate2();
                                cert2.Import(crosscert.Reverse.GetEncoded());
                                certs.Add(cert2);
                            }
                        }
                        catch (Exception ex)
                        {
                            // A file that is neither PKCS#7 nor a cross certificate pair is
                            // reported and skipped.
                            FireProgressUpdate(file + ": " + ex.Message + Environment.NewLine);
                            continue;
                        }
                    }

                    int cIndex = 0;
                    FireProgressUpdate("Expanding " + Path.GetFileName(file)+Environment.NewLine);

                    X509Certificate2Enumerator certEnum = certs.GetEnumerator();
                    while(certEnum.MoveNext())
                    {
                        byte[] certdata = certEnum.Current.Export(X509ContentType.Cert);
                        string filename = Path.GetFileNameWithoutExtension(file) + "_xcert_" + string.Format("{0:D2}", cIndex++) + ".cer";
                        string newfile = Path.Combine(Path.GetDirectoryName(file), filename);
                        // Each certificate passes through temp and InstallFile, so re-expanding an
                        // unchanged bundle leaves existing .cer files and their timestamps alone.
                        string tempfile = Path.Combine(Path.GetTempPath(),filename);
                        File.WriteAllBytes(tempfile, certdata);
                        InstallFile(tempfile, newfile);
                        FireProgressUpdate("  adding " + Path.GetFileName(newfile) + " to file list" + Environment.NewLine);
                    }
                }
            }
        }

        // Returns list of root cert issuer DNs
        public ArrayList ImportCerts(string folder)
        {
            // Expanding first makes the certificates taken out of bundles part of the .cer scan
            // below.
            ExpandBundles(folder);

            X509Store store = null;
            X509Store root = null;
            var rootList = new ArrayList();

            FireProgressUpdate("Starting certificate import" + Environment.NewLine);

            try
            {
                // Both local machine stores are opened read-write and must already exist. Any
                // failure here ends the import through the outer catch, and the finally block
                // closes whichever store did open.
                root = new X509Store(StoreName.AuthRoot, StoreLocation.LocalMachine);
                FireProgressUpdate("Opening Third Part Root CA store: " + root.Name + Environment.NewLine);
                root.Open(OpenFlags.ReadWrite | OpenFlags.OpenExistingOnly);

                store = new X509Store(StoreName.CertificateAuthority, StoreLocation.LocalMachine);
                FireProgressUpdate("Opening Intermediate CA store: " + store.Name + Environment.NewLine);
                store.Open(OpenFlags.ReadWrite | OpenFlags.OpenExistingOnly);

                foreach (string certfile in Directory.GetFiles(folder, "*.cer"))
                {
                    X509Certificate2 cert = null;
                    try
                    {
                        cert = new X509Certificate2(certfile);
                        // A certificate whose issuer equals its subject (ignoring case) is treated
                        // as a root and goes to the third-party root store; all others go to the
                        // intermediate store.
                        if (string.Equals(cert.Issuer, cert.Subject, StringComparison.OrdinalIgnoreCase))
                        {
                            FireProgressUpdate("Importing " + cert.Subject + " to Third Party Root CAs " + Environment.NewLine);
                            root.Add(cert);
                            // Whitespace around commas is removed so that ImportCrls can compare
                            // by string: "CN=Root, O=X" is stored as "CN=Root,O=X".
                            rootList.Add(string.Join(",", Regex.Split(cert.Issuer, @"\s*,\s*")));
                        }
                        else
                        {
                            FireProgressUpdate("Importing " + cert.Subject + " to intermediate CAs " + Environment.NewLine);
                            store.Add(cert);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A null certificate means the file itself could not be read; otherwise
                        // the failure came from the store.
                        if (cert == null)
                        {
                            FireProgressUpdate("Could not read " + certfile + " as an X.509 certificate" + Environment.NewLine);
                        }
                        else
                        {
                            FireProgressUpdate("Error importing " + cert.Subject + ": " + ex.Message + Environment.NewLine);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                FireProgressUpdate("Error starting certificate import: " + ex.Message + Environment.NewLine);
            }
            finally
            {
                if (store != null)
                {
                    FireProgressUpdate("Closing Intermediate CA store: " + store.Name + Environment.NewLine);
                    store.Close();
                }

                if (root != null)
                {
                    FireProgressUpdate("Closing Third Part Root CA store: " + root.Name + Environment.NewLine);
                    root.Close();
                }
            }
            FireProgressUpdate("Finished certificate import" + Environment.NewLine);
            return rootList;
        }

        /// <summary>
        /// Values passed to CryptUIWizImport through the source-info structure and its flags.
        /// </summary>
        internal const int CRYPTUI_WIZ_IMPORT_SUBJECT_FILE = 1;
        internal const int CRYPT_EXPORTABLE = 1;
        internal const int CRYPT_USER_PROTECTED = 2;

        /// <summary>
        /// Sequential Unicode layout that matches the structure CryptUIWizImport reads; dwSize must
        /// be set to its marshaled size.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        internal struct CRYPTUI_WIZ_IMPORT_SRC_INFO
        {
            internal int dwSize;
            internal int dwSubjectChoice;
            [MarshalAs(UnmanagedType.LPWStr)]
            internal string pwszFileName;
            internal int dwFlags;
            [MarshalAs(UnmanagedType.LPWStr)]
            internal string pwszPassword;
        }
        [DllImport("CRYPT32.DLL", SetLastError = true, CharSet = CharSet.Auto)]
        internal static extern bool CertCloseStore(IntPtr hCertStore, int dwFlags);
        [DllImport("CRYPT32.DLL", SetLastError = true, CharSet = CharSet.Auto)]
        internal static extern IntPtr CertOpenStore(int storeProvider, int encodingType, IntPtr hcryptProv, int dwFlags, string pvPara);
        private const int CERT_STORE_PROV_SYSTEM = 10;
        /// <summary>
        /// Flag that makes CertOpenStore open the named system store of the local machine.
        /// </summary>
        private const int CERT_SYSTEM_STORE_LOCAL_MACHINE = 131072;

        private const int CERT_CLOSE_STORE_CHECK_FLAG = 2;
        private const int CERT_CLOSE_STORE_FORCE_FLAG = 1;

        internal const int CRYPTUI_WIZ_NO_UI = 1;
        internal const int CRYPTUI_WIZ_ALLOW_CRL = 262144;

        //imports file into either Third-Party Root CAs or Intermediate CAs 
        [DllImport("CryptUI.dll", SetLastError = true, CharSet = CharSet.Auto)]
        internal static extern bool CryptUIWizImport(int dwFlags, IntPtr hwndParent, IntPtr pwszWizardTitle, ref CRYPTUI_WIZ_IMPORT_SRC_INFO pImportSrc, IntPtr hDestCertStore);

        /// <summary>
        /// Imports each .crl in the folder into the system store that matches its issuer. rootCerts
        /// should be the list returned by ImportCerts.
        /// </summary>
        public void ImportCrls(string folder, IList rootCerts)
        {
            var crls = new List<string>();
            foreach (string crlfile in Directory.GetFiles(folder))
            {
                if (Path.GetExtension(crlfile.ToLower()) == ".crl")
                    crls.Add(crlfile);
            }

            try
            {
                // The same structure is reused for every CRL, and only the file name changes on
                // each pass.
                var parms = new CRYPTUI_WIZ_IMPORT_SRC_INFO
                {
                    dwSize = Marshal.SizeOf(typeof(CRYPTUI_WIZ_IMPORT_SRC_INFO)),
                    dwSubjectChoice = CRYPTUI_WIZ_IMPORT_SUBJECT_FILE,
                    pwszPassword = null,
                    dwFlags = CRYPT_EXPORTABLE | CRYPT_USER_PROTECTED
                };

                foreach (string crl in crls)
                {
                    parms.pwszFileName = crl;
                    var cp = new X509CrlParser();
                    var bytes = File.ReadAllBytes(crl);
                    string[] issuer;
                    try
                    {
                        // The issuer DN is split on commas and reversed into the order used by
                        // ImportCerts, so "C=US,O=X,CN=Root" becomes "CN=Root,O=X,C=US".
                        issuer = cp.ReadCrl(bytes).IssuerDN.ToString().Split(',');
                    }
                    catch (Exception ex)
                    {
                        FireProgressUpdate("Could not read " + crl + " as a CRL: " + ex.Message + Environment.NewLine);
                        // An unreadable CRL is reported and skipped, and the other files are still
                        // imported.
                        continue;
                    }
                    Array.Reverse(issuer);
                    string issuerString = string.Join(",", issuer);

                    // A CRL whose issuer is a root imported earlier goes to the third-party root
                    // store ("AuthRoot"); all others go to the intermediate store ("CA").
                    string storeString = rootCerts.IndexOf(issuerString) >= 0 ? "AuthRoot" : "CA";

                    // The store is opened through the native API because CryptUIWizImport needs a
                    // native store handle.
                    IntPtr hCertStore = CertOpenStore(CERT_STORE_PROV_SYSTEM, 0, IntPtr.Zero, CERT_SYSTEM_STORE_LOCAL_MACHINE, storeString);

                    // Do the actual CRL import
                    if (!CryptUIWizImport(CRYPTUI_WIZ_NO_UI, IntPtr.Zero, IntPtr.Zero, ref parms, hCertStore))
                    {
                        // The Win32 error code is read right after the failed call, before
                        // CertCloseStore can overwrite it.
                        FireProgressUpdate(string.Format("CryptUiWizImport error {0} importing {1}", Marshal.GetLastWin32Error(), crl) + Environment.NewLine);

                        CertCloseStore(hCertStore, 0);
                    }
                    else
                    {
                        CertCloseStore(hCertStore, 0);
                        FireProgressUpdate("Imported CRL file " + Path.GetFileName(crl) + string.Format(" to {0}", storeString) + Environment.NewLine);
                    }
                }
            }
            catch (Exception ex)
            {
                FireProgressUpdate("Certificate store (CRL): " + ex.Message + Environment.NewLine);
            }
        }
    }
}
