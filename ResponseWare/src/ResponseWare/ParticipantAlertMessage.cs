/*
 * Sends alerts to individual participants of a session. Each alert pairs a device id with its
 * text, and the alerts list is serialized next to the session id. RaiseErrorOnFailure is true, so
 * a failed send is flagged as an error.
 */
using System;
using System.Collections.Generic;

namespace ResponseWare
{
  internal class ParticipantAlertMessage : LorvoniaCommMessage
  {
    /// <summary>
    /// Starts empty; entries are added before sending.
    /// </summary>
    public List<ParticipantAlertMessage.ParticipantAlert> alerts = new List<ParticipantAlertMessage.ParticipantAlert>();

    public ParticipantAlertMessage(string sessionId)
      : base(sessionId)
    {
    }

    public override string type
    {
      get
      {
        return LorvoniaCommMessage.PARTICIPANT_ALERTS;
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
        return "/messageApi/participantAlert";
      }
    }

    public class ParticipantAlert
    {
      public string deviceId;
      public string message;

      public ParticipantAlert(string receipiant, string text)
      {
        this.deviceId = receipiant;
        this.message = text;
      }
    }
  }
}
