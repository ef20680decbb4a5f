using BrameVel.LicenseServer.Core.DTOs.Admin.License;
using TypeGen.Core.TypeAnnotations;

namespace BrameVel.LicenseServer.Core.DTOs.Admin.Transfer;

/// <summary>
/// A computer's entitlement being moved from its old entitlement to one on the new account.
/// </summary>
[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class ComputerEntitlementTransferObject
{
    public Guid ComputerEntitlementId { get; set; }
    public Guid ComputerId { get; set; }
    public Guid OldEntitlementId { get; set; }
    public Guid NewEntitlementId { get; set; }
    public Guid? NewUserId { get; set; }
    public Guid? OldUserId { get; set; }
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class ComputerEntitlementTransferValidation : ComputerEntitlementTransferObject
{
    public bool IsErrored { get; set; }
    public bool IsWarning { get; set; }
    public string? Message { get; set; }
}

/// <summary>
/// One computer's options when selecting a new target account for a transfer — used both as
/// a standalone account computer (ComputerOptions below) and as a child of a new-user option
/// (NewUserOption).
/// </summary>
[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class ComputerOptions
{
    public Guid Id { get; set; }
    public string Name { get; set; } = null!;
    public string OriginalAccountName { get; set; } = null!;
    public string NewAccountName { get; set; } = null!;
    public EntitlementOptions Entitlements { get; set; } = null!;
    public NewUserOption[] Users { get; set; } = [];
    public bool Selected { get; set; } = false;
}

/// <summary>
/// The server's raw representation of a computer being transferred -- what is sent to the server.
/// Overall the computer is moving to an new account. However if the account is a personal account
/// and a user is being transferred then the user must indicate the permissions to give to the computer.
/// The user is equipped with the PersonalAccountUserOwner role, but before the user leaves this account
/// to join a new account, the user must be assigned the appropriate permission role to allow the computer
/// to access the account.
/// </summary>
[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class ComputerTransferObject
{
    public Guid ComputerId { get; set; }
    public Guid OldAccountId { get; set; }
    public Guid NewAccountId { get; set; }
    public Guid? OldUserId { get; set; }
    public Guid? NewUserId { get; set; }

    /// <summary>
    /// Most computers will not have an entitlement, this property is only set if the computer has one.
    /// </summary>
    public ComputerEntitlementTransferObject? Entitlement { get; set; }
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class ComputerTransferValidation : ComputerTransferObject
{
    public bool IsErrored { get; set; }
    public bool IsWarning { get; set; }
    public string? Message { get; set; }

    /// <summary>
    /// For show only, used by the forms to determine if the computer has an entitlement, this value is not set
    /// in the transfer. If there is no entitlement determined in the options then this value is null.
    /// </summary>
    public ComputerEntitlementTransferValidation? Entitlement { get; set; }
}

/// <summary>
/// EntitlementOption that represents the original not the new. The result of the transfer is to
/// create a new computer entitlement that points to an entitlement on the new account. Therefore
/// this is the original entitlement as it existed.
/// </summary>
[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class EntitlementOption
{
    public Guid Id { get; set; }
    public string Name { get; set; } = null!;
    public LicenseType LicenseType { get; set; }
    public int Count { get; set; }
    public Guid? ComputerEntitlementId { get; set; }
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class EntitlementOptions
{
    /// <summary>
    /// Represents the entitlement as it existed on the computer.
    /// </summary>
    public EntitlementOption OriginalEntitlement { get; set; } = null!;
    public NewEntitlementOption[] New { get; set; } = [];
    public bool Selected { get; set; } = false;
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class NewEntitlementOption : EntitlementOption
{
    public int Available { get; set; }
    public bool IsSame { get; set; }
    public bool IsUpgrade { get; set; }
    public bool IsDowngrade { get; set; }
    public string? Message { get; set; }
    public bool Selected { get; set; } = false;
}

/// <summary>
/// NewUserOption represents the current user indicating the permissions to give to the computer on the new account.
/// Normally this is the same permissions they have now... on their personal account.
/// </summary>
[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class NewUserOption
{
    public Guid Id { get; set; }
    public string Name { get; set; } = null!;
    public string Permissions { get; set; } = null!;
    public bool Selected { get; set; }
}

/// <summary>
/// UserOptions represents the options that the user has to make their transfer.
/// </summary>
[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class UserOptions
{
    public Guid Id { get; set; }
    public string Name { get; set; } = null!;
    public string OriginalAccountName { get; set; } = null!;
    public string NewAccountName { get; set; } = null!;

    /// <summary>
    /// NewUserOptions will be empty if this is a company account. If this is a personal account
    /// then the user will have the options to select what permissions they wish to give to their computer.
    /// </summary>
    public NewUserOption[] NewUserOptions { get; set; } = [];
    public ComputerOptions[] ComputerOptions { get; set; } = [];
}

/// <summary>
/// The starting object that is sent to the server for a user transfer.
/// </summary>
[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class UserTransferObject
{
    public Guid OldAccountId { get; set; }
    public Guid NewAccountId { get; set; }
    public Guid DefaultUserId { get; set; }
    public ComputerTransferObject[] Computers { get; set; } = [];
}

[ExportTsInterface(OutputDir = "../com.bramevel.licenseserver.client/src/gen/dtos/admin/transfer")]
public class UserTransferValidation : UserTransferObject
{
    public bool IsErrored { get; set; }
    public bool IsWarning { get; set; }
    public string? Message { get; set; }
    public ComputerTransferValidation[] Computers { get; set; } = [];
}
