using Meziantou.Framework.Win32;
using System;
using System.Buffers;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Net.Sockets;
using System.Security.Claims;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
namespace Elnono.Login.Utils;
public class MzWebUtils
{
	/// <summary>
	/// Whether we can access the Identity Agreement servers.
	/// </summary>
	/// <param name="token">Cancellation Token</param>
	/// <returns></returns>
	public static async Task<bool> CanConnectToFlex(CancellationToken token = default)
	{
		try
		{
			using HttpClient httpClient = new();
			httpClient.BaseAddress = new(ObvitecAccountLogin.Ref.Urls.Login);
			httpClient.Timeout = TimeSpan.FromMilliseconds(1750);
			using HardenedHttpResponse rsp = await httpClient.SendHardenedAsync(new(HttpMethod.Get, ".well-known/openid-configuration"), maxRetries: 2, cancellationToken: token);
			return rsp.IsSuccessStatusCode;
		}
		catch
		{
			return false;
		}
	}
	/// <summary>
	/// Whether we can access the Download Center.
	/// </summary>
	/// <param name="token">Cancellation Token</param>
	/// <returns></returns>
	public static async Task<bool> CanConnectToDownloadCenter(CancellationToken token = default)
	{
		try
		{
			using HttpClient httpClient = new();
			httpClient.BaseAddress = new(ObvitecAccountLogin.Ref.Urls.ImportUpdatedData);
			httpClient.Timeout = TimeSpan.FromSeconds(3);
			using HardenedHttpResponse rsp = await httpClient.SendHardenedAsync(new(HttpMethod.Head, "basefiles/ImportData_V2.txt"), maxRetries: 0, cancellationToken: token);
			return rsp.IsSuccessStatusCode;
		}
		catch
		{
			return false;
		}
	}
	/// <summary>
	/// Whether we can access the Release Notes.
	/// </summary>
	/// <param name="token">Cancellation Token</param>
	/// <returns></returns>
	public static async Task<bool> CanConnectToReleaseNotes(CancellationToken token = default)
	{
		try
		{
			using HttpClient httpClient = new();
			httpClient.BaseAddress = new(ObvitecAccountLogin.Ref.Urls.ReleaseNotes);
			httpClient.Timeout = TimeSpan.FromSeconds(3);
			using HardenedHttpResponse rsp = await httpClient.SendHardenedAsync(new(HttpMethod.Get, "posts"), maxRetries: 0, cancellationToken: token);
			return rsp.IsSuccessStatusCode;
		}
		catch
		{
			return false;
		}
	}
	/// <summary>
	/// Whether we can access the Onboarding Server.
	/// </summary>
	/// <param name="token">Cancellation Token</param>
	/// <returns></returns>
	public static async Task<bool> CanConnectToOnboardingServer(CancellationToken token = default)
	{
		try
		{
			using HttpClient httpClient = new();
			httpClient.BaseAddress = new(ObvitecAccountLogin.Ref.Urls.OnboardingServer);
			httpClient.Timeout = TimeSpan.FromSeconds(3);
			using HardenedHttpResponse rsp = await httpClient.SendHardenedAsync(new(HttpMethod.Get, "/"), maxRetries: 0, cancellationToken: token);
			return rsp.IsSuccessStatusCode;
		}
		catch
		{
			return false;
		}
	}
	/// <summary>
	/// Whether we can access the License Server.
	/// </summary>
	/// <param name="token">Cancellation Token</param>
	/// <returns></returns>
	public static async Task<bool> CanConnectToLicenseServer(CancellationToken token = default)
	{
		try
		{
			using HttpClient httpClient = new();
			httpClient.BaseAddress = new(ObvitecAccountLogin.Ref.Urls.LicenseServer);
			httpClient.Timeout = TimeSpan.FromMilliseconds(1750);
			using HardenedHttpResponse rsp = await httpClient.SendHardenedAsync(new(HttpMethod.Head, "api/user/General/Test"), maxRetries: 0, cancellationToken: token);
			return rsp.IsSuccessStatusCode;
		}
		catch
		{
			return false;
		}
	}
	/// <summary>
	/// Whether we can access the Rendering Service.
	/// </summary>
	/// <param name="token">Cancellation Token</param>
	/// <returns></returns>
	public static async Task<bool> CanConnectToRendering(CancellationToken token = default)
	{
		try
		{
			using HttpClient httpClient = new();
			httpClient.BaseAddress = new(ObvitecAccountLogin.Ref.Urls.RenderingService);
			httpClient.Timeout = TimeSpan.FromMilliseconds(1750);
			using HardenedHttpResponse rsp = await httpClient.SendHardenedAsync(new(HttpMethod.Get, "api/ping"), maxRetries: 1, cancellationToken: token);
			return rsp.IsSuccessStatusCode;
		}
		catch
		{
			return false;
		}
	}
	/// <summary>
	/// Whether we can connect to the passed url using the method.<para/>
	/// If no method is provided, we use the Head method.
	/// </summary>
	/// <param name="url"></param>
	/// <param name="method"></param>
	/// <param name="maxRetries"></param>
	/// <param name="timeOut"></param>
	/// <param name="token"></param>
	/// <returns></returns>
	public static async Task<bool> CanConnect(string url, HttpMethod? method = null, int maxRetries = 2, TimeSpan? timeOut = default, CancellationToken token = default)
	{
		try
		{
			method ??= HttpMethod.Head;
			using HttpClient httpClient = new();
			httpClient.Timeout = timeOut ?? TimeSpan.FromMilliseconds(1750);
			using HardenedHttpResponse rsp = await httpClient.SendHardenedAsync(new(method, url), maxRetries: maxRetries, cancellationToken: token);
			return rsp.IsSuccessStatusCode;
		}
		catch
		{
			return false;
		}
	}
	/// <summary>
	/// Whether we can access Google.
	/// </summary>
	/// <param name="token">Cancellation Token</param>
	/// <returns></returns>
	public static async Task<bool> CanConnectToGoogle(CancellationToken token = default)
	{
		try
		{
			using HttpClient httpClient = new();
			httpClient.BaseAddress = new("https://google.com");
			httpClient.Timeout = TimeSpan.FromSeconds(2);
			using HardenedHttpResponse rsp = await httpClient.SendHardenedAsync(new(HttpMethod.Get, "/"), maxRetries: 3, cancellationToken: token);
			return rsp.IsSuccessStatusCode;
		}
		catch
		{
			return false;
		}
	}
	/// <summary>
	/// Returns a Flex-Token aware httpClient
	/// </summary>
	/// <returns></returns>
	public static HttpClient GetFlexClient(string? baseAddress = null, string? userAgent = null)
	{
		HttpClient httpClient = new(new FlexTokenHandler());
		if (!string.IsNullOrWhiteSpace(baseAddress) && Uri.TryCreate(baseAddress, UriKind.Absolute, out Uri? uri))
			httpClient.BaseAddress = uri;
		httpClient.DefaultRequestHeaders.Add("User-Agent", userAgent ?? "ElnonoDesktop/" + (System.Reflection.Assembly.GetAssembly(typeof(MzWebUtils))?.GetName()?.Version?.ToString() ?? "1.0.0.0"));
		return httpClient;
	}
}
class FlexTokenHandler : DelegatingHandler
{
	public FlexTokenHandler()
	{
		InnerHandler = new HttpClientHandler();
	}
	public FlexTokenHandler(HttpClientHandler handler) : base(handler)
	{
	}
	protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
	{
		string? token = await ObvitecAccountLogin.Ref.GetToken();
		if (!string.IsNullOrWhiteSpace(token))
		{
			request.Headers.Authorization = new("Bearer", token);
		}
		return await base.SendAsync(request, cancellationToken);
	}
}
