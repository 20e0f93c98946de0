// Stand-in for Microsoft SQL Server: starts the TDS listener on 127.0.0.1 (see TdsServer).
using System;
using System.IO;

namespace SqlServerStandIn
{
    public static class Program
    {
        // SqlServer.exe [--port 1433] [--data DIR] [--schema DIR]
        public static int Main(string[] args)
        {
            int port = 1433;
            string data = Path.Combine(Path.GetTempPath(), "sqldata");
            string schema = ".";
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[i + 1]); break;
                    case "--data": data = args[i + 1]; break;
                    case "--schema": schema = args[i + 1]; break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }
            var server = new TdsServer(port, data, schema);
            server.Start();
            Console.WriteLine("SqlServer stand-in listening on 127.0.0.1:" + server.Port + ", data " + data + ", schema " + schema);
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            return 0;
        }
    }
}
