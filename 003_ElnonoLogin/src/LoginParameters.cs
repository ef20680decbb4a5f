using System.Diagnostics;

namespace Elnono.Login;

/// <summary>Where the sign-in library reports what went wrong: the trace listeners of the process.</summary>
public static class LoginParameters
{
	public static void LogException(Exception exception) => Trace.TraceError(exception.ToString());

	public static void LogErrorMessage(string message) => Trace.TraceError(message);
}
