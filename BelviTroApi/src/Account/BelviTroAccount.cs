/*
 * Signs in from a string of session cookies and keeps the resulting state in static members, so
 * every BelviTroAccount reads the same user. Authenticate parses the cookies and calls the account
 * service of the selected region through a new ApiRequestHandler. On success it stores the login
 * data, the cookies and the user read from the service, and the instance properties then map that
 * user to IAccount. The server properties build each address from the region currently selected in
 * RegionsServer, so they follow region changes and are null while no region is selected.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using Newtonsoft.Json;
using BelviTroApi.Servers;

namespace BelviTroApi.Account
{
    /// <summary>
    /// The account behind a sign-in: the login data (the account's session cookies, "name=value; ..."), the user it
    /// belongs to, and the addresses of the services of the selected region.
    /// </summary>
    public class BelviTroAccount : IAccount
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
        private const string CONTINUE_SESSION = "/authenticateApi/continueSession";
        private const string GET_USER = "/users/";

        /// <summary>
        /// Shared by all instances; the IAccount properties read it, so they need a successful
        /// Authenticate first.
        /// </summary>
        private static UserModel user;

        public static string LoginData { get; private set; }
        public static List<Cookie> LoginCookies { get; private set; }

        /// <summary>
        /// First login cookie whose name starts with A_T (I_T for IdentCookie); null before sign-in
        /// or when no name matches.
        /// </summary>
        public static Cookie AuthCookie { get { return LoginCookies?.FirstOrDefault(c => c.Name.StartsWith("A_T")); } }
        public static Cookie IdentCookie { get { return LoginCookies?.FirstOrDefault(c => c.Name.StartsWith("I_T")); } }

        public static string AccountServer { get { return RegionUrl("LORVONIA_ACCOUNT"); } }
        public static string GatewayServer { get { return RegionUrl("GLOBAL_JALRATIX"); } }
        public static string InstructorServer { get { return RegionUrl("POLLING"); } }
        public static string AnalyticsServer { get { return RegionUrl("ANALYTICS"); } }
        public static string ResponseWareServer { get { return RegionUrl("RESPONSEWARE"); } }
        public static string RemotePollServer { get { return RegionUrl("POLLING_SERVER"); } }
        // Only regions that still run the old ResponseWare server list it
        public static string OldResponseWareServer { get { return RegionUrl("OLD_RESPONSEWARE"); } }

        /// <summary>
        /// Null when no region is selected or the selected region has no URL table.
        /// </summary>
        private static string RegionUrl(string type)
        {
            return RegionsServer.SelectedRegion?.urls == null ? null : RegionsServer.SelectedRegion.GetUrl(type);
        }

        /// <summary> Signs in with the login data: continues its session if asked, then reads the user. </summary>
        public static bool Authenticate(string loginData, bool continueSession, out string userName)
        {
            userName = null;
            // With no login data or no account server, no request is tried.
            if (string.IsNullOrEmpty(loginData) || AccountServer == null)
            {
                return false;
            }

            try
            {
                // "A_T1=x; I_T1=y=z; junk" gives A_T1=x and I_T1=y=z, because each part is split
                // only at its first '=' and parts without one are dropped.
                List<Cookie> cookies = loginData.Split(';')
                    .Select(pair => pair.Split(new[] { '=' }, 2))
                    .Where(pair => pair.Length == 2)
                    .Select(pair => new Cookie(pair[0].Trim(), pair[1].Trim()))
                    .ToList();
                ApiRequestHandler handler = ApiRequestHandler.NewInstance(cookies.FirstOrDefault(c => c.Name.StartsWith("A_T")), cookies.FirstOrDefault(c => c.Name.StartsWith("I_T")), AccountServer);
                // The session is renewed under API version 01 before the user is read under
                // version 03.
                if (continueSession)
                {
                    handler.Request(AccountServer + CONTINUE_SESSION, "POST", "01", null);
                }
                user = JsonConvert.DeserializeObject<UserModel>(handler.Request(AccountServer + GET_USER, "GET", "03", null));
                // Login data and cookies are stored only after the user read returns, so a failed
                // request leaves the previous ones in place.
                LoginData = loginData;
                LoginCookies = cookies;
                userName = user.email;
                return true;
            }
            catch (Exception e)
            {
                logger.Error(e, "Authentication failed");
                return false;
            }
        }

        public string LorvoniaId { get { return user.id; } }
        public string Email { get { return user.email; } }
        public string FirstName { get { return user.firstName; } }
        public string LastName { get { return user.lastName; } }
        public string OrganizationName { get { return user.organization?.name; } }
        public string MarketType { get { return user.marketType; } }
        /// <summary>
        /// Sums the seats of licenses that have not expired: 5 and 10 valid plus 3 expired gives
        /// 15. The result is 0 when the user has no license list.
        /// </summary>
        public int SeatCount { get { return user.licenses?.Where(l => !l.isExpired).Sum(l => l.seats) ?? 0; } }

        private class UserModel
        {
            public string id;
            public string email;
            public string firstName;
            public string lastName;
            public string marketType;
            public OrganizationModel organization;
            public List<LicenseModel> licenses;
        }

        private class OrganizationModel
        {
            public string id;
            public string name;
        }

        private class LicenseModel
        {
            public int seats;
            public bool isExpired;
        }
    }
}
