// Stand-in for the MediaStore store services SOAP server (document/literal, namespace
// http://storeservices.elvaria.com.au) that 024's StoreService.MediaStoreService client calls. One HttpListener on
// 127.0.0.1 answers POST *.asmx. GetCustomerInformation2 is a customer/activation check and is always refused:
// IsValid false, an Error naming the app id it was asked about, and no Result. With Fault set, or for a request
// that lacks appId or activationKey, or for any other operation, it answers with a SOAP fault.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace ElvaRia.Stubs.MediaStoreService
{
    public class MediaStoreServiceStandIn : IDisposable
    {
        public static readonly XNamespace Ns = "http://storeservices.elvaria.com.au";
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";

        private readonly HttpListener _listener = new HttpListener();
        private readonly Thread _thread;
        private readonly object _lock = new object();

        public int Port { get; private set; }

        /// <summary>The address of the service (024's setting ElvaRia_MediaStore_Components_StoreService_MediaStoreService).</summary>
        public string ServiceUrl { get { return "http://127.0.0.1:" + Port + "/MediaStoreServices.asmx"; } }

        /// <summary>When set, every call is answered with a SOAP fault.</summary>
        public bool Fault { get; set; }

        /// <summary>The calls received: "operation appId activationKey".</summary>
        public List<string> Calls { get; } = new List<string>();

        public MediaStoreServiceStandIn(int port)
        {
            Port = port;
            _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _listener.Start();
            _thread = new Thread(Listen) { IsBackground = true, Name = "MediaStoreService stand-in" };
            _thread.Start();
        }

        public string[] CallsFrom(int from)
        {
            lock (_lock)
                return Calls.Skip(from).ToArray();
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch (ObjectDisposedException) { }
        }

        private void Listen()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = _listener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Handle(context));
            }
        }

        private void Handle(HttpListenerContext context)
        {
            var response = context.Response;
            try
            {
                if (context.Request.HttpMethod != "POST" || !context.Request.Url.AbsolutePath.EndsWith(".asmx", StringComparison.OrdinalIgnoreCase))
                {
                    response.StatusCode = 404;
                    return;
                }
                XDocument request;
                using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                    request = XDocument.Parse(reader.ReadToEnd());
                XElement call = request.Root.Element(Soap + "Body")?.Elements().FirstOrDefault();
                string operation = call == null ? "" : call.Name.LocalName;
                string appId = call?.Element(Ns + "appId")?.Value;
                string key = call?.Element(Ns + "activationKey")?.Value;
                lock (_lock)
                    Calls.Add(operation + " " + appId + " " + key);

                XElement answer;
                if (Fault || operation != "GetCustomerInformation2" || appId == null || key == null)
                {
                    response.StatusCode = 500;
                    string reason = Fault ? "The store service is not available." : operation != "GetCustomerInformation2"
                        ? "Unknown operation '" + operation + "'." : "appId and activationKey are required.";
                    answer = new XElement(Soap + "Fault",
                        new XElement("faultcode", "soap:Server"),
                        new XElement("faultstring", reason),
                        new XElement("detail"));
                }
                else
                {
                    answer = new XElement(Ns + "GetCustomerInformation2Response",
                        new XElement(Ns + "GetCustomerInformation2Result",
                            new XElement(Ns + "IsValid", "false"),
                            new XElement(Ns + "Error",
                                new XElement(Ns + "InstanceGuid", Guid.NewGuid().ToString()),
                                new XElement(Ns + "Date", DateTime.UtcNow.ToString("s")),
                                new XElement(Ns + "Code", 403),
                                new XElement(Ns + "Message", "No customer is registered for this activation key under app id '" + appId + "'."))));
                }
                var envelope = new XDocument(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap),
                    new XElement(Soap + "Body", answer)));
                byte[] body = Encoding.UTF8.GetBytes(envelope.Declaration + envelope.ToString(SaveOptions.DisableFormatting));
                response.ContentType = "text/xml; charset=utf-8";
                response.ContentLength64 = body.Length;
                response.OutputStream.Write(body, 0, body.Length);
            }
            catch (Exception e)
            {
                try { response.StatusCode = 500; } catch (Exception) { }
                Console.Error.WriteLine(e.Message);
            }
            finally
            {
                try { response.Close(); } catch (Exception) { }
            }
        }
    }
}
