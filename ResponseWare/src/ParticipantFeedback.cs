/*
 * FEEDBACK_MESSAGE event: a device's feedback text with display name and timestamp.
 */
using System;

internal class ParticipantFeedback : LorvoniaCommEvent
{
    public string deviceId;
    public string message;
    public string displayName;
    public DateTime timeStamp;

    public override MessageType GeneralType
    {
        get { return MessageType.ParticipantFeedbackMessage; }
    }
}
