/*
 * Exercises a running example site over HTTP: each test fetches a page or posts a request to the
 * base address built from EXAMPLE_PORT, then checks the returned text or the error status.
 */
using System;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;
using Xunit;

// Runs against the example site that the README's test command serves with example/serve.
public class ExampleSiteTests
{
    static readonly string Site = "http://127.0.0.1:" + (Environment.GetEnvironmentVariable("EXAMPLE_PORT") ?? "8080") + "/";

    /// <summary>
    /// An error status from the server surfaces as WebException and fails the calling test.
    /// </summary>
    static string Get(string page)
    {
        using (WebClient client = new WebClient())
            return client.DownloadString(Site + page);
    }

    [Fact]
    public void CompositeControlRendersASpanHoldingTheHeading()
    {
        Assert.Contains("<span><h1>ASP.NET Control Development in C#</h1></span>", Get("Default.aspx"));
    }

    [Fact]
    public void PeoplePageShowsTheProgrammerAndPersonTraceEntries()
    {
        string page = Get("People.aspx");

        Assert.Contains("Programmer: Grace Hopper, 5 hours of sleep. PersonTrace: Alan", page);
        // Singleline lets .* cross newlines, so these three trace rows must appear in this order,
        // with any markup between them.
        Assert.Matches(new Regex("<td>PersonTrace</td><td>New</td>.*<td>PersonTrace</td><td>FirstName:Set</td>.*" +
            "<td>PersonTrace</td><td>FirstName:Get</td>", RegexOptions.Singleline), page);
    }

    [Fact]
    public void EchoPageGetsTheTextBackThroughTheEncryptedRoundTrip()
    {
        Assert.Contains("Echo: <span id=\"Answer\">Hello, world &amp; all</span>",
            Get("EchoClient.aspx?text=" + Uri.EscapeDataString("Hello, world & all")));
    }

    [Fact]
    public void PlainSoapRequestToEchoGetsAFault()
    {
        using (WebClient client = new WebClient())
        {
            client.Headers["Content-Type"] = "text/xml; charset=utf-8";
            client.Headers["SOAPAction"] = "\"http://tempuri.org/EchoText\"";
            // A plain SOAP envelope must be rejected with status 500 and a soap:Fault body.
            WebException fault = Assert.Throws<WebException>(() => client.UploadString(Site + "Echo.asmx",
                "<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" +
                "<EchoText xmlns=\"http://tempuri.org/\"><text>plain</text></EchoText></soap:Body></soap:Envelope>"));

            Assert.Equal(HttpStatusCode.InternalServerError, ((HttpWebResponse)fault.Response).StatusCode);
            Assert.Contains("<soap:Fault>", new StreamReader(fault.Response.GetResponseStream()).ReadToEnd());
        }
    }
}
