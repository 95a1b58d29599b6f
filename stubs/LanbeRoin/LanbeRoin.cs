// Stand-in for LanbeRoin.exe, the sign-in program (a sign-in service: plain stand-in). Started as
// LanbeRoin.exe "<account server url>" ["<user id>"], it signs in at the stand-in account server with the user (the
// argument, or LANBEROIN_USER) and LANBEROIN_PASSWORD, then prints the login data (the session cookies) on its first
// line and an error text, if any, on its second.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;

static class LanbeRoin
{
    static int Main(string[] args)
    {
        string user = args.Length > 1 && !string.IsNullOrEmpty(args[1]) ? args[1] : Environment.GetEnvironmentVariable("LANBEROIN_USER");
        string password = Environment.GetEnvironmentVariable("LANBEROIN_PASSWORD");
        try
        {
            if (args.Length == 0 || string.IsNullOrEmpty(user) || password == null)
            {
                throw new ArgumentException("usage: LanbeRoin.exe <account server> [user], with LANBEROIN_USER and LANBEROIN_PASSWORD set");
            }
            var request = (HttpWebRequest)WebRequest.Create(args[0].TrimEnd('/') + "/authenticateApi/login");
            request.Method = "POST";
            request.ContentType = "application/json";
            request.CookieContainer = new CookieContainer();
            byte[] body = Encoding.UTF8.GetBytes("{\"email\":\"" + user.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\",\"password\":\"" + password.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"}");
            using (Stream stream = request.GetRequestStream())
            {
                stream.Write(body, 0, body.Length);
            }
            using (var response = (HttpWebResponse)request.GetResponse())
            {
                Console.WriteLine(string.Join("; ", response.Cookies.Cast<Cookie>().Select(c => c.Name + "=" + c.Value)));
                Console.WriteLine();
            }
            return 0;
        }
        catch (Exception e)
        {
            Console.WriteLine();
            Console.WriteLine(e.Message);
            return 1;
        }
    }
}
