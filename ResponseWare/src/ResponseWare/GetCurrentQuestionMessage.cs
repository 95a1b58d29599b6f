/*
 * Asks the polling service which question is open in a session. The request is a GET against the
 * base URL, with the session id in the path, no body and API version 01. When the reply arrives,
 * HandleBody reads the JSON id and stores it on the shared ResponseWareServer instance as the
 * current question id.
 */
using Newtonsoft.Json;
using System;

namespace ResponseWare
{
  internal class GetCurrentQuestionMessage : LorvoniaCommMessage
  {
    public GetCurrentQuestionMessage(string sessionId)
      : base(sessionId)
    {
    }

    public override string type
    {
      get
      {
        return LorvoniaCommMessage.GET_CURRENT_QUESTION;
      }
    }

    public override bool UseBaseUrl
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
        return string.Format("/instructor-polling/session/{0}/presentation/polling", this.id);
      }
    }

    public override string Method
    {
      get
      {
        return "GET";
      }
    }

    public override string Version
    {
      get
      {
        return "01";
      }
    }

    public override string GetMessageBody()
    {
      return null;
    }

    public override bool CanHandleBody
    {
      get
      {
        return true;
      }
    }

    public override void HandleBody(string body)
    {
      // Any parse failure is swallowed, as is a body of JSON null, which fails at the id read.
      // Either way the stored question id is left unchanged.
      try
      {
        GetCurrentQuestionResponse currentQuestionResponse = JsonConvert.DeserializeObject<GetCurrentQuestionResponse>(body);
        ResponseWareServer.GetInstance()._currentQuestionId = currentQuestionResponse.id;
      }
      catch (Exception)
      {
      }
    }
  }


  /// <summary>
  /// Only the id member of the reply is read; other JSON members have no field here and are skipped
  /// by deserialization.
  /// </summary>
  internal class GetCurrentQuestionResponse
  {
    public string id;
  }

}
