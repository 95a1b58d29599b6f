/*
 * Sends chart results for the current question. Each ChartDataValue carries an optional count,
 * percent, color and label.
 */
using System;
using System.Collections.Generic;

namespace ResponseWare
{
  public class ShowResultsMessage : LorvoniaCommMessage
  {
    public List<ShowResultsMessage.ChartDataValue> values;

    public ShowResultsMessage(string sessionId)
      : base(sessionId)
    {
      // Starts with an empty list, so the body always holds an array.
      this.values = new List<ShowResultsMessage.ChartDataValue>();
    }

    public override string type
    {
      get
      {
        return LorvoniaCommMessage.SHOW_RESULTS;
      }
    }

    public override string Uri
    {
      get
      {
        return "/sessionApi/reviewResults";
      }
    }

    public class ChartDataValue
    {
      /// <summary>
      /// Nullable, so a value can carry a count, a percent, both or neither.
      /// </summary>
      public int? count;
      public double? percent;
      public List<int> color;
      public string label;
    }
  }
}
