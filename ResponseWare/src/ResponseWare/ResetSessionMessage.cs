/*
 * Sends a RESET_SESSION message with display text to the session API's reset endpoint.
 * DisconnectOnFailure is set.
 */
using System;

namespace ResponseWare
{
  internal class ResetSessionMessage : LorvoniaCommMessage
  {
    public string message = Translations.RWPollingClosedMessage;

    public ResetSessionMessage(string sessionId, string text)
      : base(sessionId)
    {
      // A null text keeps the translated default message.
      if (text == null)
        return;
      this.message = text;
    }

    public override string type
    {
      get
      {
        return LorvoniaCommMessage.RESET_SESSION;
      }
    }

    public override bool DisconnectOnFailure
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
        return "/sessionApi/reset";
      }
    }
  }
}
