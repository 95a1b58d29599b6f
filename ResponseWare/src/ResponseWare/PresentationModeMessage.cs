/*
 * Sends a POLLING_CLOSED notice with display text to the session API's pollingClosed endpoint.
 * DisconnectOnFailure is set.
 */
using System;

namespace ResponseWare
{
  internal class PresentationModeMessage : LorvoniaCommMessage
  {
    public string message = Translations.RWPollingClosedMessage;

    public PresentationModeMessage(string sessionId, string text)
      : base(sessionId)
    {
      // A null text keeps the translated polling-closed default rather than sending null.
      if (text == null)
        return;
      this.message = text;
    }

    public override string type
    {
      get
      {
        return LorvoniaCommMessage.POLLING_CLOSED;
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
        return "/sessionApi/pollingClosed";
      }
    }
  }
}
