// Stand-in for the COM certificate checker "PSGCorestreet.Cert" (CheckCert). It answers from a local status file:
// the file named by env PSGCORESTREET_STATUS_FILE, else PSGCorestreet.status.txt beside this DLL, one revoked
// serial number or SHA-1 thumbprint (hex) a line. With no file the status is unknown and reported as an error.
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;

namespace PSGCorestreet
{
    public class Cert
    {
        public void CheckCert(object cert, ref object certName, ref object msg, ref object msgType, ref object error)
        {
            certName = ""; msg = ""; msgType = ""; error = "";
            X509Certificate2 x509;
            try { x509 = new X509Certificate2((byte[])cert); }
            catch (Exception ex) { error = "cannot read certificate: " + ex.Message; return; }
            certName = x509.Subject;

            string file = Environment.GetEnvironmentVariable("PSGCORESTREET_STATUS_FILE");
            if (string.IsNullOrEmpty(file))
                file = Path.Combine(Path.GetDirectoryName(new Uri(typeof(Cert).Assembly.CodeBase).LocalPath), "PSGCorestreet.status.txt");
            if (!File.Exists(file))
            {
                msgType = "error";
                msg = "certificate status unknown: no status file '" + file + "'";
                return;
            }
            var revoked = File.ReadAllLines(file).Select(l => l.Trim().Replace(" ", "").ToUpperInvariant());
            if (revoked.Contains(x509.SerialNumber.ToUpperInvariant()) || revoked.Contains(x509.Thumbprint.ToUpperInvariant()))
            {
                msgType = "invalid"; msg = "certificate is revoked";
            }
            else if (DateTime.Now < x509.NotBefore || DateTime.Now > x509.NotAfter)
            {
                msgType = "invalid"; msg = "certificate is outside its validity period";
            }
            else
            {
                msgType = "valid"; msg = "certificate is not revoked";
            }
        }
    }
}
