/// <summary>
/// Incoming ACK event giving a bundle id and its message count.
/// </summary>
internal class BundleAckEvent : LorvoniaCommEvent
{
    public string id;
    public int numberOfMessages;

    public override MessageType GeneralType
    {
        get { return MessageType.General; }
    }
}
