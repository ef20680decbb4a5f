/*
 * Signals failed authentication. The status-code constructor lets HttpClientBase record 401 or 403
 * in the inherited StatusCode, while the other constructors leave it null.
 */
namespace BrameVel.LicenseServer.Client.Core.Exceptions;
public class AuthenticationException : LicenseServerException
{
    public AuthenticationException()
    {
    }
    
    public AuthenticationException(string message) : base(message)
    {
    }
    
    public AuthenticationException(string message, Exception innerException) : base(message, innerException)
    {
    }

    public AuthenticationException(string message, int statusCode) : base(message, statusCode)
    {
    }
}
