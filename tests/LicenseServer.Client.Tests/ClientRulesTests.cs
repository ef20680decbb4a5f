using System.Net;
using System.Net.Sockets;
using System.Web;
using BrameVel.LicenseServer.Client.Core.Authentication;
using BrameVel.LicenseServer.Client.Core.Exceptions;
using BrameVel.LicenseServer.Client.User;
using BrameVel.LicenseServer.Client.User.Context;
using BrameVel.LicenseServer.Client.User.Options;
using BrameVel.LicenseServer.Core.REST;

namespace LicenseServer.Client.Tests;

/// <summary>The rules and error paths the client's jobs rest on.</summary>
public class ClientRulesTests
{
    private readonly FakeServer _server = new();

    [Fact]
    public async Task StatusCodesMapToTheirExceptions()
    {
        using var client = _server.CreateClient();

        _server.Respond = _ => (HttpStatusCode.Forbidden, "other account");
        Assert.Equal(403, (await Assert.ThrowsAsync<AuthenticationException>(() => client.General.TestAsync())).StatusCode);

        _server.Respond = _ => (HttpStatusCode.NotFound, "gone");
        Assert.Equal(404, (await Assert.ThrowsAsync<ResourceNotFoundException>(() => client.General.TestAsync())).StatusCode);

        _server.Respond = _ => (HttpStatusCode.InternalServerError, "boom");
        var error = await Assert.ThrowsAsync<LicenseServerException>(() => client.General.TestAsync());
        Assert.Equal(typeof(LicenseServerException), error.GetType());
        Assert.Equal(500, error.StatusCode);
    }

    [Fact]
    public async Task ABranchAnswered404IsNoneButOnlyWhereTheCallListsThatCode()
    {
        _server.Respond = _ => (HttpStatusCode.NotFound, "no branch");
        using var client = _server.CreateClient();
        var branchId = Guid.NewGuid();

        Assert.Null(await client.Licensing.GetBranch(branchId));
        await Assert.ThrowsAsync<ResourceNotFoundException>(() => client.Licensing.GetNextBranch(branchId));
        Assert.EndsWith($"/Licensing/Branch?branchId={branchId}", _server.Paths.ElementAt(1));
    }

    [Fact]
    public async Task NoContentGivesNoValue()
    {
        _server.Respond = _ => (HttpStatusCode.NoContent, "");
        using var client = _server.CreateClient();

        Assert.Null(await client.Licensing.GetAvailableBranches());
        Assert.Empty(await client.Licensing.GetAvailableLicensesAsync());
    }

    [Fact]
    public async Task AnEmptyClaimListIsAnError()
    {
        _server.Claims = "[]";
        using var client = _server.CreateClient();

        await Assert.ThrowsAsync<InvalidOperationException>(() => client.Licensing.GetAvailableAddOnsAsync());
    }

    [Fact]
    public async Task TheContextIsCachedUntilRefreshedOrExpired()
    {
        using var client = _server.CreateClient();

        var first = await client.ContextManager.GetContextAsync();
        Assert.Same(first, await client.ContextManager.GetContextAsync());
        await client.Licensing.GetAvailableAddOnsAsync();
        Assert.Single(_server.Paths, "/api/user/General/Claims");

        Assert.NotSame(first, await client.ContextManager.RefreshContextAsync());
        Assert.Equal(2, _server.Paths.Count(p => p == "/api/user/General/Claims"));

        var uncached = new UserContextManager(new HttpClient(_server) { BaseAddress = new Uri("http://licenses.test/") },
            new BearerTokenAuthenticationProvider("t"), null, TimeSpan.Zero);
        await uncached.GetContextAsync();
        await uncached.GetContextAsync();
        Assert.Equal(4, _server.Paths.Count(p => p == "/api/user/General/Claims"));
    }

    [Fact]
    public async Task UsageAvailabilityPutsEveryFilterInTheQuery()
    {
        _server.Respond = _ => (HttpStatusCode.OK, "{}");
        using var client = _server.CreateClient();
        var computer = Guid.NewGuid();
        var licenses = new[] { Guid.NewGuid(), Guid.NewGuid() };
        var asOf = new DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc);

        await client.Licensing.GetUsageAvailabilityAsync(computer, asOf, licenses);
        await client.Licensing.GetUsageAvailabilityAsync();

        var query = _server.Requests[1].Request.RequestUri!.Query;
        Assert.Equal($"?computerId={computer}&asOf=2026-01-02T03:04:05.0000000Z&licenseIds={licenses[0]}&licenseIds={licenses[1]}",
            Uri.UnescapeDataString(query));
        Assert.Empty(_server.Requests[2].Request.RequestUri!.Query);

        var local = new DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Local);
        await client.Licensing.GetUsageAvailabilityAsync(asOf: local);
        Assert.Equal(local.ToString("O"), HttpUtility.ParseQueryString(_server.Requests[3].Request.RequestUri!.Query)["asOf"]);
    }

    [Fact]
    public async Task TheOptionsTimeoutEndsARequestTheServerNeverAnswers()
    {
        var silent = new TcpListener(IPAddress.Loopback, 0);
        silent.Start();
        try
        {
            using var client = new LicenseServerUserClient(new LicenseServerUserClientOptions
            {
                BaseUrl = $"http://127.0.0.1:{((IPEndPoint)silent.LocalEndpoint).Port}/",
                AuthenticationProvider = new BearerTokenAuthenticationProvider("t"),
                TimeoutSeconds = 1
            });

            var call = client.General.TestAsync();
            Assert.Same(call, await Task.WhenAny(call, Task.Delay(TimeSpan.FromSeconds(20))));
            await Assert.ThrowsAsync<TaskCanceledException>(() => call);
        }
        finally
        {
            silent.Stop();
        }
    }

    [Fact]
    public async Task ATokenProviderIsAskedForEachRequestSoARenewedTokenIsSent()
    {
        var asked = 0;
        var provider = new BearerTokenAuthenticationProvider(_ => Task.FromResult($"token-{++asked}"));
        using var client = _server.CreateClient(provider);

        await client.General.TestAsync();
        await client.General.TestAsync();

        Assert.Equal(["token-1", "token-2"], _server.Requests.Select(r => r.Request.Headers.Authorization!.Parameter));
    }

    [Fact]
    public void EmptyKeysAndTokensAreRefused()
    {
        Assert.Throws<ArgumentException>(() => new ApiKeyAuthenticationProvider(" "));
        Assert.Throws<ArgumentException>(() => new BearerTokenAuthenticationProvider(""));
        Assert.Throws<ArgumentNullException>(() => new BearerTokenAuthenticationProvider((Func<CancellationToken, Task<string>>)null!));
    }
}
