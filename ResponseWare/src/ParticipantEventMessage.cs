/*
 * Base for participant events: device id, timestamp, and the ParticipantEventMessage category.
 */
using System;

public class ParticipantEventMessage : LorvoniaCommEvent
{
    public string deviceId;
    public DateTime timeStamp;

    public override MessageType GeneralType
    {
        get { return MessageType.ParticipantEventMessage; }
    }
}
