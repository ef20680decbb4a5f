/*
 * Base exception for license server failures. It carries an optional HTTP status code and request
 * id, which stay null unless a constructor that takes them is used.
 */
namespace BrameVel.LicenseServer.Client.Core.Exceptions;

public class LicenseServerException : Exception
{
    /// <summary>
    /// The public setter lets derived types fill this after base construction, as
    /// ResourceNotFoundException does.
    /// </summary>
    public int? StatusCode { get; set; }
    public string? RequestId { get; set; }
    
    public LicenseServerException()
    {
    }
    
    public LicenseServerException(string message) : base(message)
    {
    }
    
    public LicenseServerException(string message, Exception innerException) : base(message, innerException)
    {
    }

    public LicenseServerException(string message, int statusCode) : base(message)
    {
        StatusCode = statusCode;
    }

    public LicenseServerException(string message, int statusCode, string requestId) : base(message)
    {
        StatusCode = statusCode;
        RequestId = requestId;
    }
}
