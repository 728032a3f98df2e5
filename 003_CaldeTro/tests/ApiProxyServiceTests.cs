/*
 * Tests ApiProxyService against a local HttpListener on a free loopback port. Each test queues one
 * answer through Answer before calling Get or Post, then inspects the captured request and the
 * returned text. Successful calls come back as a JSON wrapper holding httpStatus and the raw body;
 * failures come back as the exception's message.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using CaldeTro;
using Xunit;

public class ApiProxyServiceTests : IDisposable
{
    private readonly HttpListener m_listener = new HttpListener();
    private readonly string m_baseUri;
    private HttpListenerRequest m_request;
    private string m_requestBody;

    public ApiProxyServiceTests()
    {
        // Port 0 makes the system pick a free port, and the probe is stopped so that the listener
        // can bind that port.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        // HttpListener prefixes must end with '/'.
        m_baseUri = "http://127.0.0.1:" + port + "/";
        m_listener.Prefixes.Add(m_baseUri);
        m_listener.Start();
    }

    public void Dispose()
    {
        m_listener.Close();
    }

    // Answers the next request with this status and body, and keeps what it received.
    private void Answer(int status, string body)
    {
        // GetContext blocks until a request arrives, so it runs on a background task while the
        // test thread sends the request. The fields are set before Response.Close, so they hold
        // the request by the time Get or Post returns.
        Task.Run(() =>
        {
            HttpListenerContext context = m_listener.GetContext();
            m_request = context.Request;
            using (var reader = new StreamReader(context.Request.InputStream))
                m_requestBody = reader.ReadToEnd();
            context.Response.StatusCode = status;
            byte[] bytes = System.Text.Encoding.UTF8.GetBytes(body);
            // Setting the length before writing sends the body unchunked.
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        });
    }

    [Fact]
    public void Get_SendsPathQueryAndHeaders_AndWrapsTheAnswer()
    {
        Answer(200, "{\"cows\":3}");
        // The query entry "skipped" has no colon and is dropped, giving "?from=2026&to=2027"; each
        // header is split at its first colon, so "Bearer abc" stays whole.
        string result = new ApiProxyService().Get(m_baseUri, "api/cows",
            new[] { "X-Farm:42", "Authorization:Bearer abc" }, new[] { "from:2026", "skipped", "to:2027" });

        // The body is embedded as raw JSON, not as an escaped string.
        Assert.Equal("{\"httpStatus\":200,\"body\":{\"cows\":3}}", result);
        Assert.Equal("GET", m_request.HttpMethod);
        Assert.Equal("/api/cows?from=2026&to=2027", m_request.Url.PathAndQuery);
        Assert.Equal("42", m_request.Headers["X-Farm"]);
        Assert.Equal("Bearer abc", m_request.Headers["Authorization"]);
        Assert.Equal("application/json", m_request.Headers["Accept"]);
    }

    [Fact]
    public void Post_SendsTheBodyAsJson()
    {
        Answer(201, "{\"id\":7}");
        string result = new ApiProxyService().Post(m_baseUri, "api/cows", null, null, "{\"name\":\"Rosa\"}");

        Assert.Equal("{\"httpStatus\":201,\"body\":{\"id\":7}}", result);
        Assert.Equal("POST", m_request.HttpMethod);
        Assert.Equal("{\"name\":\"Rosa\"}", m_requestBody);
        Assert.StartsWith("application/json", m_request.ContentType);
    }

    [Fact]
    public void ErrorStatusKeepsItsBody_AndAnEmptyBodyBecomesEmptyString()
    {
        Answer(404, "{\"e\":1}");
        // A 404 still comes back wrapped with its body.
        Assert.Equal("{\"httpStatus\":404,\"body\":{\"e\":1}}", new ApiProxyService().Get(m_baseUri, "missing", null, null));

        Answer(200, "");
        Assert.Equal("{\"httpStatus\":200,\"body\":\"\"}", new ApiProxyService().Post(m_baseUri, "empty", null, null, "{}"));
    }

    [Fact]
    public void Failures_ReturnTheMessageText_NotTheWrapper()
    {
        var service = new ApiProxyService();

        // An Authorization value with no space is expected to fail with IndexOutOfRangeException,
        // and only that exception's message is returned.
        string noSpace = service.Get(m_baseUri, "api", new[] { "Authorization:abc" }, null);
        Assert.Equal(new IndexOutOfRangeException().Message, noSpace);

        string malformed = service.Get("not a uri", "api", null, null);
        Assert.Equal(Assert.Throws<UriFormatException>(() => new Uri("not a uri")).Message, malformed);

        // Closing the listener makes the connection fail; the message varies, so only its presence
        // and the absence of the wrapper are checked.
        m_listener.Close();
        string unreachable = service.Post(m_baseUri, "api", null, null, "{}");
        Assert.False(string.IsNullOrEmpty(unreachable));
        Assert.DoesNotContain("httpStatus", unreachable);
    }

    [Fact]
    public void ArrayAndNumberHelpers()
    {
        var service = new ApiProxyService();

        string[] strings = service.CreateEmptyStringArray(2);
        // New string slots are null, and integer slots start at zero.
        Assert.Null(service.GetString(strings, 1));
        service.SetString(ref strings, 1, "a:b");
        Assert.Equal("a:b", service.GetString(strings, 1));

        long[] numbers = service.CreateZeroedIntegerArray(3);
        Assert.Equal(0, service.GetInteger(numbers, 2));
        service.SetInteger(ref numbers, 2, -5000000000);
        Assert.Equal(-5000000000, service.GetInteger(numbers, 2));

        Assert.Equal(-5000000000, service.StringToLong("-5000000000"));
        // Null parses to 0, while non-numeric text throws instead of being returned as a message.
        Assert.Equal(0, service.StringToLong(null));
        Assert.Throws<FormatException>(() => service.StringToLong("ten"));
        Assert.Equal("-5000000000", service.LongToString(-5000000000));
    }
}
