/// <summary>
/// Event that clears a device's response, with an optional elapsed time.
/// </summary>
internal class ParticipantClearResponse : LorvoniaCommEvent
{
    public string deviceId;
    public double? elapsedTime;

    public override MessageType GeneralType
    {
        get { return MessageType.ClearResponseEventMessage; }
    }
}
