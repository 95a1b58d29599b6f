/*
 * Sends a REVIEW_CORRECT_ANSWER message revealing the correct answer as a list of answers,
 * hot-spot rectangles or a numeric range. Only the static Create builds one, copying whichever
 * parts of an RWCorrectAnswerInfo are set.
 */
using System;
using System.Collections.Generic;

namespace ResponseWare
{
  internal class ShowCorrectAnswerMessage : LorvoniaCommMessage
  {
    public List<string> correctAnswerList;
    public List<RWCorrectAnswerRectangle> correctAnswerRectangles;
    /// <summary>
    /// Range bounds travel as strings, not numbers.
    /// </summary>
    public string rangeMin;
    public string rangeMax;

    private ShowCorrectAnswerMessage(string sessionId)
      : base(sessionId)
    {
    }

    /// <summary>
    /// Returns null when no info is given, so callers must check before sending. Parts of the info
    /// that are null are skipped and their fields stay null. For example, info with only RangeMin
    /// and RangeMax set leaves correctAnswerList and correctAnswerRectangles null.
    /// </summary>
    public static ShowCorrectAnswerMessage Create(string sessionId, RWCorrectAnswerInfo correctAnswerInfo)
    {
      ShowCorrectAnswerMessage correctAnswerMessage = null;
      if (correctAnswerInfo != null)
      {
        correctAnswerMessage = new ShowCorrectAnswerMessage(sessionId);
        if (correctAnswerInfo.CorrectAnswerRectangles != null)
          correctAnswerMessage.correctAnswerRectangles = correctAnswerInfo.CorrectAnswerRectangles;
        if (correctAnswerInfo.CorrectAnswerList != null)
          correctAnswerMessage.correctAnswerList = correctAnswerInfo.CorrectAnswerList;
        if (correctAnswerInfo.RangeMin != null)
          correctAnswerMessage.rangeMin = correctAnswerInfo.RangeMin;
        if (correctAnswerInfo.RangeMax != null)
          correctAnswerMessage.rangeMax = correctAnswerInfo.RangeMax;
      }
      return correctAnswerMessage;
    }

    public override string type
    {
      get
      {
        return LorvoniaCommMessage.REVIEW_CORRECT_ANSWER;
      }
    }

    public override string Uri
    {
      get
      {
        return "/sessionApi/reviewCorrectAnswer";
      }
    }
  }
}
