// Stand-in for the PAM SOAP services (SecurityModuleManagerService and CredentialManagerService)
// that 020_PamSdk calls: a small SOAP 1.1 server on 127.0.0.1 that answers importSecurityModule,
// performProcess (ACTIVATE, DEACTIVATE, DERIVEALIASES), getSecurityModule and findCredentials from
// the modules and credentials it keeps in memory. Errors come back as SOAP faults.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;

namespace PamServicesStandIn
{
    public sealed class PamServer : IDisposable
    {
        public const string SmoNs = "http://smo.iasp.service.actividentity.com";
        public const string CredNs = "http://credential.iasp.service.actividentity.com";
        const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";

        public sealed class Module
        {
            public string Id, ProfileId, ComponentType, State = "INACTIVE";
            public List<KeyValuePair<string, string>> PlatformIds = new List<KeyValuePair<string, string>>();
        }

        public sealed class Credential
        {
            public string Id, Description, ParentSecurityModule, State = "INACTIVE";
        }

        sealed class Fault : Exception
        {
            public Fault(string name, string message) : base(name + ": " + message) { }
        }

        readonly HttpListener listener = new HttpListener();
        readonly object sync = new object();
        public readonly List<Module> Modules = new List<Module>();
        public readonly List<Credential> Credentials = new List<Credential>();
        int nextModule = 1, nextCredential = 1;
        Thread thread;

        public PamServer(int port) { listener.Prefixes.Add("http://127.0.0.1:" + port + "/"); }

        public void Start()
        {
            listener.Start();
            thread = new Thread(Serve) { IsBackground = true, Name = "PamServer" };
            thread.Start();
        }

        public void Dispose()
        {
            try { listener.Stop(); listener.Close(); } catch (ObjectDisposedException) { }
        }

        void Serve()
        {
            while (true)
            {
                HttpListenerContext context;
                try { context = listener.GetContext(); }
                catch (Exception) { return; }
                try { Answer(context); }
                catch (Exception) { try { context.Response.Abort(); } catch (Exception) { } }
            }
        }

