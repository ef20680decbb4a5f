using System.IO;
using System.Reflection;
using System.Text;
using System.Text.Json;
using System.Windows;
using Elnono.Login.Settings;
using Meziantou.Framework.Win32;

namespace Elnono.Login;

/// <summary>
/// The user's account with the sign-in service of the current environment. Signing in shows the
/// service's page in a window holding a <see cref="LoginControl"/>; the access token it hands back
/// is kept in the Windows Credential Manager under the signed-in user's name.
/// </summary>
public class ObvitecAccountLogin
{
	// A generic credential holds at most 2560 bytes (1280 UTF-16 characters), so the token is
	// kept in parts: "<target>", "<target>:1", "<target>:2", ...
	private const int CredentialPartLength = 1200;

	private static readonly string SettingsFolder =
		Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Elnono", "Login");

	private static readonly string EnvironmentFile = Path.Combine(SettingsFolder, "environment.txt");

	/// <summary>The one shared instance (after the fields its constructor reads).</summary>
	public static ObvitecAccountLogin Ref { get; } = new();

	private readonly WebUrls[] _urlConfigs;

	private ObvitecAccountLogin()
	{
		using Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("Elnono.Login.Settings.Environments.json")!;
		_urlConfigs = JsonSerializer.Deserialize<WebUrls[]>(stream, JsonSerializerOptions.Web)!;
		string? saved = File.Exists(EnvironmentFile) ? File.ReadAllText(EnvironmentFile).Trim() : null;
		Urls = _urlConfigs.FirstOrDefault(u => u.Name == saved) ?? _urlConfigs[0];
	}

	/// <summary>The servers of the current environment.</summary>
	public WebUrls Urls { get; private set; }

	/// <summary>The folder the sign-in page's browser keeps its data in.</summary>
	internal static string BrowserDataFolder => Path.Combine(SettingsFolder, "WebView2");

	private string CredentialTarget => $"Elnono.Login/{Urls.Name}";

	public WebUrls[] GetUrlConfigs() => _urlConfigs;

	/// <summary>
	/// Switches to the named environment and remembers it. A token from another sign-in service
	/// is not valid here, so changing the Login URL signs the user out.
	/// </summary>
	public void UseUrls(string? name)
	{
		WebUrls? next = _urlConfigs.FirstOrDefault(u => u.Name == name);
		if (next == null || next == Urls)
			return;
		if (next.Login != Urls.Login)
			Logout();
		Urls = next;
		Directory.CreateDirectory(SettingsFolder);
		File.WriteAllText(EnvironmentFile, next.Name);
	}

	/// <summary>The access token (a JWT), or null when signed out or when it has expired.</summary>
	public Task<string?> GetToken()
	{
		string? token = ReadStoredToken();
		if (token == null)
			return Task.FromResult<string?>(null);
		JsonElement? claims = ReadClaims(token);
		bool valid = claims?.TryGetProperty("exp", out JsonElement exp) == true && exp.TryGetInt64(out long expires)
			&& DateTimeOffset.FromUnixTimeSeconds(expires) > DateTimeOffset.UtcNow.AddSeconds(30);
		return Task.FromResult(valid ? token : null);
	}

	public async Task<bool> IsLoggedIn() => await GetToken() != null;

	/// <summary>
	/// Shows the sign-in page of the current environment and waits for the user; returns whether
	/// the user is signed in afterwards.
	/// </summary>
	public Task<bool> Login()
	{
		Application app = Application.Current;
		return app.Dispatcher.CheckAccess()
			? Task.FromResult(ShowLoginWindow(app.MainWindow))
			: app.Dispatcher.InvokeAsync(() => ShowLoginWindow(app.MainWindow)).Task;
	}

	private static bool ShowLoginWindow(Window? owner)
	{
		bool signedIn = false;
		var control = new LoginControl();
		var window = new Window
		{
			Title = "Sign in",
			Content = control,
			Width = 520,
			Height = 720,
			WindowStartupLocation = owner is { IsVisible: true } ? WindowStartupLocation.CenterOwner : WindowStartupLocation.CenterScreen,
			Owner = owner is { IsVisible: true } ? owner : null,
		};
		control.OnLoginStateChanged += (_, e) =>
		{
			signedIn = e.Status;
			window.Close();
		};
		window.ShowDialog();
		return signedIn;
	}

	/// <summary>Forgets the stored token.</summary>
	public void Logout()
	{
		for (int part = 0; CredentialManager.TryDeleteCredential(PartTarget(part)); part++)
		{
		}
	}

	/// <summary>The name of the signed-in user, as stored with the token.</summary>
	public string? GetUsernameFromCM() => CredentialManager.ReadCredential(CredentialTarget)?.UserName;

	/// <summary>The user's account id in the sales system, from the token's claims.</summary>
	public string? GetSfAccountId()
	{
		string? token = ReadStoredToken();
		JsonElement? claims = token == null ? null : ReadClaims(token);
		return claims?.TryGetProperty("sf_account_id", out JsonElement id) == true ? id.ToString() : null;
	}

	/// <summary>Keeps the token handed back by the sign-in service, under the user's name.</summary>
	internal void StoreToken(string accessToken)
	{
		Logout();
		JsonElement? claims = ReadClaims(accessToken);
		string userName = new[] { "email", "name", "sub" }
			.Select(c => claims?.TryGetProperty(c, out JsonElement v) == true ? v.ToString() : null)
			.FirstOrDefault(v => !string.IsNullOrWhiteSpace(v)) ?? Environment.UserName;
		for (int part = 0; part * CredentialPartLength < accessToken.Length; part++)
		{
			string chunk = accessToken.Substring(part * CredentialPartLength,
				Math.Min(CredentialPartLength, accessToken.Length - part * CredentialPartLength));
			CredentialManager.WriteCredential(PartTarget(part), userName, chunk, CredentialPersistence.LocalMachine);
		}
	}

	private string PartTarget(int part) => part == 0 ? CredentialTarget : $"{CredentialTarget}:{part}";

	private string? ReadStoredToken()
	{
		var token = new StringBuilder();
		for (int part = 0; CredentialManager.ReadCredential(PartTarget(part)) is { } credential; part++)
			token.Append(credential.Password);
		return token.Length == 0 ? null : token.ToString();
	}

	/// <summary>The payload of a JWT, or null when the text is not one.</summary>
	private static JsonElement? ReadClaims(string jwt)
	{
		string[] parts = jwt.Split('.');
		if (parts.Length < 2)
			return null;
		try
		{
			string base64 = parts[1].Replace('-', '+').Replace('_', '/');
			byte[] payload = Convert.FromBase64String(base64.PadRight(base64.Length + (4 - base64.Length % 4) % 4, '='));
			return JsonDocument.Parse(payload).RootElement;
		}
		catch (Exception e) when (e is FormatException or JsonException)
		{
			return null;
		}
	}
}
