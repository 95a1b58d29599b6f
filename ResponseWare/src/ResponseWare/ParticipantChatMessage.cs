/*
 * Sends a presenter chat message to a single participant device. deviceId and message are
 * serialized with the session id, and RaiseErrorOnFailure flags a failed send.
 */
using System;

namespace ResponseWare
{
  public class ParticipantChatMessage : LorvoniaCommMessage
  {
    public string message;
    public string deviceId;

    public ParticipantChatMessage(string sessionId, string destination, string text)
      : base(sessionId)
    {
      this.deviceId = destination;
      this.message = text;
    }

    public override string type
    {
      get
      {
        return LorvoniaCommMessage.PARTICIPANT_CHAT_MESSAGE;
      }
    }

    public override bool RaiseErrorOnFailure
    {
      get
      {
        return true;
      }
    }

    public override string Uri
    {
      get
      {
        return "/messageApi/presenterToParticipant";
      }
    }
  }
}
