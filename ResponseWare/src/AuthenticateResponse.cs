/// <summary>
/// Response body holding the token returned by the authentication call.
/// </summary>
internal class AuthenticateResponse
{
    public string token;
}
