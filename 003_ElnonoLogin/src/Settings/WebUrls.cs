using Elnono.Login.Integration;

namespace Elnono.Login.Settings;

/// <summary>
/// The servers of one environment. The environments ship with the library in
/// Settings/Environments.json; <see cref="ObvitecAccountLogin.GetUrlConfigs"/> reads them.
/// </summary>
public class WebUrls
{
	public string Name { get; set; } = string.Empty;
	public string Login { get; set; } = string.Empty;
	public string ImportUpdatedData { get; set; } = string.Empty;
	public string PostProcessorRequest { get; set; } = string.Empty;
	public string RenderingService { get; set; } = string.Empty;
	public string ReleaseNotes { get; set; } = string.Empty;
	public string OnboardingServer { get; set; } = string.Empty;
	public string LicenseServer { get; set; } = string.Empty;
	public PaymentUrls PaymentUrls { get; set; } = new();
}
