// Example: LicenseServerUserClient used as a caller would.
// Usage: dotnet run --project examples/LicenseClientExample -- <base URL> <bearer token>
using BrameVel.LicenseServer.Client.Core.Exceptions;
using BrameVel.LicenseServer.Client.User;

if (args.Length < 2)
{
    Console.Error.WriteLine("usage: LicenseClientExample <base URL> <bearer token>");
    return 2;
}

using var client = new LicenseServerUserClient(args[0], args[1]);
try
{
    Console.WriteLine($"Server:    {await client.General.TestAsync()}");

    var context = await client.ContextManager.GetContextAsync();
    Console.WriteLine($"User:      {context.Name} <{context.Email}> ({context.UserId})");
    Console.WriteLine($"Account:   {context.AccountName} ({context.AccountId})");

    var licenses = await client.Licensing.GetAvailableLicensesAsync();
    Console.WriteLine($"Licences:  {licenses.Length}" + string.Concat(licenses.Select(l => $"\n  {l.Name} ({l.SeatCount} seats)")));

    var addOns = await client.Licensing.GetAvailableAddOnsAsync();
    Console.WriteLine($"Add-ons:   {addOns.Length}" + string.Concat(addOns.Select(a => $"\n  {a.Name}")));

    var availability = await client.Licensing.GetUsageAvailabilityAsync();
    Console.WriteLine($"Usage:     {availability.Availablities.Length} licence(s) available" +
        string.Concat(availability.Availablities.Select(a => $"\n  {a.LicenseName}: {a.Used}/{a.Total} used")));

    var licenseId = licenses.FirstOrDefault()?.Id ?? Guid.NewGuid();
    var consumption = await client.Licensing.ConsumeUsageAsync(licenseId, 1, Guid.NewGuid());
    Console.WriteLine(consumption.Successful
        ? $"Consumed:  {consumption.Consumed} of licence {licenseId}"
        : $"Refused:   {consumption.ErrorMessage}");
    return 0;
}
catch (Exception e) when (e is LicenseServerException or HttpRequestException)
{
    var status = e is LicenseServerException server ? server.StatusCode : (int?)((HttpRequestException)e).StatusCode;
    Console.Error.WriteLine($"The licence server refused the request ({status}): {e.GetType().Name}: {e.Message}");
    return 1;
}
