/*
 * Opens polling on a slide or question with a PUT, API version 02, to the instructor-polling path
 * on the base URL. The slide is serialized under question. A failed send is flagged for
 * disconnect. CanHandleBody is true, but HandleBody does nothing with the reply.
 */
using System;

namespace ResponseWare
{
  public class StartQuestionPollingMessage : LorvoniaCommMessage
  {
    /// <summary>
    /// Typed as the base slide so info slides and any question subclass fit. The serializer writes
    /// the runtime object's fields.
    /// </summary>
    public RWBaseSlide question;

    public StartQuestionPollingMessage(string sessionId, RWBaseSlide question)
      : base(sessionId)
    {
      // With a null slide, question simply stays null.
      if (question == null)
        return;
      this.question = question;
    }

    public override string type
    {
      get
      {
        return LorvoniaCommMessage.PRESENTATION_POLLING;
      }
    }

    public override bool UseBaseUrl
    {
      get
      {
        return true;
      }
    }

    public override string Method
    {
      get
      {
        return "PUT";
      }
    }

    public override string Version
    {
      get
      {
        return "02";
      }
    }

    public override string Uri
    {
      get
      {
        return "/instructor-polling/session/{session}/presentation/polling";
      }
    }

    public override bool DisconnectOnFailure
    {
      get
      {
        return true;
      }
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
    }
  }
}
