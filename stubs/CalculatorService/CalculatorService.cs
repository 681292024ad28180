// Stand-in for an ASP.NET web service host (an .asmx service), which can't be had here. It serves
// one web service, Calculator, on the loopback address and port it is given: its WSDL in the form
// .NET services write it, and SOAP 1.1, HTTP GET and HTTP POST calls of its operations, computed
// from each request. Given a user name and password it demands HTTP Basic credentials.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Web;
using System.Xml;

namespace WebSvcTester.Stubs
{
    public static class CalculatorService
    {
        private const String ServiceNs = "http://tempuri.org/";
        private const String SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";

        private static readonly Dictionary<String, Func<Int32, Int32, Int32>> Operations = new Dictionary<String, Func<Int32, Int32, Int32>>
        {
            { "Add", (a, b) => a + b },
            { "Multiply", (a, b) => a * b }
        };

        /// <summary>
        /// CalculatorService address port [username password]
        /// </summary>
        public static void Main(String[] args)
        {
            Boolean auth = args.Length > 3;
            Start(args[0], Int32.Parse(args[1]), auth ? args[2] : "", auth ? args[3] : "");
            Console.WriteLine("WSDL at http://{0}:{1}/Calculator.asmx?WSDL", args[0], args[1]);
            Thread.Sleep(Timeout.Infinite);
        }

        public static HttpListener Start(String Address, Int32 Port, String Username, String Password)
        {
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(string.Format("http://{0}:{1}/", Address, Port));
            listener.Start();
            AsyncCallback accept = null;
            accept = result =>
            {
                try
                {
                    HttpListenerContext context = listener.EndGetContext(result);
                    listener.BeginGetContext(accept, null);
                    Serve(context, Username, Password);
                }
                catch (Exception)
                {
                    // the listener was closed or the client went away
                }
            };
            listener.BeginGetContext(accept, null);
            return listener;
        }

        private static void Serve(HttpListenerContext Context, String Username, String Password)
        {
            HttpListenerRequest request = Context.Request;
            HttpListenerResponse response = Context.Response;
            String credentials = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(Username + ":" + Password));
            String body = "";

            try
            {
                if (Username.Length != 0 && credentials != request.Headers["Authorization"])
                {
                    response.StatusCode = 401;
                    response.AddHeader("WWW-Authenticate", "Basic realm=\"Calculator\"");
                }
                else if ("?WSDL".Equals(request.Url.Query, StringComparison.OrdinalIgnoreCase))
                {
                    body = Wsdl(request.Url.GetLeftPart(UriPartial.Path));
                }
                else if (null != request.Headers["SOAPAction"])
                {
                    // SOAP 1.1: the operation is the first element of the body
                    XmlDocument envelope = new XmlDocument();
                    envelope.Load(request.InputStream);
                    XmlNode call = envelope.GetElementsByTagName("Body", SoapNs)[0].SelectSingleNode("*");
                    Int32 result = Operations[call.LocalName](Int32.Parse(call["a", ServiceNs].InnerText), Int32.Parse(call["b", ServiceNs].InnerText));
                    body = string.Format("<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"{0}\"><soap:Body>"
                        + "<{1}Response xmlns=\"{2}\"><{1}Result>{3}</{1}Result></{1}Response></soap:Body></soap:Envelope>", SoapNs, call.LocalName, ServiceNs, result);
                }
                else
                {
                    // HTTP GET and POST: the operation ends the path, its arguments are in the query or the form
                    NameValueCollection args = ("POST" == request.HttpMethod)
                        ? HttpUtility.ParseQueryString(new StreamReader(request.InputStream).ReadToEnd()) : request.QueryString;
                    String name = request.Url.Segments[request.Url.Segments.Length - 1];
                    body = string.Format("<?xml version=\"1.0\" encoding=\"utf-8\"?><int xmlns=\"{0}\">{1}</int>",
                        ServiceNs, Operations[name](Int32.Parse(args["a"]), Int32.Parse(args["b"])));
                }
                response.ContentType = "text/xml; charset=utf-8";
            }
            catch (Exception e)
            {
                // A failing SOAP call gets a plain-text message here, where an ASP.NET service
                // answers with a SOAP fault envelope.
                response.StatusCode = 500;
                response.ContentType = "text/plain";
                body = e.Message;
            }

            byte[] bytes = Encoding.UTF8.GetBytes(body);
            response.ContentLength64 = bytes.Length;
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.Close();
        }

        // Formats Format once for each operation, with the operation's name as {0}
        private static String Each(String Format)
        {
            StringBuilder sb = new StringBuilder();
            foreach (String name in Operations.Keys)
            {
                sb.AppendFormat(Format, name);
                sb.Append("\n");
            }
            return sb.ToString();
        }