        void Answer(HttpListenerContext context)
        {
            string body = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd();
            int status = 200;
            string reply;
            try
            {
                var doc = new XmlDocument();
                doc.LoadXml(body);
                var ns = new XmlNamespaceManager(doc.NameTable);
                ns.AddNamespace("s", SoapNs);
                var request = doc.SelectSingleNode("/s:Envelope/s:Body/*", ns) as XmlElement;
                if (request == null) throw new Fault("Client", "no SOAP 1.1 body");
                lock (sync) reply = Dispatch(request);
            }
            catch (Exception e)
            {
                status = 500;
                reply = "<s:Fault><faultcode>s:Server</faultcode><faultstring xml:lang=\"en\">" + Esc(e.Message) + "</faultstring></s:Fault>";
            }
            byte[] bytes = Encoding.UTF8.GetBytes("<s:Envelope xmlns:s=\"" + SoapNs + "\"><s:Body>" + reply + "</s:Body></s:Envelope>");
            context.Response.StatusCode = status;
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        string Dispatch(XmlElement request)
        {
            string op = request.LocalName, ns = request.NamespaceURI;
            if (ns == SmoNs && op == "importSecurityModule") return Wrap(ns, op, ImportSecurityModule(Child(request, "securityModule")));
            if (ns == SmoNs && op == "performProcess") { PerformProcess(FindModule(request), Text(request, "process")); return Wrap(ns, op, ""); }
            if (ns == SmoNs && op == "getSecurityModule") return Wrap(ns, op, SecurityModuleXml(FindModule(request)));
            if (ns == CredNs && op == "findCredentials") return Wrap(ns, op, FindCredentials(request));
            throw new Fault("BusinessProcessException", "operation " + op + " is not served");
        }

        // Creates the module from the client's data: profile, aliases and the credentials of its applications.
        string ImportSecurityModule(XmlElement data)
        {
            if (data == null) throw new Fault("MalformedDataException", "no securityModule");
            var module = new Module { ProfileId = Text(Child(data, "profileId"), "id") };
            if (string.IsNullOrEmpty(module.ProfileId)) throw new Fault("NoSuchProfileException", "no profile id");
            foreach (var alias in Children(data, "aliases"))
            {
                if (module.ComponentType == null) module.ComponentType = Text(alias, "securityModuleComponentType");
                foreach (var p in Children(alias, "platformIds"))
                    module.PlatformIds.Add(new KeyValuePair<string, string>(Text(p, "id"), Text(p, "value")));
            }
            string cuid = Value(module, "CUID");
            if (cuid != null && Modules.Any(m => Value(m, "CUID") == cuid))
                throw new Fault("DuplicateSecurityModuleException", "a security module with CUID " + cuid + " exists");
            var creds = new List<Credential>();
            foreach (var component in Children(data, "securityModuleComponents"))
                foreach (var app in Children(component, "applications"))
                    foreach (var cred in Children(app, "credentials"))
                    {
                        creds.Add(new Credential { Description = Text(cred, "description") });
                    }
            module.Id = "SM" + nextModule++;
            Modules.Add(module);
            foreach (var c in creds)
            {
                c.Id = "CR" + nextCredential++;
                c.ParentSecurityModule = module.Id;
                Credentials.Add(c);
            }
            return "<securityModuleId><id>" + Esc(module.Id) + "</id></securityModuleId>";
        }

        void PerformProcess(Module module, string process)
        {
            switch (process)
            {
                case "ACTIVATE":
                case "DEACTIVATE":
                    string from = process == "ACTIVATE" ? "INACTIVE" : "ACTIVE", to = process == "ACTIVATE" ? "ACTIVE" : "INACTIVE";
                    if (module.State != from) throw new Fault("InvalidTransitionException", "module " + module.Id + " is " + module.State);
                    module.State = to;
                    foreach (var c in Credentials.Where(c => c.ParentSecurityModule == module.Id)) c.State = to;
                    break;
                case "DERIVEALIASES":
                    // The badge id of a PIV module is derived from its card identifier.
                    string cuid = Value(module, "CUID");
                    if (cuid != null && Value(module, "BadgeId") == null)
                        module.PlatformIds.Add(new KeyValuePair<string, string>("BadgeId", cuid));
                    break;
                default:
                    throw new Fault("BusinessProcessException", "unknown process " + process);
            }
        }

        string SecurityModuleXml(Module m)
        {
            var sb = new StringBuilder("<securityModule><state>" + Esc(m.State) + "</state><aliases>");
            foreach (var p in m.PlatformIds) sb.Append("<platformIds><id>" + Esc(p.Key) + "</id><value>" + Esc(p.Value) + "</value></platformIds>");
            return sb.Append("<securityModuleComponentType>" + Esc(m.ComponentType) + "</securityModuleComponentType></aliases></securityModule>").ToString();
        }

        // Answers an EqualCriterion on a credential property, paged by index and pageSize.
        string FindCredentials(XmlElement request)
        {
            var criterion = Child(request, "criterion");
            string type = criterion == null ? null : criterion.GetAttribute("type", "http://www.w3.org/2001/XMLSchema-instance");
            if (type == null || type.Substring(type.IndexOf(':') + 1) != "EqualCriterion")
                throw new Fault("InvalidCriteriaException", "only EqualCriterion is served");
            string property = Text(Child(criterion, "property"), "property"), value = Text(criterion, "value");
            Func<Credential, string> field;
            switch (property)
            {
                case "parentSecurityModule": field = c => c.ParentSecurityModule; break;
                case "description": field = c => c.Description; break;
                case "state": field = c => c.State; break;
                default: throw new Fault("InvalidCriteriaException", "unknown property " + property);
            }
            int index = int.Parse(Text(request, "index") ?? "0"), size = int.Parse(Text(request, "pageSize") ?? "20");
            var sb = new StringBuilder();
            foreach (var c in Credentials.Where(c => field(c) == value).Skip(index).Take(size))
                sb.Append("<credentials><state>" + Esc(c.State) + "</state><id><id>" + Esc(c.Id) + "</id></id><description>" + Esc(c.Description)
                    + "</description><parentSecurityModule>" + Esc(c.ParentSecurityModule) + "</parentSecurityModule></credentials>");
            return sb.ToString();
        }

        Module FindModule(XmlElement request)
        {
            string id = Text(Child(request, "smoRef"), "id");
            var module = Modules.FirstOrDefault(m => m.Id == id);
            if (module == null) throw new Fault("NoSuchSecurityModuleException", "no security module with id " + id);
            return module;
        }

        static string Value(Module m, string key)
        {
            foreach (var p in m.PlatformIds) if (p.Key == key) return p.Value;
            return null;
        }

        static string Wrap(string ns, string op, string content)
        {
            return "<ns:" + op + "Response xmlns:ns=\"" + ns + "\">" + content + "</ns:" + op + "Response>";
        }

        static IEnumerable<XmlElement> Children(XmlElement parent, string name)
        {
            return parent == null ? Enumerable.Empty<XmlElement>() : parent.ChildNodes.OfType<XmlElement>().Where(e => e.LocalName == name);
        }

        static XmlElement Child(XmlElement parent, string name) { return Children(parent, name).FirstOrDefault(); }

        static string Text(XmlElement parent, string name)
        {
            var e = Child(parent, name);
            return e == null ? null : e.InnerText;
        }

        static string Esc(string s) { return System.Security.SecurityElement.Escape(s ?? ""); }

    }
}
