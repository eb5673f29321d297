// Stand-in for the live-results web service (binding PostLiveResultsSoap, namespace
// //NorneVia.com/WebServices), a server that can't be had here. Debian's mono-xsp4 fails to
// start under this machine's Mono, so this answers the service's SOAP 1.1 document/literal calls
// itself, on http://localhost:<port>/ (any path), doing the three operations for real:
//   CheckConnection     answers "Connected: " and the value it was given
//   UploadEventResults  stores the XML as <folder>/<meet GUID>/<event GUID>.xml
//   PostResults         stores the XML as <folder>/<ID>.xml
// and each answers with what it stored. Any other call gets a SOAP fault.
// Start: LiveResultsService.exe <port> <folder>
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace LiveResultsService
{
    public static class Program
    {
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        private static readonly XNamespace Service = "//NorneVia.com/WebServices";

        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.WriteLine("usage: LiveResultsService.exe <port> <folder>");
                return 1;
            }
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(string.Format("http://localhost:{0}/", args[0]));
            listener.Start();
            Console.WriteLine("Listening on http://localhost:{0}/, storing in {1}", args[0], args[1]);
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                string reply;
                int status = 200;
                try
                {
                    XElement call = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Elements().First();
                    Console.WriteLine(call.Name.LocalName);
                    string result = Answer(call, args[1]);
                    reply = Envelope(new XElement(Service + (call.Name.LocalName + "Response"), new XElement(Service + (call.Name.LocalName + "Result"), result)));
                }
                catch (Exception ex)
                {
                    status = 500;
                    reply = Envelope(new XElement(Soap + "Fault", new XElement("faultcode", "soap:Server"), new XElement("faultstring", ex.Message)));
                }
                byte[] data = Encoding.UTF8.GetBytes(reply);
                context.Response.StatusCode = status;
                context.Response.ContentType = "text/xml; charset=utf-8";
                context.Response.OutputStream.Write(data, 0, data.Length);
                context.Response.Close();
            }
        }

        private static string Answer(XElement call, string folder)
        {
            Func<string, string> arg = name => (string)call.Element(Service + name);
            if (call.Name == Service + "CheckConnection")
            {
                return "Connected: " + arg("sValue");
            }
            if (call.Name == Service + "UploadEventResults")
            {
                string file = Store(folder, Path.Combine(Path.GetFileName(arg("sMeetGUID")), Path.GetFileName(arg("sEventGUID")) + ".xml"), arg("sBaseXML"));
                return string.Format("Stored {0} of {1}, posted by {2}, as {3}", arg("sEventName"), arg("sMeetName"), arg("sPostedBy"), file);
            }
            if (call.Name == Service + "PostResults")
            {
                string file = Store(folder, Path.GetFileName(arg("sID")) + ".xml", arg("sBaseXML"));
                return string.Format("Stored results {0} (check {1}) as {2}", arg("sID"), arg("lCheck"), file);
            }
            throw new InvalidOperationException("Unknown operation " + call.Name);
        }

        private static string Store(string folder, string name, string xml)
        {
            string file = Path.Combine(folder, name);
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            File.WriteAllText(file, xml);
            return name;
        }

        private static string Envelope(XElement body)
        {
            return new XDocument(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", body))).ToString(SaveOptions.DisableFormatting);
        }
    }
}
