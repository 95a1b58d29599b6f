/// <summary>
/// Incoming FAILED_ACK event that carries only the id it refers to.
/// </summary>
internal class FailedAckEvent : LorvoniaCommEvent
{
    public string id;

    public override MessageType GeneralType
    {
        get { return MessageType.General; }
    }
}
