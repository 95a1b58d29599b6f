/*
 * Read-only view of the signed-in user that callers display, separate from how the sign-in
 * happened.
 */
namespace BelviTroApi.Account
{
    /// <summary> The signed-in user. </summary>
    public interface IAccount
    {
        string LorvoniaId { get; }
        string Email { get; }
        string FirstName { get; }
        string LastName { get; }
        string OrganizationName { get; }
        string MarketType { get; }
        int SeatCount { get; }
    }
}
