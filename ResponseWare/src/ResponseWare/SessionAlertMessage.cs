/*
 * Broadcasts an alert text to a whole session through the message API. RaiseErrorOnFailure flags a
 * failed send as an error.
 */
using System;

namespace ResponseWare
{
  public class SessionAlertMessage : LorvoniaCommMessage
  {
    public string message;

    public SessionAlertMessage(string sessionId, string text)
      : base(sessionId)
    {
      // Stored as given, null included.
      this.message = text;
    }

    public override string type
    {
      get
      {
        return LorvoniaCommMessage.SESSION_ALERT;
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
        return "/messageApi/sessionAlert";
      }
    }
  }
}
