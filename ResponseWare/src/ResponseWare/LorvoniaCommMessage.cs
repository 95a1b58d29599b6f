/*
 * Base class for every outgoing session message. Subclasses supply the type tag and endpoint, and
 * may override method, version, base-URL use, failure flags and reply handling. By default the
 * body is this object serialized as JSON with the server's shared settings. The [JsonIgnore]
 * members are left out, so only id and the subclasses' public fields go on the wire. The ignored
 * members steer how the message is sent, and CreationTime, RetryCount and Result hold mutable
 * state for whoever sends it.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace ResponseWare
{
  public abstract class LorvoniaCommMessage
  {
    /// <summary>
    /// Starting value of RetryCount for each new message.
    /// </summary>
    public const int DEFAULT_RETRY_COUNT = 2;



    /// <summary>
    /// Values returned by the subclasses' type property. Constants named with the SP_ prefix carry
    /// values without that prefix, e.g. SP_END_TEST is "END_TEST".
    /// </summary>
    public const string RESET_SESSION = "RESET_SESSION";
    public const string PRESENTATION_POLLING = "PRESENTATION_POLLING";
    public const string REVIEW_CORRECT_ANSWER = "REVIEW_CORRECT_ANSWER";
    public const string REVIEW = "REVIEW";
    public const string WAITING = "WAITING";
    public const string POLLING_CLOSED = "POLLING_CLOSED";
    public const string SESSION_CHAT_MESSAGE = "SESSION_CHAT_MESSAGE";
    public const string PARTICIPANT_CHAT_MESSAGE = "PARTICIPANT_CHAT_MESSAGE";
    public const string SESSION_ALERT = "SESSION_ALERT";
    public const string PARTICIPANT_ALERTS = "PARTICIPANT_ALERTS";
    public const string SHOW_RESULTS = "SHOW_RESULTS";
    public const string SP_ASSIGN_TEST = "ASSIGN_TEST";
    public const string SP_END_TEST = "END_TEST";
    public const string SP_REQUEST_PARAM = "REQUEST_PARAM";
    public const string SP_PREP_TEST = "PREP_TEST";
    public const string SP_START_TEST = "START_TEST";
    public const string UPLOAD_CONTENT = "UPLOAD_CONTENT";
    public const string SP_UPLOAD_TEST = "UPLOAD_TEST";
    public const string SP_GET_TEST_QUESTIONS = "GET_TEST_QUESTIONS";
    public const string GET_CURRENT_QUESTION = "GET_CURRENT_QUESTION";

    [JsonIgnore]
    public abstract string type { get; }
    [JsonIgnore]
    public abstract string Uri { get; }
    [JsonIgnore]
    public DateTime CreationTime{ get; set; } = DateTime.Now;
    [JsonIgnore]
    public int RetryCount { get; set; } = DEFAULT_RETRY_COUNT;
    /// <summary>
    /// The session id. It is not ignored, so it appears in every default JSON body.
    /// </summary>
    public string id { get; set; }

    public LorvoniaCommMessage(string sessionId)
    {
      id = sessionId;
    }
    /// <summary>
    /// Being private, this constructor cannot be called by subclasses, so each message must be
    /// built with a session id.
    /// </summary>
    private LorvoniaCommMessage()
    {

    }
    [JsonIgnore]
    public virtual bool UseBaseUrl { get { return false; } }
    [JsonIgnore]
    public virtual string Method { get { return "POST"; } }
    [JsonIgnore]
    public virtual string Version { get { return ResponseWareServer.API_VERSION; } }

    /// <summary>
    /// Overrides may return null when the request has no body, as GetCurrentQuestionMessage does
    /// for its GET.
    /// </summary>
    public virtual string GetMessageBody()
    {
      return JsonConvert.SerializeObject(this, Formatting.None, ResponseWareServer.GetInstance().jsonSettings);
    }

    [JsonIgnore]
    public virtual bool RaiseErrorOnFailure { get { return false; } }
    [JsonIgnore]
    public virtual bool DisconnectOnFailure { get { return false; } }

    [JsonIgnore]
    public virtual bool CanHandleBody { get { return false;  } }

    public virtual void HandleBody(string body)
    {
      //NO-OP
    }

    [JsonIgnore]
    public ResponseWareResult Result { get; set; }

    /// <summary>
    /// Returns an empty string by default; none of the message classes here overrides it.
    /// </summary>
    public virtual string GetErrorMessage() { return string.Empty; }

    [JsonIgnore]
    public virtual bool IsMultiPartFileRequest { get { return false; } }
    [JsonIgnore]
    public virtual Dictionary<string, byte[]> GetMultiPartFileData { get { return null; } }



  }
}
