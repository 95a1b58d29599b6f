/*
 * Sends a WAITING state message with display text to the session API's waiting endpoint.
 * DisconnectOnFailure is set.
 */
using System;

namespace ResponseWare
{
  internal class WaitingStateMessage : LorvoniaCommMessage
  {
    public string message = Translations.RWPollingClosedMessage;

    public WaitingStateMessage(string sessionid, string text)
      : base(sessionid)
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
        return LorvoniaCommMessage.WAITING;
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
        return "/sessionApi/waiting";
      }
    }
  }
}
