/// <summary>
/// Request body holding the username and password sent to authenticate.
/// </summary>
internal class AuthenticateRequest
{
    public string username;
    public string password;
}
