// Stand-in for the licence web service, a licence server that can't be had here. As a stand-in
// for a licence server it always refuses: every request, GetLicense and GetRenewalURL among
// them, is answered 404 Not Found, so no licence is ever handed out.
// Start: LicenseService.exe <port>   (it listens on http://localhost:<port>/)
using System;
using System.Net;

namespace LicenseService
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.WriteLine("usage: LicenseService.exe <port>");
                return 1;
            }
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(string.Format("http://localhost:{0}/", args[0]));
            listener.Start();
            Console.WriteLine("Listening on http://localhost:{0}/", args[0]);
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                Console.WriteLine("{0} {1}: 404", context.Request.HttpMethod, context.Request.Url.AbsolutePath);
                context.Response.StatusCode = 404;
                context.Response.Close();
            }
        }
    }
}
