using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Principal;

namespace Elnono.Login.Utils;

/// <summary>
/// The user signed in to the session the installer runs in, which may differ from the account
/// the installer runs as when it was started elevated with other credentials.
/// </summary>
public static class UserSessionHelper
{
	/// <summary>The user of this process's session; the process's own user when there is none.</summary>
	public static LoggedOnUser GetLoggedOnUser()
	{
		uint session = (uint)Process.GetCurrentProcess().SessionId;
		string? user = QuerySession(session, WtsUserName);
		if (string.IsNullOrEmpty(user))
			return new LoggedOnUser(WindowsIdentity.GetCurrent().User!);
		string? domain = QuerySession(session, WtsDomainName);
		return new LoggedOnUser(string.IsNullOrEmpty(domain) ? new NTAccount(user) : new NTAccount(domain, user));
	}

	/// <summary>Whether the identity is another account than the one this process runs as.</summary>
	public static bool IsDifferentUser(IdentityReference identity) =>
		!identity.Translate(typeof(SecurityIdentifier)).Equals(WindowsIdentity.GetCurrent().User);

	/// <summary>Gives the logged-on user full control of the folder and of what it holds.</summary>
	public static void EnsurePathAccess(string folder)
	{
		var directory = new DirectoryInfo(folder);
		DirectorySecurity security = directory.GetAccessControl();
		security.AddAccessRule(new FileSystemAccessRule(GetLoggedOnUser().Identity, FileSystemRights.FullControl,
			InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow));
		directory.SetAccessControl(security);
	}

	private const int WtsUserName = 5;
	private const int WtsDomainName = 7;

	private static string? QuerySession(uint session, int infoClass)
	{
		if (!WTSQuerySessionInformation(IntPtr.Zero, session, infoClass, out IntPtr buffer, out _))
			return null;
		try
		{
			return Marshal.PtrToStringUni(buffer);
		}
		finally
		{
			WTSFreeMemory(buffer);
		}
	}

	[DllImport("wtsapi32.dll", CharSet = CharSet.Unicode, SetLastError = true, EntryPoint = "WTSQuerySessionInformationW")]
	private static extern bool WTSQuerySessionInformation(IntPtr server, uint sessionId, int infoClass, out IntPtr buffer, out int bytes);

	[DllImport("wtsapi32.dll")]
	private static extern void WTSFreeMemory(IntPtr memory);
}

/// <summary>A user signed in to a session.</summary>
public record LoggedOnUser(IdentityReference Identity);