        private static String Wsdl(String Location)
        {
            String httpOperation = "<operation name=\"{0}\"><input message=\"tns:{0}HttpIn\" /><output message=\"tns:{0}HttpOut\" /></operation>";
            // The WSDL lists no SOAP 1.2 binding or port, which an ASP.NET service includes by
            // default.
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n"
                + "<definitions xmlns:soap=\"http://schemas.xmlsoap.org/wsdl/soap/\" xmlns:tm=\"http://microsoft.com/wsdl/mime/textMatching/\" "
                + "xmlns:mime=\"http://schemas.xmlsoap.org/wsdl/mime/\" xmlns:tns=\"http://tempuri.org/\" xmlns:s=\"http://www.w3.org/2001/XMLSchema\" "
                + "xmlns:http=\"http://schemas.xmlsoap.org/wsdl/http/\" targetNamespace=\"http://tempuri.org/\" xmlns=\"http://schemas.xmlsoap.org/wsdl/\">\n"
                + "<types><s:schema elementFormDefault=\"qualified\" targetNamespace=\"http://tempuri.org/\">\n"
                + Each("<s:element name=\"{0}\"><s:complexType><s:sequence><s:element minOccurs=\"1\" maxOccurs=\"1\" name=\"a\" type=\"s:int\" />"
                    + "<s:element minOccurs=\"1\" maxOccurs=\"1\" name=\"b\" type=\"s:int\" /></s:sequence></s:complexType></s:element>"
                    + "<s:element name=\"{0}Response\"><s:complexType><s:sequence>"
                    + "<s:element minOccurs=\"1\" maxOccurs=\"1\" name=\"{0}Result\" type=\"s:int\" /></s:sequence></s:complexType></s:element>")
                + "<s:element name=\"int\" type=\"s:int\" />\n</s:schema></types>\n"
                + Each("<message name=\"{0}SoapIn\"><part name=\"parameters\" element=\"tns:{0}\" /></message>"
                    + "<message name=\"{0}SoapOut\"><part name=\"parameters\" element=\"tns:{0}Response\" /></message>"
                    + "<message name=\"{0}HttpIn\"><part name=\"a\" type=\"s:string\" /><part name=\"b\" type=\"s:string\" /></message>"
                    + "<message name=\"{0}HttpOut\"><part name=\"Body\" element=\"tns:int\" /></message>")
                + "<portType name=\"CalculatorSoap\">\n"
                + Each("<operation name=\"{0}\"><input message=\"tns:{0}SoapIn\" /><output message=\"tns:{0}SoapOut\" /></operation>")
                + "</portType>\n<portType name=\"CalculatorHttpGet\">\n" + Each(httpOperation)
                + "</portType>\n<portType name=\"CalculatorHttpPost\">\n" + Each(httpOperation) + "</portType>\n"
                + "<binding name=\"CalculatorSoap\" type=\"tns:CalculatorSoap\"><soap:binding transport=\"http://schemas.xmlsoap.org/soap/http\" style=\"document\" />\n"
                + Each("<operation name=\"{0}\"><soap:operation soapAction=\"http://tempuri.org/{0}\" style=\"document\" />"
                    + "<input><soap:body use=\"literal\" /></input><output><soap:body use=\"literal\" /></output></operation>")
                + "</binding>\n<binding name=\"CalculatorHttpGet\" type=\"tns:CalculatorHttpGet\"><http:binding verb=\"GET\" />\n"
                + Each("<operation name=\"{0}\"><http:operation location=\"/{0}\" /><input><http:urlEncoded /></input>"
                    + "<output><mime:mimeXml part=\"Body\" /></output></operation>")
                + "</binding>\n<binding name=\"CalculatorHttpPost\" type=\"tns:CalculatorHttpPost\"><http:binding verb=\"POST\" />\n"
                + Each("<operation name=\"{0}\"><http:operation location=\"/{0}\" /><input><mime:content type=\"application/x-www-form-urlencoded\" /></input>"
                    + "<output><mime:mimeXml part=\"Body\" /></output></operation>")
                + "</binding>\n<service name=\"Calculator\">\n"
                + "<port name=\"CalculatorSoap\" binding=\"tns:CalculatorSoap\"><soap:address location=\"" + Location + "\" /></port>\n"
                + "<port name=\"CalculatorHttpGet\" binding=\"tns:CalculatorHttpGet\"><http:address location=\"" + Location + "\" /></port>\n"
                + "<port name=\"CalculatorHttpPost\" binding=\"tns:CalculatorHttpPost\"><http:address location=\"" + Location + "\" /></port>\n"
                + "</service>\n</definitions>\n";
        }
    }
}
