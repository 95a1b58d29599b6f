/// <summary>
/// Represents an event to/from a participant
/// </summary>
public class RWParticipantEventInfo
{
    #region Event Types

    /// <summary>
    /// Event type meaning a participant joined the session
    /// </summary>
    public const string JOINED_SESSION = "JOINED_SESSION";

    /// <summary>
    /// Event type meaning a participant rejoined the session
    /// </summary>
    public const string REJOINED_SESSION = "REJOINED_SESSION";

    /// <summary>
    /// Event type meaning a participant left the session
    /// </summary>
    public const string LEFT_SESSION = "LEFT_SESSION";

	/// <summary>
	/// Event type meaning a participant exited the application
	/// </summary>
	public const string EXITED_APPLICATION = "EXITED_APPLICATION";

	/// <summary>
	/// Event type meaning a participant re-entered the application
	/// </summary>
	public const string REENTERED_APPLICATION = "REENTERED_APPLICATION";

	/// <summary>
	/// Event type meaning a participant recovered a self paced test
	/// </summary>
	public const string RECOVERED_TEST = "RECOVERED_TEST";

	#endregion

	/// <summary>
	/// The type of event
	/// </summary>
	public string EventType { get; set; }

    /// <summary>
	/// The device id participant
	/// </summary>
    public string DeviceId { get; set; }

    /// <summary>
    /// The device type participant
    /// </summary>
    public string DeviceType { get; set; }

    /// <summary>
    /// The app version participant
    /// </summary>
    public string AppVersion { get; set; }

    /// <summary>
    /// The device os version participant
    /// </summary>
    public string DeviceOsVersion { get; set; }

    /// <summary>
    /// Creates the participant event
    /// </summary>
    /// <param name="type">Type of the event</param>
    /// <param name="deviceId">Participant device id</param>
    public RWParticipantEventInfo(string type, string deviceId)
    {
        EventType = type;
        DeviceId = deviceId;
    }

    /// <summary>
    /// Creates the participant event
    /// </summary>
    /// <param name="type">Type of the event</param>
    /// <param name="deviceId">Participant device id</param>
    /// <param name="deviceType">Participant device type</param>
    /// <param name="appVersion">Participant app version</param>
    /// <param name="deviceOsVersion">Participant device os version</param>
    public RWParticipantEventInfo(string type, string deviceId, string deviceType, string appVersion, string deviceOsVersion)
    {
        EventType = type;
        DeviceId = deviceId;
        DeviceType = deviceType;
        AppVersion = appVersion;
        DeviceOsVersion = deviceOsVersion;
    }
}
