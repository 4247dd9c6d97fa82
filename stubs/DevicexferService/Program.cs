// Replacement for the PrineRexLive cloud service devicexfer.svc (see Devicexfer.cs): runs it until the process is stopped.
// DevicexferService.exe <datafolder> [url] [ftp details host:port;user;password] [ftp server folder]
using System;
using System.ServiceModel;

namespace DevicexferService
{
    static class Program
    {
        public const string DefaultUrl = "http://127.0.0.1:8733/devicexfer.svc";
        public const string DefaultFtp = "127.0.0.1:2121;prinerex;prinerex";

        static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: DevicexferService.exe <datafolder> [url] [ftphost:port;user;password] [ftpfolder]");
                return 2;
            }
            string url = args.Length > 1 ? args[1] : DefaultUrl;
            string ftp = args.Length > 2 ? args[2] : DefaultFtp;
            string ftproot = args.Length > 3 ? args[3] : "";
            ServiceHost host = Devicexfer.Start(url, args[0], ftp, ftproot);
            Console.WriteLine("devicexfer service at " + url + " serving " + args[0]);
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            GC.KeepAlive(host);
            return 0;
        }
    }
}
