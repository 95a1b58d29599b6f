/*
 * Field-only data types for session, license, participant and version data, with ActiveSessionInfo
 * adding read-only helpers over its raw fields. The public field names are the keys a name-based
 * JSON serializer reads and writes, so renaming a field changes the data it binds to.
 */
using System.Collections.Generic;
using ResponseWare;
using System;

internal class GetReservedSessionsResponse
{
    public List<string> ids;
}

internal class GetLicenseInformationResponse
{
    public string type;
    public long timeRemaining;
    public DateTime expiration;
}

internal class GenericSessionRequest
{
    public string id;
}

internal class GenerateSessionRequest
{
    public string sessionName;
    public string courseId;
    public string pollingSessionId;
    public string message;
    /// <summary>
    /// Starts as a fresh SessionOptions with its defaults, so options is non-null unless a caller
    /// replaces it.
    /// </summary>
    public SessionOptions options = new SessionOptions();
}

internal class GenerateSessionResponse
{
    public string sessionName;
    public string websocketUrl;
}

public class VersionAssignment
{
    public string deviceId;
    public string version;
}

/// <summary>
/// Defaults: roster not enforced, question shown, login required, messaging DISABLED, and each of
/// the four identity fields OPTIONAL.
/// </summary>
public class SessionOptions {
    public bool enforceRoster = false;
    public bool displayQuestion = true;
    public bool requireLogin = true;

    public string messagingMode = "DISABLED";

    public string firstName = "OPTIONAL";
    public string lastName = "OPTIONAL";
    public string userId = "OPTIONAL";
    public string email = "OPTIONAL";
}

public class ParticipantInfo
{
    public string firstName;
    public string lastName;
    public string userId;
    public string email;
    public string deviceId;
}

public class ActiveSessionInfo
{
    public string id;
    public string currentState;
    public bool isOrphaned;
    public DateTime cleanUpTime;
    public string apiVersion;
    public string pollingSessionId;

    public string Id => id;
    /// <summary>
    /// Formatted with DateTime.ToString(), so the text follows the current culture.
    /// </summary>
    public string ExpirationTime => cleanUpTime.ToString();
    internal bool IsSelfPacedRecoverableState
    {
        get
        {
            // Only SELF_PACED_POLLING and SELF_PACED_FINISHED give true; any other state,
            // including null, falls to default and gives false.
            switch (currentState)
            {
                case "SELF_PACED_POLLING":
                case "SELF_PACED_FINISHED":
                    {
                        return true;
                    }
                default:
                    {
                        return false;
                    }
            }
        }
    }
}

internal class GetActiveSessionsResponse
{
    public List<ActiveSessionInfo> sessions;
}
