/*
 * Not-found failure that sets StatusCode to 404 in every constructor except the parameterless one.
 * It can also name the missing resource type and id.
 */
namespace BrameVel.LicenseServer.Client.Core.Exceptions;

public class ResourceNotFoundException : LicenseServerException
{
    public string? ResourceType { get; set; }
    public string? ResourceId { get; set; }
    
    public ResourceNotFoundException()
    {
    }
    
    public ResourceNotFoundException(string message) : base(message, 404)
    {
    }
    
    public ResourceNotFoundException(string message, Exception innerException) : base(message, innerException)
    {
        StatusCode = 404;
    }

    /// <summary>
    /// For example, ("License", "42") gives the message "License with ID '42' was not found" and
    /// status 404.
    /// </summary>
    public ResourceNotFoundException(string resourceType, string resourceId)
        : base($"{resourceType} with ID '{resourceId}' was not found", 404)
    {
        ResourceType = resourceType;
        ResourceId = resourceId;
    }
}
