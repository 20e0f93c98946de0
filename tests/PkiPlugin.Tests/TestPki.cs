using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using Evsator.Application.Framework;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Extension;
using SysStore = System.Security.Cryptography.X509Certificates;

namespace PkiPlugin.Tests
{
    /// <summary>A root CA made for the tests, its card certificates and CRLs.</summary>
    public class TestPki : IDisposable
    {
        public const string PivAuthPolicy = "2.16.840.1.101.3.2.1.3.13";
        private static readonly SecureRandom Random = new SecureRandom();
        private int _serial = 100;

        public AsymmetricCipherKeyPair RootKey = NewKey();
        public X509Certificate Root;

        public TestPki(string name)
        {
            Root = Issue(new X509Name("CN=" + name), RootKey.Public, new X509Name("CN=" + name), RootKey, DateTime.UtcNow.AddDays(-10), DateTime.UtcNow.AddYears(5), true, null);
        }

        public static AsymmetricCipherKeyPair NewKey()
        {
            var generator = new RsaKeyPairGenerator();
            generator.Init(new KeyGenerationParameters(Random, 1024));
            return generator.GenerateKeyPair();
        }

        public X509Certificate CardCert(DateTime notAfter, string policy = PivAuthPolicy, AsymmetricCipherKeyPair key = null)
        {
            return Issue(new X509Name("CN=Card " + _serial), (key ?? NewKey()).Public, Root.SubjectDN, RootKey, DateTime.UtcNow.AddDays(-5), notAfter, false, policy);
        }

        private X509Certificate Issue(X509Name subject, AsymmetricKeyParameter publicKey, X509Name issuer, AsymmetricCipherKeyPair issuerKey,
                                      DateTime notBefore, DateTime notAfter, bool ca, string policy)
        {
            var generator = new X509V3CertificateGenerator();
            generator.SetSerialNumber(BigInteger.ValueOf(_serial++));
            generator.SetSubjectDN(subject);
            generator.SetIssuerDN(issuer);
            generator.SetNotBefore(notBefore);
            generator.SetNotAfter(notAfter);
            generator.SetPublicKey(publicKey);
            generator.AddExtension(X509Extensions.SubjectKeyIdentifier, false, new SubjectKeyIdentifierStructure(publicKey));
            generator.AddExtension(X509Extensions.AuthorityKeyIdentifier, false, new AuthorityKeyIdentifierStructure(issuerKey.Public));
            generator.AddExtension(X509Extensions.BasicConstraints, true, new BasicConstraints(ca));
            generator.AddExtension(X509Extensions.KeyUsage, true, new KeyUsage(ca ? KeyUsage.KeyCertSign | KeyUsage.CrlSign : KeyUsage.DigitalSignature));
            if (policy != null)
                generator.AddExtension(X509Extensions.CertificatePolicies, false, new DerSequence(new PolicyInformation(new DerObjectIdentifier(policy))));
            return generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", issuerKey.Private));
        }

        public X509Crl Crl(params X509Certificate[] revoked)
        {
            var generator = new X509V2CrlGenerator();
            generator.SetIssuerDN(Root.SubjectDN);
            generator.SetThisUpdate(DateTime.UtcNow.AddHours(-1));
            generator.SetNextUpdate(DateTime.UtcNow.AddDays(7).Date);
            foreach (var cert in revoked)
                generator.AddCrlEntry(cert.SerialNumber, DateTime.UtcNow.AddHours(-1), CrlReason.KeyCompromise);
            return generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", RootKey.Private));
        }

        /// <summary>Puts the root in the current user's trusted roots, as an administrator would.</summary>
        public void Trust()
        {
            var store = new SysStore.X509Store(SysStore.StoreName.Root, SysStore.StoreLocation.CurrentUser);
            store.Open(SysStore.OpenFlags.ReadWrite);
            store.Add(new SysStore.X509Certificate2(Root.GetEncoded()));
            store.Close();
        }

        public void Dispose()
        {
            foreach (var location in new[] { SysStore.StoreLocation.CurrentUser, SysStore.StoreLocation.LocalMachine })
                foreach (var name in new[] { SysStore.StoreName.Root, SysStore.StoreName.AuthRoot, SysStore.StoreName.CertificateAuthority })
                {
                    var store = new SysStore.X509Store(name, location);
                    try
                    {
                        store.Open(SysStore.OpenFlags.ReadWrite);
                        store.Remove(new SysStore.X509Certificate2(Root.GetEncoded()));
                    }
                    catch (Exception)
                    {
                    }
                    store.Close();
                }
        }
    }

    /// <summary>The settings store the host hands the plug-in, kept in memory.</summary>
    public class MemorySerializer : IConfigurationSerializer
    {
        private readonly Dictionary<string, object> _items = new Dictionary<string, object>();
        public T Get<T>(string name) { object value; return _items.TryGetValue(name, out value) ? (T)value : default(T); }
        public void Set(string name, object element) { _items[name] = element; }
        public string[] Names { get { return new List<string>(_items.Keys).ToArray(); } }
        public void Remove(string name) { _items.Remove(name); }
        public void Clear() { _items.Clear(); }
    }

    /// <summary>A small HTTP server on 127.0.0.1 that answers each request with the given function.</summary>
    public class LocalHttpServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        public readonly string Url;

        public LocalHttpServer(Func<HttpListenerRequest, byte[]> answer)
        {
            var port = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
            port.Start();
            Url = "http://127.0.0.1:" + ((IPEndPoint)port.LocalEndpoint).Port + "/";
            port.Stop();
            _listener.Prefixes.Add(Url);
            _listener.Start();
            new Thread(() =>
            {
                while (_listener.IsListening)
                {
                    try
                    {
                        var context = _listener.GetContext();
                        var body = answer(context.Request);
                        if (body == null)
                            context.Response.StatusCode = 404;
                        else
                            context.Response.OutputStream.Write(body, 0, body.Length);
                        context.Response.Close();
                    }
                    catch (Exception)
                    {
                    }
                }
            }) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _listener.Close();
        }
    }
}
