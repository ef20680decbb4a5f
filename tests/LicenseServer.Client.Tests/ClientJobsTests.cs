using System.Net;
using System.Text.Json;
using BrameVel.LicenseServer.Client.Core.Authentication;
using BrameVel.LicenseServer.Client.Core.Exceptions;
using BrameVel.LicenseServer.Client.User;
using BrameVel.LicenseServer.Client.User.Options;
using BrameVel.LicenseServer.Core.DTOs;
using BrameVel.LicenseServer.Core.DTOs.Admin.Computer;
using BrameVel.LicenseServer.Core.REST;

namespace LicenseServer.Client.Tests;

/// <summary>One test for each job of the licence-server client (shared/gaps.md, jobs 1 to 8).</summary>
public class ClientJobsTests
{
    private readonly FakeServer _server = new();

    [Fact]
    public async Task Job1_ClientsBuiltFromAUrlCallThatServerWithTheirCredentials()
    {
        using var server = new LoopbackServer();
        var clients = new[]
        {
            new LicenseServerUserClient(server.BaseUrl, "fixed-token"),
            new LicenseServerUserClient(server.BaseUrl, _ => Task.FromResult<string?>("provided-token")),
            new LicenseServerUserClient(new LicenseServerUserClientOptions
            {
                BaseUrl = server.BaseUrl,
                AuthenticationProvider = new BearerTokenAuthenticationProvider("options-token")
            }),
        };

        foreach (var client in clients)
        {
            using (client)
            {
                Assert.Equal("Acme", (await client.ContextManager.GetContextAsync()).AccountName);
            }
        }

        Assert.Equal(["Bearer fixed-token", "Bearer provided-token", "Bearer options-token"], server.Authorizations);
    }

    [Fact]
    public void Job1_MissingBaseUrlOrProviderIsRefused()
    {
        Assert.Throws<ArgumentException>(() => new LicenseServerUserClient(
            new LicenseServerUserClientOptions { AuthenticationProvider = new ApiKeyAuthenticationProvider("k") }));
        Assert.Throws<ArgumentException>(() => new LicenseServerUserClient(
            new LicenseServerUserClientOptions { BaseUrl = "http://licenses.test/" }));
        Assert.Throws<ArgumentNullException>(() => new LicenseServerUserClient((LicenseServerUserClientOptions)null!));
        Assert.Throws<ArgumentNullException>(() => new LicenseServerUserClient(new HttpClient(), null!));
    }

    [Fact]
    public async Task Job2_UserContextIsLoadedFromTheClaims()
    {
        using var client = _server.CreateClient();

        var context = await client.ContextManager.GetContextAsync();

        Assert.Equal(FakeServer.AccountId, context.AccountId);
        Assert.Equal(FakeServer.UserId, context.UserId);
        Assert.Equal("Acme", context.AccountName);
        Assert.Equal("ann@example.com", context.Email);
        Assert.Equal("Ann", context.Name);
        Assert.Equal("admin\r\nuser", context.Claims["role"]);
        Assert.Equal("/api/user/General/Claims", Assert.Single(_server.Paths));
    }

    [Fact]
    public async Task Job3_GeneralReturnsClaimsAndTestsTheConnection()
    {
        _server.Respond = _ => (HttpStatusCode.OK, "\"pong\"");
        using var client = _server.CreateClient();

        var claims = await client.General.GetClaimsAsync();
        var test = await client.General.TestAsync();

        Assert.Equal(7, claims.Length);
        Assert.Equal("int_account_id", claims[0].Type);
        Assert.Equal("pong", test);
        Assert.Equal("/api/user/General/Test", _server.Paths.Last());
    }

    [Fact]
    public async Task Job4_LicensingCallsTheAccountsEndpoints()
    {
        var branch = "{\"id\":\"33333333-3333-3333-3333-333333333333\",\"name\":\"Stable\",\"branchName\":\"stable\"}";
        _server.Respond = request => request.RequestUri!.AbsolutePath switch
        {
            var p when p.EndsWith("/AvailableLicenses") => (HttpStatusCode.OK, "[{\"id\":\"44444444-4444-4444-4444-444444444444\",\"name\":\"Pro\",\"seatCount\":3}]"),
            var p when p.EndsWith("/AvailableAddOns") => (HttpStatusCode.OK, "[{\"id\":\"55555555-5555-5555-5555-555555555555\",\"name\":\"Cloud\"}]"),
            var p when p.EndsWith("/Usage/Availability") => (HttpStatusCode.OK, "{\"availablities\":[{\"licenseName\":\"Pro\",\"used\":1,\"total\":3}]}"),
            var p when p.EndsWith("/Usage/Consume") => (HttpStatusCode.OK, "{\"successful\":true,\"consumed\":2}"),
            var p when p.Contains("/AvailableBranches") => (HttpStatusCode.OK, "[" + branch + "]"),
            _ => (HttpStatusCode.OK, branch),
        };
        using var client = _server.CreateClient();
        var computer = Guid.Parse("66666666-6666-6666-6666-666666666666");
        var prefix = $"/api/user/{FakeServer.AccountId}/Licensing/";

        Assert.Equal("Pro", Assert.Single(await client.Licensing.GetAvailableLicensesAsync()).Name);
        Assert.Equal("Cloud", Assert.Single(await client.Licensing.GetAvailableAddOnsAsync()).Name);
        Assert.Equal(3, Assert.Single((await client.Licensing.GetUsageAvailabilityAsync(computer)).Availablities).Total);
        Assert.True((await client.Licensing.ConsumeUsageAsync(Guid.Empty, 2)).Successful);
        Assert.Equal("stable", Assert.Single(await client.Licensing.GetAvailableBranches()).BranchName);
        Assert.Single(await client.Licensing.GetAvailableBranches(computer));
        Assert.Equal("Stable", (await client.Licensing.GetBranch(branchName: "stable"))!.Name);
        Assert.Equal("Stable", (await client.Licensing.GetNextBranch(branchName: "beta"))!.Name);

        Assert.Equal(
        [
            "/api/user/General/Claims",
            prefix + "AvailableLicenses",
            prefix + "AvailableAddOns",
            prefix + $"Usage/Availability?computerId={computer}",
            prefix + "Usage/Consume",
            prefix + "AvailableBranches",
            prefix + $"AvailableBranches/{computer}",
            prefix + "Branch?branchName=stable",
            prefix + "NextBranch?branchName=beta",
        ], _server.Paths);
    }

