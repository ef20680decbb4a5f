namespace Elnono.Login;

/// <summary>The outcome of a sign-in: whether the user is now signed in.</summary>
public class LoggedInEventArgs(bool status) : EventArgs
{
	public bool Status { get; } = status;
}
