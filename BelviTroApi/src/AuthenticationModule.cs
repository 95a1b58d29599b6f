using NLog;
using System;
using System.Diagnostics;
using System.Linq;
using System.Text.RegularExpressions;
using BelviTroApi.Account;

namespace BelviTroApi
{
    /// <summary>
    ///   <para>Used to authenticate and provide an IAccount implementation.</para>
    /// </summary>
    public static class AuthenticationModule
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
        private static IAccount myAccount;

        /// <summary> Returns a have authenticated user or anonymous. </summary>
        public static IAccount MyAccount { get { return myAccount;}}

        /// <summary> Determines if  login is still valid for current user. </summary>
        /// <returns> True when prior authentication was completed. </returns>
        public static bool AffirmCredentials(string loginData)
        {
            string userName;
            bool result = BelviTroAccount.Authenticate(loginData, true, out userName);
            if (result)
            {
                myAccount = new BelviTroAccount(); // for now we are only expecting BelviTroAccounts. In the future this may change
            }
            return result;
        }

        public static Exception loginException = null;

        /// <summary> Pops up form to login Lorvonia Devices user credentials. </summary>
        public static void DoLogin(string userId, out string credentials)
        {
            loginException = null;
            credentials = runCommand("LanbeRoin.exe", BelviTroAccount.AccountServer, userId);
        }

        private static string runCommand(string executable, string accountServerUrl, string userId)
        {
            string response = string.Empty;
            string stdError = string.Empty;

            logger?.Trace("Launching Login form");
            string path = "unknown";
            try
            {
                path = AppDomain.CurrentDomain.BaseDirectory + executable;
                // prepare process
                Process cmd = new Process();
                cmd.StartInfo.FileName = AppDomain.CurrentDomain.BaseDirectory + executable;
                cmd.StartInfo.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory;
                cmd.StartInfo.Arguments = QuoteArgument(accountServerUrl) + " " + QuoteArgument(userId);
                cmd.StartInfo.UseShellExecute = false;
                cmd.StartInfo.RedirectStandardOutput = true;
                cmd.StartInfo.RedirectStandardError = true;

                // launch the process
                logger?.Trace("Starting Login Process");
                cmd.Start();

                // CPU-wait for the process to exit
                logger?.Trace("Entering login loop");
                while (!cmd.HasExited && response == "")
                {
                    response = cmd.StandardOutput.ReadLine();
                    stdError = cmd.StandardOutput.ReadLine();
                }
                logger?.Trace("Exiting login loop");

                // kill the process if it hasn't exited gracefully
                if (!cmd.HasExited)
                {
                    // after this operation, cmd.HasExited returns true
                    if (!cmd.WaitForExit(1000))
                    {
                        cmd.Kill();
                        logger?.Trace("Forced to kill login form");
                    }
                }

                if (!string.IsNullOrEmpty(stdError))
                {
                    logger?.Error("Received error output from login process\n" + stdError);
                }

            }
            catch (Exception e)
            {
                logger?.Error(e, $"AuthenticationModule.runCommand failed");
                loginException = new Exception($"Failed to launch \"{path}\"", e);
            }

            return response;
        }

        private static string QuoteArgument(string value)
        {
            if (string.IsNullOrEmpty(value) || value.IndexOfAny(new[] { ' ', '\t', '"' }) < 0)
            {
                return value;
            }

            string escaped = Regex.Replace(value, @"(\\*)""", @"$1$1\""");
            escaped = Regex.Replace(escaped, @"(\\+)$", @"$1$1");
            return "\"" + escaped + "\"";
        }

        /// <summary> Logout. </summary>
        /// <returns> Always true. </returns>
        public static bool Logout()
        {
            myAccount = null;
            return true;
        }
    }
}
