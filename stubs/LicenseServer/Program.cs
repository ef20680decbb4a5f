// Stand-in for the licence server, which can't be had here. It answers every endpoint that
// LicenseServerUserClient calls so that the client's example runs against it. Being a licence
// server's stand-in it always refuses: no licence, no add-on, no availability, every consumption
// unsuccessful, no branch. It requires a bearer token that is a JWT; it reads the payload without
// checking the signature, answers the token's claims and derives the account ids from them.
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using Microsoft.AspNetCore.Mvc;
using BrameVel.LicenseServer.Core.REST;

var app = WebApplication.CreateBuilder(args).Build();

var user = app.MapGroup("api/user");
user.AddEndpointFilter(async (context, next) =>
{
    var claims = ReadBearerClaims(context.HttpContext.Request);
    if (claims == null)
        return Results.Unauthorized();
    context.HttpContext.Items["claims"] = claims;
    var routeAccount = context.HttpContext.GetRouteValue("accountId") as string;
    if (routeAccount != null && routeAccount != Claim(claims, "int_account_id"))
        return Results.StatusCode(StatusCodes.Status403Forbidden);
    return await next(context);
});

user.MapGet("General/Claims", (HttpContext http) => (List<LicenseClaim>)http.Items["claims"]!);
user.MapMethods("General/Test", ["GET", "HEAD"], () => Results.Json("OK"));

var licensing = user.MapGroup("{accountId}/Licensing");
licensing.MapGet("AvailableLicenses", () => Array.Empty<AvailableLicense>());
licensing.MapGet("AvailableAddOns", () => Array.Empty<AvailableAddOn>());
licensing.MapGet("Usage/Availability", (Guid accountId) => NoAvailability(accountId));
licensing.MapPost("Usage/Consume", (Guid accountId, ConsumptionRequest request) => new ConsumptionResponse
{
    AccountId = accountId,
    AccountUserId = request.AccountUserId,
    ComputerId = request.ComputerId,
    LicenseId = request.LicenseId,
    Successful = false,
    ErrorMessage = $"No licence {request.LicenseId} is available to user {request.AccountUserId} on computer {request.ComputerId?.ToString() ?? "(none)"}.",
});
licensing.MapGet("AvailableBranches", () => Array.Empty<AvailableBranchDto>());
licensing.MapGet("AvailableBranches/{computerId:guid}", () => Array.Empty<AvailableBranchDto>());
licensing.MapGet("Branch", () => Results.NotFound("No branch is available."));
licensing.MapGet("NextBranch", () => Results.NotFound("No branch is available."));
licensing.MapGet("Usage/Rendering/Cloud", (Guid accountId, Guid computerId) => NoAvailability(accountId));
licensing.MapPost("Usage/Rendering/Cloud/{computerId:guid}", (Guid accountId, Guid computerId, [FromBody] int amount) =>
    Refused(accountId, computerId, $"No cloud rendering credits for {amount} on computer {computerId}."));
licensing.MapGet("Usage/Rendering/AI", (Guid accountId) => NoAvailability(accountId));
licensing.MapPost("Usage/Rendering/AI", (Guid accountId, [FromBody] int amount) =>
    Refused(accountId, null, $"No AI rendering credits for {amount}."));

app.Run();

static UsageAvailabilityResponse NoAvailability(Guid accountId) =>
    new() { AccountId = accountId, AsOf = DateTimeOffset.UtcNow };

static ConsumptionResponse Refused(Guid accountId, Guid? computerId, string message) =>
    new() { AccountId = accountId, ComputerId = computerId, Successful = false, ErrorMessage = message };

static string? Claim(List<LicenseClaim> claims, string type) => claims.FirstOrDefault(c => c.Type == type)?.Value;

// The token's claims (arrays give one claim an element), then the ids this server keeps for them.
static List<LicenseClaim>? ReadBearerClaims(HttpRequest request)
{
    var header = request.Headers.Authorization.ToString();
    if (!header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase))
        return null;
    var parts = header["Bearer ".Length..].Trim().Split('.');
    if (parts.Length != 3)
        return null;
    JsonElement payload;
    try
    {
        var base64 = parts[1].Replace('-', '+').Replace('_', '/');
        payload = JsonDocument.Parse(Convert.FromBase64String(base64.PadRight(base64.Length + (4 - base64.Length % 4) % 4, '='))).RootElement;
    }
    catch (Exception e) when (e is FormatException or JsonException)
    {
        return null;
    }
    if (payload.ValueKind != JsonValueKind.Object)
        return null;

    var claims = new List<LicenseClaim>();
    foreach (var property in payload.EnumerateObject())
    {
        var values = property.Value.ValueKind == JsonValueKind.Array ? property.Value.EnumerateArray().ToArray() : [property.Value];
        claims.AddRange(values.Select(v => new LicenseClaim
        {
            Type = property.Name,
            Value = v.ValueKind == JsonValueKind.String ? v.GetString()! : v.GetRawText()
        }));
    }

    var account = Claim(claims, "account_id") ?? Claim(claims, "sub") ?? "";
    var accountUser = Claim(claims, "sub") ?? Claim(claims, "email") ?? "";
    claims.Add(new LicenseClaim { Type = "int_account_id", Value = DerivedId("account", account).ToString() });
    claims.Add(new LicenseClaim { Type = "int_account_user_id", Value = DerivedId("user", account + "/" + accountUser).ToString() });
    claims.Add(new LicenseClaim { Type = "int_account_name", Value = Claim(claims, "account_name") ?? $"Account {account}" });
    return claims;
}

static Guid DerivedId(string kind, string value) => new(MD5.HashData(Encoding.UTF8.GetBytes(kind + ":" + value)));
