namespace Elnono.Login.Integration;

/// <summary>The payment service of an environment: its API and its web pages.</summary>
public class PaymentUrls
{
	public string Api { get; set; } = string.Empty;
	public string Web { get; set; } = string.Empty;
}
