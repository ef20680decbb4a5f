using System.IO;
using System.Net.Http;
using System.Net.Http.Json;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Serialization;
using System.Web;
using System.Windows.Controls;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;

namespace Elnono.Login;

/// <summary>
/// Shows the sign-in page of the current environment's sign-in service (OpenID Connect,
/// authorization code with PKCE) in a WebView2, exchanges the code it hands back for the tokens,
/// keeps the access token, and tells whether the user signed in.
/// </summary>
public class LoginControl : UserControl
{
	private const string ClientId = "elnono-desktop";
	private const string RedirectUri = "http://localhost/elnono-login/callback";
	private const string Scope = "openid profile email";

	private readonly WebView2 _webView = new();
	private OpenIdConfiguration? _configuration;
	private string? _codeVerifier;
	private string? _state;

	public event EventHandler<LoggedInEventArgs>? OnLoginStateChanged;

	public LoginControl()
	{
		Content = _webView;
		Loaded += OnLoaded;
	}

	/// <summary>The sign-in page opens as soon as the control is shown; a failure to open it ends the sign-in.</summary>
	private async void OnLoaded(object sender, System.Windows.RoutedEventArgs e)
	{
		Loaded -= OnLoaded;
		try
		{
			await StartLoginAsync();
		}
		catch (Exception ex)
		{
			LoginParameters.LogException(ex);
			OnLoginStateChanged?.Invoke(this, new LoggedInEventArgs(false));
		}
	}

	/// <summary>Opens the sign-in page; <see cref="OnLoginStateChanged"/> tells how it ended.</summary>
	public async Task StartLoginAsync()
	{
		using var http = new HttpClient { BaseAddress = new Uri(ObvitecAccountLogin.Ref.Urls.Login) };
		_configuration = await http.GetFromJsonAsync<OpenIdConfiguration>(".well-known/openid-configuration")
			?? throw new InvalidOperationException("The sign-in service has no OpenID configuration.");
		_codeVerifier = Base64Url(RandomNumberGenerator.GetBytes(32));
		_state = Base64Url(RandomNumberGenerator.GetBytes(16));
		string challenge = Base64Url(SHA256.HashData(Encoding.ASCII.GetBytes(_codeVerifier)));
		string url = _configuration.AuthorizationEndpoint
			+ (_configuration.AuthorizationEndpoint.Contains('?') ? "&" : "?")
			+ $"response_type=code&client_id={Uri.EscapeDataString(ClientId)}&redirect_uri={Uri.EscapeDataString(RedirectUri)}"
			+ $"&scope={Uri.EscapeDataString(Scope)}&state={_state}&code_challenge={challenge}&code_challenge_method=S256"
			+ "&prompt=login"; // the service's session cookie must not sign the last account back in

		if (_webView.CoreWebView2 == null)
		{
			var environment = await CoreWebView2Environment.CreateAsync(null, ObvitecAccountLogin.BrowserDataFolder);
			await _webView.EnsureCoreWebView2Async(environment);
			_webView.CoreWebView2!.NavigationStarting += OnNavigationStarting;
		}
		_webView.CoreWebView2!.Navigate(url);
	}

	private async void OnNavigationStarting(object? sender, CoreWebView2NavigationStartingEventArgs e)
	{
		if (!e.Uri.StartsWith(RedirectUri, StringComparison.OrdinalIgnoreCase))
			return;
		e.Cancel = true;
		bool signedIn = false;
		try
		{
			var query = HttpUtility.ParseQueryString(new Uri(e.Uri).Query);
			string? code = query["code"];
			if (code != null && query["state"] == _state)
			{
				ObvitecAccountLogin.Ref.StoreToken(await RedeemCodeAsync(code));
				signedIn = true;
			}
			else
			{
				LoginParameters.LogErrorMessage($"Sign-in failed: {query["error"] ?? "state mismatch"} {query["error_description"]}");
			}
		}
		catch (Exception ex)
		{
			LoginParameters.LogException(ex);
		}
		OnLoginStateChanged?.Invoke(this, new LoggedInEventArgs(signedIn));
	}

	private async Task<string> RedeemCodeAsync(string code)
	{
		using var http = new HttpClient();
		using var response = await http.PostAsync(_configuration!.TokenEndpoint, new FormUrlEncodedContent(new Dictionary<string, string>
		{
			["grant_type"] = "authorization_code",
			["code"] = code,
			["redirect_uri"] = RedirectUri,
			["client_id"] = ClientId,
			["code_verifier"] = _codeVerifier!,
		}));
		response.EnsureSuccessStatusCode();
		var tokens = await response.Content.ReadFromJsonAsync<TokenResponse>();
		return tokens?.AccessToken ?? throw new InvalidDataException("The sign-in service returned no access token.");
	}

	private static string Base64Url(byte[] bytes) => Convert.ToBase64String(bytes).TrimEnd('=').Replace('+', '-').Replace('/', '_');

	private sealed class OpenIdConfiguration
	{
		[JsonPropertyName("authorization_endpoint")]
		public string AuthorizationEndpoint { get; set; } = string.Empty;

		[JsonPropertyName("token_endpoint")]
		public string TokenEndpoint { get; set; } = string.Empty;
	}

	private sealed class TokenResponse
	{
		[JsonPropertyName("access_token")]
		public string? AccessToken { get; set; }
	}
}