    [Fact]
    public async Task Job5_RenderingChecksAndConsumesCloudAndAiCredits()
    {
        _server.Respond = request => request.Method == HttpMethod.Post
            ? (HttpStatusCode.OK, "{\"successful\":true}")
            : (HttpStatusCode.OK, "{\"availablities\":[]}");
        using var client = _server.CreateClient();
        var computer = Guid.NewGuid();
        var prefix = $"/api/user/{FakeServer.AccountId}/Licensing/Usage/Rendering/";

        Assert.Empty((await client.Rendering.GetCloudRenderAvailabilityAsync(computer)).Availablities);
        Assert.True((await client.Rendering.ConsumeCloudRenderAsync(computer, 4)).Successful);
        Assert.Empty((await client.Rendering.GetAiRenderAvailabilityAsync()).Availablities);
        Assert.True((await client.Rendering.ConsumeAiRenderAsync()).Successful);

        Assert.Equal(
        [
            "/api/user/General/Claims",
            prefix + $"Cloud?computerId={computer}",
            prefix + $"Cloud/{computer}",
            prefix + "AI",
            prefix + "AI",
        ], _server.Paths);
        Assert.Equal(["4", "1"], _server.Requests.Where(r => r.Body != null).Select(r => r.Body));
    }

    [Fact]
    public async Task Job6_RequestsCarryTheBearerTokenOrTheApiKey()
    {
        using (var client = _server.CreateClient(new BearerTokenAuthenticationProvider("abc")))
        {
            await client.General.TestAsync();
        }
        using (var client = _server.CreateClient(new ApiKeyAuthenticationProvider("key-1")))
        {
            await client.General.TestAsync();
        }

        var bearer = _server.Requests[0].Request;
        var apiKey = _server.Requests[1].Request;
        Assert.Equal("Bearer", bearer.Headers.Authorization!.Scheme);
        Assert.Equal("abc", bearer.Headers.Authorization.Parameter);
        Assert.Equal("key-1", Assert.Single(apiKey.Headers.GetValues("X-API-Key")));
        Assert.Null(apiKey.Headers.Authorization);
    }

    [Fact]
    public async Task Job7_FailedCallsRaiseTheMatchingException()
    {
        _server.Respond = _ => (HttpStatusCode.Unauthorized, "no token");
        using var client = _server.CreateClient();

        var error = await Assert.ThrowsAsync<AuthenticationException>(() => client.Licensing.GetAvailableLicensesAsync());

        Assert.Equal(401, error.StatusCode);
        Assert.Contains("no token", error.Message);
    }

    [Fact]
    public async Task Job8_DtosFollowTheirRulesAndTheClientSendsCamelCaseJson()
    {
        _server.Respond = _ => (HttpStatusCode.OK, "{\"successful\":false}");
        using var client = _server.CreateClient();
        var license = Guid.Parse("77777777-7777-7777-7777-777777777777");

        await client.Licensing.ConsumeUsageAsync(license, 1);

        var body = JsonDocument.Parse(_server.Requests.Last().Body!).RootElement;
        Assert.Equal(license, body.GetProperty("licenseId").GetGuid());
        Assert.Equal(FakeServer.UserId, body.GetProperty("accountUserId").GetGuid());
        Assert.Equal(1, body.GetProperty("consumptionRequested").GetInt32());
        var availability = new LicenseAvailability { LicenseId = license, AccountUserId = FakeServer.UserId };
        Assert.Equal($"{license}_{FakeServer.UserId}", availability.Id);
        Assert.Equal(["Cloud", "AI"], new AccountsCreatedDto { AddOnsRaw = "Cloud,AI" }.AddOns);
        Assert.Empty(new AccountsCreatedDto().AddOns);
        var computer = new ComputerDto { Entitlements = [new ComputerEntitlementDto { LicenseName = "Pro" }] };
        Assert.Contains("\"entitlements\":[{", JsonSerializer.Serialize(computer, new JsonSerializerOptions(JsonSerializerDefaults.Web)));
    }
}
