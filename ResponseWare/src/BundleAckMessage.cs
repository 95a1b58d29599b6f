/// <summary>
/// Acknowledgement body of type ACK holding a bundle id and message count.
/// </summary>
internal class BundleAckMessage
{
    public string type = "ACK";
    public string id;
    public int numberOfMessages;

    public BundleAckMessage(string ackId, int count)
    {
        id = ackId;
        numberOfMessages = count;

    }
}
