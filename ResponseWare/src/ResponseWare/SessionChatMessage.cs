/*
 * Sends a presenter chat message to every participant of a session. A failed send is flagged
 * through RaiseErrorOnFailure.
 */
using System;

namespace ResponseWare
{
  public class SessionChatMessage : LorvoniaCommMessage
  {
    public string message;

    public SessionChatMessage(string sessionId, string text)
      : base(sessionId)
    {
      // Stored as given, null included.
      this.message = text;
    }

    public override string type
    {
      get
      {
        return LorvoniaCommMessage.SESSION_CHAT_MESSAGE;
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
        return "/messageApi/presenterToSession";
      }
    }
  }
}
