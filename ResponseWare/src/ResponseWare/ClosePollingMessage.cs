/*
 * Sends a REVIEW message for one session to the session API's review endpoint. It sets
 * DisconnectOnFailure to true, which marks a failed send for disconnect.
 */
using System;

namespace ResponseWare
{
  internal class ClosePollingMessage : LorvoniaCommMessage
  {
    public override string type
    {
      get
      {
        return LorvoniaCommMessage.REVIEW;
      }
    }

    public override string Uri
    {
      get
      {
        return "/sessionApi/review";
      }
    }

    public override bool DisconnectOnFailure
    {
      get
      {
        return true;
      }
    }

    public ClosePollingMessage(string sessionId)
      : base(sessionId)
    {
    }
  }
}
