// Stand-in for the PAM SOAP services: serves PamServer on 127.0.0.1 until Enter or end of input.
using System;

namespace PamServicesStandIn
{
    public static class Program
    {
        // PamServices.exe [--port 8080]
        public static int Main(string[] args)
        {
            int port = 8080;
            for (int i = 0; i + 1 < args.Length; i += 2)
                if (args[i] == "--port") port = int.Parse(args[i + 1]);
            using (var server = new PamServer(port))
            {
                server.Start();
                Console.WriteLine("PAM services stand-in on http://127.0.0.1:" + port + "/ (Enter stops it)");
                if (Console.ReadLine() == null) System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
            return 0;
        }
    }
}
