/// <summary>
/// Base event for messages read by LorvoniaJSONConverter. The type field holds the wire type
/// string, and the converter maps that string to a subclass whose GeneralType override sorts it
/// into a MessageType category. Type strings with no subclass stay as this base class and report
/// General.
/// </summary>
public class LorvoniaCommEvent
{
    #region Event Classification

    #region Connection Events

    internal const string PARTICIPANT_JOIN_SESSION = "PARTICIPANT_JOIN_SESSION";
    internal const string PARTICIPANT_LEFT_SESSION = "PARTICIPANT_LEFT_SESSION";
    internal const string PARTICIPANT_LOST_FOCUS = "PARTICIPANT_LOST_FOCUS";
    internal const string PARTICIPANT_GAINED_FOCUS = "PARTICIPANT_GAINED_FOCUS";
    /// <summary>
    /// Matching uses the value, not the name: this one is PARTICIPANT_CONNECTED_TO_SESSION, and
    /// PARTICIPANT_DISCONNECT below is just DISCONNECT.
    /// </summary>
    internal const string PARTICIPANT_CONNECTED = "PARTICIPANT_CONNECTED_TO_SESSION";

    internal const string PARTICIPANT_DISCONNECT = "DISCONNECT";
    internal const string PARTICIPANT_RECOVERY = "PARTICIPANT_RECOVERY";

    #endregion

    #region ClickerEvents

    internal const string PARTICIPANT_RESPONSE = "RESPONSE";
    internal const string PARTICIPANT_CLEAR_RESPONSE = "RESPONSE_CLEAR";
    internal const string PARTICIPANT_MESSAGE = "PARTICIPANT_MESSAGE";
    internal const string FEEDBACK_MESSAGE = "FEEDBACK_MESSAGE";
    internal const string QUEUE_CLEAR = "QUEUE_CLEAR";

    internal const string PARAM_RESPONSE = "PARAM_RESPONSE";
    internal const string SELF_PACED_RESPONSE = "SELF_PACED_RESPONSE";

    #endregion

    #region Logistics & Overhead Messages

    internal const string SOCKET_OPEN = "SOCKET_OPEN";
    internal const string SOCKET_DENIED = "SOCKET_DENIED";

    internal const string ACK = "ACK";
    internal const string FAILED_ACK = "FAILED_ACK";

    #endregion

    #endregion

    #region FIELDS

    /// <summary>
    /// Discriminator the converter reads to pick the concrete event class.
    /// </summary>
    public string type;

    #endregion

    /// <summary>
    /// Explicit values keep each member's number fixed if members are added or reordered.
    /// </summary>
    public enum MessageType
    {
        General = 0,
        ParticipantEventMessage = 1,
        ResponseEventMessage = 2,
        ClearResponseEventMessage = 3,
        ParticipantMessageMessage = 4,
        ParticipantFeedbackMessage = 5,
        Parameter = 1000,
        SelfPacedResponse = 1001
    }

    public virtual MessageType GeneralType
    {
        get { return MessageType.General; }
    }


}
