// Stand-in for the licence web service of 022's DownloadLicense: an HTTP peer on 127.0.0.1 that
// refuses every licence request (403). Reached as the HTTP proxy (http_proxy=http://127.0.0.1:PORT),
// since the code names the service's host itself.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace LicenseServerStandIn
{
    public class LicenseServer
    {
        private readonly TcpListener listener;

        public LicenseServer(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
        }

        public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }

        /// <summary>The request line of the last request, e.g. "GET http://.../pivcheck.cgi?... HTTP/1.1".</summary>
        public string LastRequest { get; private set; }

        public LicenseServer Start()
        {
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
            return this;
        }

        public void Stop() { listener.Stop(); }

        private void Serve()
        {
            try
            {
                while (true)
                {
                    using (var client = listener.AcceptTcpClient())
                    using (var stream = client.GetStream())
                    {
                        var reader = new StreamReader(stream, Encoding.ASCII);
                        string line = reader.ReadLine();
                        LastRequest = line;
                        while (!string.IsNullOrEmpty(line))
                            line = reader.ReadLine();
                        byte[] body = Encoding.ASCII.GetBytes("License refused");
                        byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 403 Forbidden\r\nContent-Type: text/plain\r\nContent-Length: "
                            + body.Length + "\r\nConnection: close\r\n\r\n");
                        stream.Write(head, 0, head.Length);
                        stream.Write(body, 0, body.Length);
                    }
                }
            }
            catch (SocketException)
            {
                // stopped
            }
            catch (ObjectDisposedException)
            {
            }
        }

        public static void Main(string[] args)
        {
            var server = new LicenseServer(args.Length > 0 ? int.Parse(args[0]) : 8081).Start();
            Console.WriteLine("Licence server stand-in on 127.0.0.1:{0}, refusing every request. Enter ends it.", server.Port);
            Console.ReadLine();
            server.Stop();
        }
    }
}
