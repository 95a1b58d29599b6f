/*
 * RESPONSE event: a device's answer as response strings and/or an RWPoint, with optional elapsed
 * time.
 */
using System.Collections.Generic;
using ResponseWare;

internal class ParticipantResponse : LorvoniaCommEvent
{
    public string deviceId;
    public double? elapsedTime;
    public RWPoint pointResponse;
    public List<string> responses;

    public override MessageType GeneralType
    {
        get { return MessageType.ResponseEventMessage; }
    }
}
