/// <summary>
/// Endpoint paths, held as public static fields rather than const, so code can reassign them at run
/// time and readers see the current value.
/// </summary>
internal static class MethodUris {
    public static string RefreshToken = "/continueSession";

    /// <summary>
    /// Paths under /sessionApi act on sessions, while those under /participantApi cover license,
    /// participant detail and reserved-session ids.
    /// </summary>
    public static string GetActiveSessions = "/sessionApi/activeList";
    public static string GetParticipants = "/sessionApi/getParticipants";

    /// <summary>
    /// Both presenter paths end in a slash so a segment can be appended.
    /// Websocket4NetTransport.OpenConnection appends the last URL segment to
    /// OldAtmospherePresenterService when the server has an old base URL.
    /// </summary>
    public static string AtmospherePresenterService = "/legacy/pollingPresenter/";
    public static string OldAtmospherePresenterService = "/pollingPresenter/";

    public static string GetLicenseInformation = "/participantApi/license";
    public static string GetParticipantInformation = "/participantApi/detail";
    public static string CreateReservedSession = "/participantApi/createReservedSessionId";

    public static string DeleteReservedSession = "/participantApi/removeReservedSessionId";
    public static string GetReservedSessions = "/participantApi/reservedSessionIds";
    public static string DefaultSessionOptions = "/participantApi/getDefaultOptions";
    public static string GetSessionOptions = "/sessionOptions";
    public static string GenerateSession = "/sessionApi/create";
    public static string GetDefaultSession = "/participantApi/getDefaultReservedSession";

    public static string SetDefaultSession = "/participantApi/setDefaultReservedSession";
    public static string ClearDefaultSession = "/participantApi/clearDefaultReservedSession";
    public static string DestorySession = "/sessionApi/end";
    public static string GetSelfPacedQuestionIds = "/sessionApi/getSelfPacedQuestionIds";

    public static string GetSelfPacedParticipants = "/sessionApi/getSelfPacedParticipants";

    public static string GetVersionAssignments = "/sessionApi/getVersionAssignments";
    public static string GetSelfPacedResponses = "/sessionApi/getSelfPacedResponsesForSession";
    public static string HealthCheck = "instructor-polling/healthCheck";

    public static string CreateSession = "/session";
}
