// Stand-in for the PACS Service: starts the protocol server on 127.0.0.1 (see PacsServer).
using System;
using System.IO;

namespace PacsServiceStandIn
{
    public static class Program
    {
        // PacsService.exe [--port 10100] [--data DIR] [--pfx CERT.pfx]
        public static int Main(string[] args)
        {
            int port = 10100;
            string data = Path.Combine(Path.GetTempPath(), "pacs");
            string pfx = null;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[i + 1]); break;
                    case "--data": data = args[i + 1]; break;
                    case "--pfx": pfx = args[i + 1]; break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            var server = new PacsServer(port, data, pfx);
            server.Start();
            Console.WriteLine("PACS Service stand-in listening on 127.0.0.1:" + port + ", data " + data + (pfx == null ? "" : ", SSL"));
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            return 0;
        }
    }
}
