/*
 * Signals that a usage request went beyond what is left. Requested and Available stay null unless
 * the three-argument constructor supplies both counts, such as 10 requested against 3 available.
 */
namespace BrameVel.LicenseServer.Client.Core.Exceptions;

public class UsageExceededException : LicenseServerException
{
    public int? Requested { get; set; }
    public int? Available { get; set; }
    
    public UsageExceededException()
    {
    }
    
    public UsageExceededException(string message) : base(message)
    {
    }
    
    public UsageExceededException(string message, Exception innerException) : base(message, innerException)
    {
    }

    public UsageExceededException(string message, int requested, int available) : base(message)
    {
        Requested = requested;
        Available = available;
    }
}
