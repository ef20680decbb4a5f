using System.Net;
using System.Net.Sockets;
using System.Text;
using BrameVel.LicenseServer.Client.Core.Authentication;
using BrameVel.LicenseServer.Client.User;

namespace LicenseServer.Client.Tests;

/// <summary>
/// Stands in for the licence server inside the tests: answers each request with the
/// responder's status and JSON, and records what the client sent.
/// </summary>
public class FakeServer : HttpMessageHandler
{
    public static readonly Guid AccountId = Guid.Parse("11111111-1111-1111-1111-111111111111");
    public static readonly Guid UserId = Guid.Parse("22222222-2222-2222-2222-222222222222");

    public const string ClaimsJson =
        "[{\"type\":\"int_account_id\",\"value\":\"11111111-1111-1111-1111-111111111111\"}," +
        "{\"type\":\"int_account_user_id\",\"value\":\"22222222-2222-2222-2222-222222222222\"}," +
        "{\"type\":\"int_account_name\",\"value\":\"Acme\"}," +
        "{\"type\":\"email\",\"value\":\"ann@example.com\"}," +
        "{\"type\":\"name\",\"value\":\"Ann\"}," +
        "{\"type\":\"role\",\"value\":\"admin\"},{\"type\":\"role\",\"value\":\"user\"}]";

    public List<(HttpRequestMessage Request, string? Body)> Requests { get; } = [];

    /// <summary>Answers for paths other than the claims; the claims are answered by <see cref="ClaimsJson"/>.</summary>
    public Func<HttpRequestMessage, (HttpStatusCode, string)> Respond { get; set; } = _ => (HttpStatusCode.OK, "null");

    public string Claims { get; set; } = ClaimsJson;

    public IEnumerable<string> Paths => Requests.Select(r => r.Request.RequestUri!.PathAndQuery);

    protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
    {
        var body = request.Content == null ? null : await request.Content.ReadAsStringAsync(cancellationToken);
        Requests.Add((request, body));
        var (status, json) = request.RequestUri!.AbsolutePath == "/api/user/General/Claims"
            ? (HttpStatusCode.OK, Claims)
            : Respond(request);
        return new HttpResponseMessage(status) { Content = new StringContent(json, Encoding.UTF8, "application/json") };
    }

    public LicenseServerUserClient CreateClient(IAuthenticationProvider? provider = null) =>
        new(new HttpClient(this) { BaseAddress = new Uri("http://licenses.test/") },
            provider ?? new BearerTokenAuthenticationProvider("token-1"));
}

/// <summary>
/// A server on a loopback port, for the constructors that build their own HttpClient from a URL.
/// It answers every request with the claims and records the Authorization header it was sent.
/// </summary>
public sealed class LoopbackServer : IDisposable
{
    private readonly HttpListener _listener = new();

    public List<string?> Authorizations { get; } = [];

    public string BaseUrl { get; }

    public LoopbackServer()
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        BaseUrl = $"http://127.0.0.1:{port}/";
        _listener.Prefixes.Add(BaseUrl);
        _listener.Start();
        _ = ServeAsync();
    }

    private async Task ServeAsync()
    {
        while (_listener.IsListening)
        {
            HttpListenerContext context;
            try { context = await _listener.GetContextAsync(); }
            catch (Exception) { return; }
            lock (Authorizations) Authorizations.Add(context.Request.Headers["Authorization"]);
            var bytes = Encoding.UTF8.GetBytes(FakeServer.ClaimsJson);
            context.Response.ContentType = "application/json";
            await context.Response.OutputStream.WriteAsync(bytes);
            context.Response.Close();
        }
    }

    public void Dispose() => _listener.Close();
}
