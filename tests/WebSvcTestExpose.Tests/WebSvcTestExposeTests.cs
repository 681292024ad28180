/*
 * xUnit tests drive TestExpose end to end against two CalculatorService listeners on free loopback
 * ports: one open, one requiring alice and secret. xUnit builds a new instance per test, so both
 * are started and closed around every test. Failure cases download the open service's WSDL, break
 * it with a regular expression and save it to a temp file. They pass that file's URL and check the
 * WebSvcTestExposeErrors code of the thrown exception.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using WebSvcTester;
using WebSvcTester.Stubs;
using Xunit;

public class WebSvcTestExposeTests : IDisposable
{
    private readonly Int32 port = FreePort();
    private readonly Int32 securePort = FreePort();
    private readonly HttpListener service;
    private readonly HttpListener secureService;

    public WebSvcTestExposeTests()
    {
        service = CalculatorService.Start("127.0.0.1", port, "", "");
        secureService = CalculatorService.Start("127.0.0.1", securePort, "alice", "secret");
    }

    public void Dispose()
    {
        service.Close();
        secureService.Close();
    }

    private static Int32 FreePort()
    {
        // Port 0 makes the system pick an unused port, read back from LocalEndpoint once started.
        TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        Int32 free = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return free;
    }

    private String WsdlUrl(Int32 Port)
    {
        return string.Format("http://127.0.0.1:{0}/Calculator.asmx?WSDL", Port);
    }

    // Writes the stand-in's WSDL, edited with Pattern and Replacement, to a file and returns its URL
    private String EditedWsdl(String Pattern, String Replacement)
    {
        String path = Path.GetTempFileName();
        // Singleline lets . cross newlines, so a pattern such as "</types>.*" cuts everything to
        // the end. Edited copies keep the open service's address.
        File.WriteAllText(path, Regex.Replace(new WebClient().DownloadString(WsdlUrl(port)), Pattern, Replacement, RegexOptions.Singleline));
        return new Uri(path).AbsoluteUri;
    }

    private static WebSvcTestExposeErrors Error(String URL, String WebServiceName, String Username, String Password, Boolean Gold)
    {
        // Assert.Throws fails unless exactly a WebSvcTesterException is thrown; the domain is
        // always empty.
        return Assert.Throws<WebSvcTesterException>(() => new WebSvcTestExpose().TestExpose(URL, WebServiceName, Username, Password, "", Gold)).code;
    }

    [Fact]
    public void ExposesTheStandInService()
    {
        Assert.Equal(0, new WebSvcTestExpose().TestExpose(WsdlUrl(port), "Calculator", "", "", "", true));
    }

    [Fact]
    public void CallsAServiceWithOnlyAnHttpGetPort()
    {
        // The lazy .*? stops at the first </port>, removing the Soap and HttpPost ports and
        // leaving only HttpGet.
        String url = EditedWsdl("<port name=\"Calculator(Soap|HttpPost)\".*?</port>", "");
        Assert.Equal(0, new WebSvcTestExpose().TestExpose(url, "Calculator", "", "", "", false));
    }

    [Fact]
    public void PassesCredentialsToTheWsdlAndTheService()
    {
        Assert.Equal(0, new WebSvcTestExpose().TestExpose(WsdlUrl(securePort), "Calculator", "alice", "secret", "", false));
        // A wrong password makes the stub answer the WSDL request with 401, reported as
        // INVALIDURL.
        Assert.Equal(WebSvcTestExposeErrors.INVALIDURL, Error(WsdlUrl(securePort), "Calculator", "alice", "wrong", false));
    }

    [Theory]
    [InlineData("not a url")]
    [InlineData("http://127.0.0.1:1/Calculator.asmx?WSDL")]
    public void RefusesAWsdlThatCannotBeFetched(String URL)
    {
        Assert.Equal(WebSvcTestExposeErrors.INVALIDURL, Error(URL, "Calculator", "", "", false));
    }

    [Theory]
    [InlineData("</types>.*", "", "Calculator", false, WebSvcTestExposeErrors.WSDLERROR)]
    [InlineData(" xmlns=\"http://schemas.xmlsoap.org/wsdl/\"", "", "Calculator", false, WebSvcTestExposeErrors.WSDLERROR)]
    [InlineData(" xmlns:tm=\"[^\"]*\"", "", "Calculator", true, WebSvcTestExposeErrors.NOTDOTNET)]
    [InlineData("^$", "", "Nope", false, WebSvcTestExposeErrors.SVCNOTFOUND)]
    [InlineData("binding=\"tns:", "binding=\"tns:Nope", "Calculator", false, WebSvcTestExposeErrors.PORTNOTFOUND)]
    [InlineData("<portType name=\"", "<portType name=\"Nope", "Calculator", false, WebSvcTestExposeErrors.METHODNOTFOUND)]
    public void RefusesAWsdlItCannotUse(String Pattern, String Replacement, String WebServiceName, Boolean Gold, WebSvcTestExposeErrors Expected)
    {
        Assert.Equal(Expected, Error(EditedWsdl(Pattern, Replacement), WebServiceName, "", "", Gold));
    }

    [Fact]
    public void ReportsAServiceThatCannotBeReached()
    {
        // The ports now point to a fresh free port where nothing listens, so the call fails inside
        // Invoke.
        String url = EditedWsdl("127.0.0.1:" + port, "127.0.0.1:" + FreePort());
        Assert.Equal(WebSvcTestExposeErrors.SVCFAILURE, Error(url, "Calculator", "", "", false));
    }
}
