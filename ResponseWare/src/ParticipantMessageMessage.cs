/*
 * PARTICIPANT_MESSAGE event: a device's message text with display name and timestamp.
 */
using System;

internal class ParticipantMessageMessage : LorvoniaCommEvent
{
    public string deviceId;
    public string message;
    public string displayName;
    public DateTime timeStamp;

    public override MessageType GeneralType
    {
        get { return MessageType.ParticipantMessageMessage; }
    }
}
